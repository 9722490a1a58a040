' Holds the main window's bindable state: a status text, the version string and observable
' collections of recipe analysis results. The collections report their own additions and removals.
' The scalar auto-properties raise no event, so code that replaces them, or replaces a collection,
' calls Notify with the property names afterwards.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports BatchA.DeltaV.Fhx

Public Class MainViewModel
    Implements INotifyPropertyChanged

    Public Property Status As String = "Ready."
    Public Property AppVersion As String

    Public Property Recipes As New ObservableCollection(Of FhxRecipeInfo)()

    Public Property RecipeTreeRoots As New ObservableCollection(Of FhxRecipeTreeNode)()
    Public Property PhaseUsages As New ObservableCollection(Of FhxPhaseUsage)()
    Public Property ParameterUsages As New ObservableCollection(Of FhxRecipeParameterUsage)()
    Public Property ParameterFlows As New ObservableCollection(Of FhxParameterFlow)()

    Public Property ParameterChains As New ObservableCollection(Of FhxParameterChain)()

    Public Property ParameterAnalysisRows As New ObservableCollection(Of FhxParameterAnalysisRow)()

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged once for each name, in the order given; a call with no names raises
    ''' nothing.
    ''' </summary>
    Public Sub Notify(ParamArray props() As String)
        For Each p In props
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(p))
        Next
    End Sub

    Private _selectedTreeNode As FhxRecipeTreeNode

    Public Property SelectedTreeNode As FhxRecipeTreeNode
        Get
            Return _selectedTreeNode
        End Get
        Set(value As FhxRecipeTreeNode)
            ' The reference comparison skips the event when the same node is selected again.
            If Not Object.ReferenceEquals(_selectedTreeNode, value) Then
                _selectedTreeNode = value

                Notify(NameOf(SelectedTreeNode))
            End If
        End Set
    End Property

End Class
