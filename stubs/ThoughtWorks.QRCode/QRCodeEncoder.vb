' Stand-in for the ThoughtWorks QR code encoder (ThoughtWorks.QRCode.Codec.QRCodeEncoder): only the
' members ExportadorAR calls. The QR matrix is computed and drawn by the QRCoder package.
Imports System.Drawing
Imports System.Text
Imports QRCoder

Namespace ThoughtWorks.QRCode.Codec

    Public Class QRCodeEncoder

        Public Enum ENCODE_MODE
            [BYTE]
        End Enum

        Public Enum ERROR_CORRECTION
            M
        End Enum

        Public Property QRCodeEncodeMode As ENCODE_MODE = ENCODE_MODE.BYTE
        Public Property QRCodeErrorCorrect As ERROR_CORRECTION = ERROR_CORRECTION.M
        ''' <summary>Pixels per module.</summary>
        Public Property QRCodeScale As Integer = 4
        ''' <summary>Symbol version 1 to 40; 0 picks the smallest that fits.</summary>
        Public Property QRCodeVersion As Integer = 7
        Public Property QRCodeBackgroundColor As Color = Color.White
        Public Property QRCodeForegroundColor As Color = Color.Black

        ''' <summary>
        ''' Encodes the text as bytes of the given encoding and draws it, with its quiet zone, as
        ''' a bitmap.
        ''' </summary>
        Public Function Encode(content As String, encoding As Encoding) As Bitmap
            ' Byte mode: UTF-8 text that is not plain ASCII is marked as UTF-8 inside the symbol.
            Dim utf8 = TypeOf encoding Is UTF8Encoding AndAlso content.Any(Function(c) AscW(c) > 127)
            Dim version = If(QRCodeVersion <= 0, -1, QRCodeVersion)
            Using generador As New QRCodeGenerator()
                Using datos = generador.CreateQrCode(content, QRCodeGenerator.ECCLevel.M, utf8, False,
                                                      If(utf8, QRCodeGenerator.EciMode.Utf8, QRCodeGenerator.EciMode.Default), version)
                    Using dibujo As New QRCoder.QRCode(datos)
                        Return dibujo.GetGraphic(Math.Max(1, QRCodeScale), QRCodeForegroundColor, QRCodeBackgroundColor, True)
                    End Using
                End Using
            End Using
        End Function

    End Class

End Namespace
