' Displays one parameter analysis row as a four-level diagram: procedure, unit procedure,
' operation and phase. The window's constructor builds a view model from the row and assigns it as
' the data context, so the XAML bindings read plain strings rather than the row itself. The view
' model copies each level's name or step and its parameter as they are. It passes each level's
' current value and limits through two shared helpers, which return an empty string when there is
' nothing to show.
Imports System.Windows
Imports BatchA.DeltaV.Fhx

Public Class ParameterDiagramWindow

    Public Sub New(parameterRow As FhxParameterAnalysisRow)

        InitializeComponent()

        Me.DataContext = New ParameterDiagramViewModel(parameterRow)

    End Sub

End Class

Public Class ParameterDiagramViewModel

    ' Procedure
    Public Property ProcedureName As String
    Public Property ProcedureParameter As String
    Public Property ProcedureValueText As String
    Public Property ProcedureRangeText As String

    ' Unit Procedure
    Public Property UnitProcedureStep As String
    Public Property UnitProcedureParameter As String
    Public Property UnitProcedureValueText As String
    Public Property UnitProcedureRangeText As String

    ' Operation
    Public Property OperationStep As String
    Public Property OperationParameter As String
    Public Property OperationValueText As String
    Public Property OperationRangeText As String

    ' Phase
    Public Property PhaseStep As String
    Public Property PhaseParameter As String
    Public Property PhaseValueText As String
    Public Property PhaseRangeText As String


    ''' <summary>
    ''' Reads every level from the one row, so a Nothing row fails at the first property access.
    ''' </summary>
    Public Sub New(parameterRow As FhxParameterAnalysisRow)

        ProcedureName = parameterRow.ProcedureName
        ProcedureParameter = parameterRow.ProcedureParameter
        ProcedureValueText = GetValueText(parameterRow.ProcedureCurrentValue)
        ProcedureRangeText = GetRangeText(parameterRow.ProcedureLowLimit, parameterRow.ProcedureHighLimit, parameterRow.ProcedureUnits)

        UnitProcedureStep = parameterRow.UnitProcedureStep
        UnitProcedureParameter = parameterRow.UnitProcedureParameter
        UnitProcedureValueText = GetValueText(parameterRow.UnitProcedureCurrentValue)
        UnitProcedureRangeText = GetRangeText(parameterRow.UnitProcedureLowLimit, parameterRow.UnitProcedureHighLimit, parameterRow.UnitProcedureUnits)

        OperationStep = parameterRow.OperationStep
        OperationParameter = parameterRow.OperationParameter
        OperationValueText = GetValueText(parameterRow.OperationCurrentValue)
        OperationRangeText = GetRangeText(parameterRow.OperationLowLimit, parameterRow.OperationHighLimit, parameterRow.OperationUnits)

        PhaseStep = parameterRow.PhaseStep
        PhaseParameter = parameterRow.PhaseParameter
        PhaseValueText = GetValueText(parameterRow.PhaseCurrentValue)
        PhaseRangeText = GetRangeText(parameterRow.PhaseLowLimit, parameterRow.PhaseHighLimit, parameterRow.PhaseUnits)

    End Sub

    ''' <summary>
    ''' Nothing, empty and whitespace-only values give an empty string, so the label shows no
    ''' prefix. A value of "12.5" gives "Current Value: 12.5".
    ''' </summary>
    Private Shared Function GetValueText(value As String) As String

        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        Return "Current Value: " & value

    End Function

    Private Shared Function GetRangeText(lowLimit As String, highLimit As String, units As String) As String

        ' Text is blank only when both limits are blank. If only one is present, the other is
        ' joined as it is, so "0" and "" give "Range: 0 ... ".
        If String.IsNullOrWhiteSpace(lowLimit) AndAlso String.IsNullOrWhiteSpace(highLimit) Then
            Return ""
        End If

        Dim text As String

        text = "Range: " & lowLimit & " ... " & highLimit

        ' Units follow after a single space, so "0", "100" and "kg" give "Range: 0 ... 100 kg".
        If Not String.IsNullOrWhiteSpace(units) Then
            text = text & " " & units
        End If

        Return text

    End Function

End Class
