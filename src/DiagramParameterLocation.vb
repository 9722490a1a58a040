' Holds string identifiers for one parameter alongside a WPF element, with no logic or validation.
Imports System.Windows

Public Class DiagramParameterLocation

    Public Property DefinitionType As String
    Public Property ProcedureName As String

    Public Property UnitProcedureStep As String
    Public Property OperationStep As String
    Public Property PhaseStep As String
    Public Property ParameterName As String
    ''' <summary>
    ''' Stores a reference to the element itself, and is Nothing until set.
    ''' </summary>
    Public Property ParameterControl As FrameworkElement
End Class
