' Module-wide shared state: a drawing, a view, a Boolean result flag and two Spanish user message
' texts.
Imports SolidWorks.Interop.sldworks

Public Module VariablesGlobales
    Public swdraw As DrawingDoc
    Public CurrentView As View
    Public bret As Boolean
    Public MSG_Esta_funcion_solo_es_aplicable_a_Piezas As String = "Esta función solo es aplicable a Piezas."
    Public MSG_No_existe_documento_activo As String = "No existe documento activo."
End Module
