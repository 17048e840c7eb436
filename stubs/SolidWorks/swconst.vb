' Stand-in for the CAD host (SolidWorks): the constants namespace. Only the enum values the
' parts use; each value is the number the parts' code uses as a literal. Enums cannot be
' Partial: add a new enum in your own file rather than members here.
Namespace SolidWorks.Interop.swconst

    ''' <summary>Document kinds: what ModelDoc2.GetType returns.</summary>
    Public Enum swDocumentTypes_e
        swDocNONE = 0
        swDocPART = 1
        swDocASSEMBLY = 2
        swDocDRAWING = 3
    End Enum

    ''' <summary>Option bits of OpenDoc6 / DocumentSpecification.</summary>
    <Flags>
    Public Enum swOpenDocOptions_e
        swOpenDocOptions_Silent = 1
        swOpenDocOptions_ReadOnly = 2
    End Enum

    ''' <summary>What OpenDoc6 / OpenDoc7 report through their error argument.</summary>
    <Flags>
    Public Enum swFileLoadError_e
        swFileNotFoundError = 2
        swInvalidFileTypeError = 4
    End Enum

End Namespace
