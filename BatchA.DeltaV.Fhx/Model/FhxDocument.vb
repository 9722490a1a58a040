Namespace Model

    ''' <summary>
    ''' One loaded FHX file: the path exactly as it was passed to FhxLoader.Load, and its top-level
    ''' blocks in file order.
    ''' </summary>
    Public Class FhxDocument
        Public Property FilePath As String
        Public Property Blocks As New List(Of FhxBlock)
    End Class

    ''' <summary>
    ''' A block such as BATCH_RECIPE NAME="X" TYPE=PROCEDURE { ... }. A property holding a group,
    ''' such as RECTANGLE= { ... }, is kept as a nested block of that name. Names ignore case.
    ''' </summary>
    Public Class FhxBlock
        Public Property Keyword As String
        Public Property Attributes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property Properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property Blocks As New List(Of FhxBlock)
        ''' <summary>
        ''' The line the keyword stands on, counted from 1.
        ''' </summary>
        Public Property Line As Integer

        ''' <summary>
        ''' The header attribute of that name, else the property of that name, else "".
        ''' </summary>
        Public Function GetValue(name As String) As String
            Dim value As String = Nothing
            If Attributes.TryGetValue(name, value) OrElse Properties.TryGetValue(name, value) Then
                Return value
            End If
            Return ""
        End Function

        ''' <summary>
        ''' The nested blocks with that keyword, in file order.
        ''' </summary>
        Public Function Children(keyword As String) As IEnumerable(Of FhxBlock)
            Return Blocks.Where(Function(block) String.Equals(block.Keyword, keyword, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The first nested block with that keyword and NAME, or Nothing.
        ''' </summary>
        Public Function Child(keyword As String, name As String) As FhxBlock
            Return Children(keyword).FirstOrDefault(
                Function(block) String.Equals(block.GetValue("NAME"), name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
