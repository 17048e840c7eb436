Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.11.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
        Public Property MARGEN() As Decimal
            Get
                Return CType(Me("MARGEN"),Decimal)
            End Get
            Set
                Me("MARGEN") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("25")>  _
        Public Property TAMA() As Decimal
            Get
                Return CType(Me("TAMA"),Decimal)
            End Get
            Set
                Me("TAMA") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ES")>  _
        Public Property ExportAR_Idioma() As String
            Get
                Return CType(Me("ExportAR_Idioma"),String)
            End Get
            Set
                Me("ExportAR_Idioma") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ExportAR_GenerarPdf() As Boolean
            Get
                Return CType(Me("ExportAR_GenerarPdf"),Boolean)
            End Get
            Set
                Me("ExportAR_GenerarPdf") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ExportAR_QrEnPlano() As Boolean
            Get
                Return CType(Me("ExportAR_QrEnPlano"),Boolean)
            End Get
            Set
                Me("ExportAR_QrEnPlano") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("4")>  _
        Public Property ExportAR_QrPosicion() As Integer
            Get
                Return CType(Me("ExportAR_QrPosicion"),Integer)
            End Get
            Set
                Me("ExportAR_QrPosicion") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("20")>  _
        Public Property ExportAR_QrTamMm() As Decimal
            Get
                Return CType(Me("ExportAR_QrTamMm"),Decimal)
            End Get
            Set
                Me("ExportAR_QrTamMm") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("5")>  _
        Public Property ExportAR_QrMargenMm() As Decimal
            Get
                Return CType(Me("ExportAR_QrMargenMm"),Decimal)
            End Get
            Set
                Me("ExportAR_QrMargenMm") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property ExportAR_QrX() As Decimal
            Get
                Return CType(Me("ExportAR_QrX"),Decimal)
            End Get
            Set
                Me("ExportAR_QrX") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property ExportAR_QrY() As Decimal
            Get
                Return CType(Me("ExportAR_QrY"),Decimal)
            End Get
            Set
                Me("ExportAR_QrY") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property ExportAR_Orientacion() As Integer
            Get
                Return CType(Me("ExportAR_Orientacion"),Integer)
            End Get
            Set
                Me("ExportAR_Orientacion") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property ExportAR_ModoGlb() As Integer
            Get
                Return CType(Me("ExportAR_ModoGlb"),Integer)
            End Get
            Set
                Me("ExportAR_ModoGlb") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ExportAR_ExportarSubensamblajes() As Boolean
            Get
                Return CType(Me("ExportAR_ExportarSubensamblajes"),Boolean)
            End Get
            Set
                Me("ExportAR_ExportarSubensamblajes") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://api.dalrelio.example")>  _
        Public Property ExportAR_ApiBase() As String
            Get
                Return CType(Me("ExportAR_ApiBase"),String)
            End Get
            Set
                Me("ExportAR_ApiBase") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://ar.dalrelio.example/arfilesr2/ar-")>  _
        Public Property ExportAR_PublicBase() As String
            Get
                Return CType(Me("ExportAR_PublicBase"),String)
            End Get
            Set
                Me("ExportAR_PublicBase") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.ArTreeView.My.MySettings
            Get
                Return Global.ArTreeView.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
