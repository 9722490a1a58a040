' Draws a recipe tree as a left-to-right diagram on DiagramCanvas, where each box lists its
' parameters and lines link the parameters of each chain, and exports the canvas to the clipboard
' as a bitmap or to an SVG file. The constructor calls DrawDiagram, which runs the recursive
' DrawNode. DrawNode places every box's children first, then stacks leaves down a shared _nextY
' and centres each parent on its children. While boxes are built, each parameter panel is recorded
' in _parameterLocations along with the procedure, unit procedure, operation and phase it belongs
' to. After the first render, DrawParameterConnections looks those panels up and links them using
' their laid-out positions. Export walks DiagramCanvas.Children in order and turns Path, Border
' and TextBlock into SVG elements, reading the sizes and positions WPF has computed for them, so
' layout is updated first.
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Xml
Imports BatchA.DeltaV.Fhx
Imports Microsoft.Win32

Partial Public Class RecipeDiagramWindow

    ''' <summary>
    ''' A StringWriter that reports a chosen encoding. XmlWriter writes the writer's Encoding into
    ''' the XML declaration, and a plain StringWriter reports UTF-16, which would not match the
    ''' UTF-8 bytes that are written to disk.
    ''' </summary>
    Private Class StringWriterWithEncoding
        Inherits IO.StringWriter

        Private ReadOnly _encoding As Encoding

        Public Sub New(encoding As Encoding)
            _encoding = encoding
        End Sub

        ''' <summary>
        ''' Returns the encoding given to the constructor in place of the base class's UTF-16, so
        ''' that CreateSvg's declaration says utf-8.
        ''' </summary>
        Public Overrides ReadOnly Property Encoding As Encoding
            Get
                Return _encoding
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Every box is this wide. With 10 of padding and a 2-wide border on each side, its content
    ''' area is 300 - 24 = 276, which is the NodeWidth - 24 used when measuring and sizing panels.
    ''' </summary>
    Private Const NodeWidth As Double = 300
    ''' <summary>
    ''' Base height of a box with no parameters, which holds the type line and a one-line name. A
    ''' wrapped name's further lines and each parameter panel add their own height to this.
    ''' </summary>
    Private Const MinimumNodeHeight As Double = 72
    ''' <summary>
    ''' Each depth level starts NodeWidth + HorizontalSpacing = 400 to the right of the previous
    ''' one, which leaves a 100-wide gap for the elbow connectors.
    ''' </summary>
    Private Const HorizontalSpacing As Double = 100
    ''' <summary>
    ''' The gap left below a box before the next leaf is placed. It is added to _nextY after every
    ''' leaf and after any parent that reaches lower.
    ''' </summary>
    Private Const VerticalSpacing As Double = 24
    ''' <summary>
    ''' The left offset of the depth-0 column, the top of the first leaf, and the padding added past
    ''' the furthest box when the canvas is sized.
    ''' </summary>
    Private Const MarginSize As Double = 30

    ' Layout state.
    Private ReadOnly _parameterRows As List(Of FhxParameterAnalysisRow)
    ''' <summary>
    ''' Each chain lists its parameter nodes in link order. DrawParameterConnections draws one line
    ''' for each adjacent pair whose panels can both be found.
    ''' </summary>
    Private ReadOnly _parameterChains As List(Of FhxParameterChain)
    ''' <summary>
    ''' Filled by DrawRecipeNode as panels are created and searched by FindParameterLocation.
    ''' DrawDiagram clears it, so it only ever holds panels from the current drawing.
    ''' </summary>
    Private ReadOnly _parameterLocations As New List(Of DiagramParameterLocation)
    Private ReadOnly _procedureName As String
    Private ReadOnly _unitProcedureStep As String
    Private ReadOnly _operationStep As String
    ''' <summary>
    ''' The top of the next free vertical slot. Leaves take it in the order they are visited, and it
    ''' never decreases during one DrawDiagram pass, so boxes cannot overlap vertically.
    ''' </summary>
    Private _nextY As Double = MarginSize
    ''' <summary>
    ''' The furthest right and bottom edges of any box drawn so far. DrawRecipeNode raises them, and
    ''' DrawDiagram uses them to size the canvas.
    ''' </summary>
    Private _maximumRight As Double
    Private _maximumBottom As Double

    ''' <summary>
    ''' The fields are assigned before DrawDiagram because DrawNode and the parameter lookups read
    ''' them during the drawing. The three step-name arguments are the starting context for the
    ''' root, and DrawNode replaces them as it meets procedure, unit procedure and operation nodes.
    ''' </summary>
    Public Sub New(
        rootNode As FhxRecipeTreeNode,
        parameterRows As List(Of FhxParameterAnalysisRow),
        parameterChains As List(Of FhxParameterChain),
        procedureName As String,
        unitProcedureStep As String,
        operationStep As String)

        InitializeComponent()
        _parameterRows = parameterRows
        _parameterChains = parameterChains
        _procedureName = procedureName
        _unitProcedureStep = unitProcedureStep
        _operationStep = operationStep

        DiagramTitle.Text = rootNode.DisplayName
        DrawDiagram(rootNode)
    End Sub

    ''' <summary>
    ''' The handler removes itself before drawing. Parameter links are therefore added only on the
    ''' first render, and later renders of the window do not stack duplicate paths.
    ''' </summary>
    Private Sub RecipeDiagramWindow_ContentRendered(sender As Object, e As EventArgs)
        ' Connector routing needs the actual position of the parameters after the
        ' panels have been measured and placed inside the recipe diagram.
        RemoveHandler ContentRendered, AddressOf RecipeDiagramWindow_ContentRendered
        DrawParameterConnections()
    End Sub

    ''' <summary>
    ''' Clears the canvas and resets all layout state before the recursive pass. Running it again
    ''' therefore starts from the top-left margin and does not keep old panels in
    ''' _parameterLocations.
    ''' </summary>
    Private Sub DrawDiagram(rootNode As FhxRecipeTreeNode)

        ' Rebuild the diagram from scratch so the window can safely be redrawn.
        DiagramCanvas.Children.Clear()
        _parameterLocations.Clear()
        _nextY = MarginSize
        _maximumRight = 0
        _maximumBottom = 0

        ' The root is drawn at depth 0. The returned point is not needed here because the root has
        ' no parent connector.
        DrawNode(rootNode, 0, _procedureName, _unitProcedureStep, _operationStep)

        ' Provide a reasonable scrollable canvas size.
        DiagramCanvas.Width = Math.Max(1000, _maximumRight + MarginSize)
        DiagramCanvas.Height = Math.Max(500, _maximumBottom + MarginSize)
    End Sub

    ''' <summary>
    ''' Lays out a subtree in post-order and returns the top-left point of this node's box. Each
    ''' child is placed first, so a parent can be centred on its children. With two leaf children 72
    ''' high, the first gets y = 30 and _nextY becomes 126. The second gets y = 126 and _nextY
    ''' becomes 222. The parent sits at y = 30 + (126 - 30) / 2 = 78.
    ''' </summary>
    Private Function DrawNode(
        node As FhxRecipeTreeNode,
        depth As Integer,
        procedureName As String,
        unitProcedureStep As String,
        operationStep As String) As Point

        ' The context strings are ByVal, so replacing one here affects only this node and its
        ' descendants. Sibling subtrees still receive the values their parent passed down, and a
        ' PHASE node takes its context from its ancestors.
        Dim definitionType As String = NormalizeDefinitionType(node.DefinitionType)
        Select Case definitionType
            Case "PROCEDURE"
                procedureName = node.DisplayName
            Case "UNIT PROCEDURE"
                unitProcedureStep = node.DisplayName
            Case "OPERATION"
                operationStep = node.DisplayName
        End Select

        Dim childLocations As New List(Of Point)

        ' Draw children before drawing this node so we can center this node
        ' on the combined vertical span of the child nodes.
        For Each child As FhxRecipeTreeNode In node.Children
            childLocations.Add(DrawNode(child, depth + 1, procedureName, unitProcedureStep, operationStep))
        Next

        ' The column depends only on depth. For example, depth 2 gives 30 + 2 * (300 + 100) = 830.
        Dim x As Double = MarginSize + (depth * (NodeWidth + HorizontalSpacing))

        Dim height As Double = GetNodeHeight(node, procedureName, unitProcedureStep, operationStep)

        Dim y As Double
        ' A leaf takes the next free slot and moves _nextY past its own height plus the spacing.
        If childLocations.Count = 0 Then
            y = _nextY
            _nextY += height + VerticalSpacing
        Else
            ' A parent's top is the midpoint between its first and last children's tops. A single
            ' child therefore puts the parent level with that child.
            Dim firstChildY As Double = childLocations.First().Y
            Dim lastChildY As Double = childLocations.Last().Y
            y = firstChildY + ((lastChildY - firstChildY) / 2)

            ' A parent taller than the space its children used pushes _nextY down, so the next
            ' subtree starts below the parent and does not overlap it.
            If y + height + VerticalSpacing > _nextY Then
                _nextY = y + height + VerticalSpacing
            End If
        End If

        Dim location As New Point(x, y)

        ' The box is added to Children before its child connectors. The SVG export writes Children
        ' in that order, so the connectors are painted after this box.
        DrawRecipeNode(node, location, procedureName, unitProcedureStep, operationStep)

        For Each childLocation In childLocations
            ' One elbow connector runs from this box's right edge to each child's left edge.
            DrawConnector(location, childLocation)
        Next

        Return location
    End Function

    ''' <summary>
    ''' Builds one box with its type line, its name and one panel per parameter row, and places it
    ''' at the given point. Each panel is also registered with its full step context so that chain
    ''' links can find it later.
    ''' </summary>
    Private Sub DrawRecipeNode(
        node As FhxRecipeTreeNode,
        location As Point,
        procedureName As String,
        unitProcedureStep As String,
        operationStep As String)

        Dim parameterRows As List(Of FhxParameterAnalysisRow) = GetNodeParameterRows(node, procedureName, unitProcedureStep, operationStep)
        ' The height is recomputed with the same arguments DrawNode used. The measured panels
        ' therefore match the ones built below, and the box stays the height its content needs.
        Dim height As Double = GetNodeHeight(node, procedureName, unitProcedureStep, operationStep)

        Dim nodeBorder As New Border With {
            .Width = NodeWidth,
            .Height = height,
            .BorderThickness = New Thickness(2),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(10),
            .Background = GetNodeBackground(node.DefinitionType),
            .BorderBrush = GetNodeBorderBrush(node.DefinitionType)
        }

        Dim stackPanel As New StackPanel()

        Dim typeTextBlock As New TextBlock With {
            .Text = GetNodeTypeText(node),
            .FontSize = 11,
            .FontWeight = FontWeights.Bold,
            .HorizontalAlignment = HorizontalAlignment.Center
        }
        stackPanel.Children.Add(typeTextBlock)

        Dim nameTextBlock As New TextBlock With {
            .Text = node.DisplayName,
            .FontSize = 15,
            .FontWeight = FontWeights.Bold,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 2, 0, 6)
        }
        stackPanel.Children.Add(nameTextBlock)

        ' Parameter region.
        For Each parameterRow In parameterRows
            ' Only a PHASE node passes its own name as the phase. Other levels pass an empty
            ' string.
            Dim phaseName As String = If(NormalizeDefinitionType(node.DefinitionType) = "PHASE", node.DisplayName, "")
            Dim parameterPanel = CreateParameterPanel(node.DefinitionType, parameterRow, operationStep, phaseName)
            stackPanel.Children.Add(parameterPanel)

            Dim parameterName As String = GetParameterName(node.DefinitionType, parameterRow)
            ' The rows were already filtered to non-blank names for this level, so every panel is
            ' normally registered. PhaseStep is filled only for PHASE, matching what
            ' FindParameterLocation compares for that level.
            If String.IsNullOrWhiteSpace(parameterName) = False Then
                _parameterLocations.Add(New DiagramParameterLocation With {
                    .DefinitionType = NormalizeDefinitionType(node.DefinitionType),
                    .ProcedureName = procedureName,
                    .UnitProcedureStep = unitProcedureStep,
                    .OperationStep = operationStep,
                    .PhaseStep = If(NormalizeDefinitionType(node.DefinitionType) = "PHASE", node.DisplayName, ""),
                    .ParameterName = parameterName,
                    .ParameterControl = parameterPanel
                })
            End If
        Next

        nodeBorder.Child = stackPanel

        Canvas.SetLeft(nodeBorder, location.X)
        Canvas.SetTop(nodeBorder, location.Y)
        ' Boxes use z-index 10, which is above the tree connectors at 1 and below the parameter
        ' links at 20. A link therefore stays visible where it crosses a box.
        Canvas.SetZIndex(nodeBorder, 10)

        DiagramCanvas.Children.Add(nodeBorder)

        ' These track the furthest box edges so that DrawDiagram can size the canvas to include
        ' every box.
        _maximumRight = Math.Max(_maximumRight, location.X + NodeWidth)
        _maximumBottom = Math.Max(_maximumBottom, location.Y + height)
    End Sub

    ''' <summary>
    ''' Builds one white parameter card: the name in bold, an optional current value, an optional
    ''' range, and for phases an optional origin tag. The type chooses which set of row properties
    ''' is read.
    ''' </summary>
    Private Function CreateParameterPanel(
        definitionType As String,
        parameterRow As FhxParameterAnalysisRow,
        operationStep As String,
        phaseStep As String) As Border

        Dim parameterName As String = ""
        Dim currentValue As String = ""
        Dim lowLimit As String = ""
        Dim highLimit As String = ""
        Dim units As String = ""

        ' A type matching none of the four cases leaves every field blank, so the card shows only
        ' an empty name line.
        Select Case NormalizeDefinitionType(definitionType)
            Case "PROCEDURE"
                parameterName = parameterRow.ProcedureParameter
                currentValue = parameterRow.ProcedureCurrentValue
                lowLimit = parameterRow.ProcedureLowLimit
                highLimit = parameterRow.ProcedureHighLimit
                units = parameterRow.ProcedureUnits
            Case "UNIT PROCEDURE"
                parameterName = parameterRow.UnitProcedureParameter
                currentValue = parameterRow.UnitProcedureCurrentValue
                lowLimit = parameterRow.UnitProcedureLowLimit
                highLimit = parameterRow.UnitProcedureHighLimit
                units = parameterRow.UnitProcedureUnits
            Case "OPERATION"
                parameterName = parameterRow.OperationParameter
                currentValue = parameterRow.OperationCurrentValue
                lowLimit = parameterRow.OperationLowLimit
                highLimit = parameterRow.OperationHighLimit
                units = parameterRow.OperationUnits
            Case "PHASE"
                parameterName = parameterRow.PhaseParameter
                currentValue = parameterRow.PhaseCurrentValue
                lowLimit = parameterRow.PhaseLowLimit
                highLimit = parameterRow.PhaseHighLimit
                units = parameterRow.PhaseUnits
        End Select

        Dim stack As New StackPanel()

        stack.Children.Add(New TextBlock With {
            .Text = parameterName,
            .FontWeight = FontWeights.Bold,
            .TextWrapping = TextWrapping.Wrap
        })

        ' The current value line is shown only when there is a non-blank value. For example, "50"
        ' becomes "Current Value: 50".
        If String.IsNullOrWhiteSpace(currentValue) = False Then
            stack.Children.Add(New TextBlock With {
                .Text = "Current Value: " & currentValue,
                .FontSize = 11,
                .TextWrapping = TextWrapping.Wrap
            })
        End If

        ' The range line appears when either limit is present. Low "0", high "100" and units "kg"
        ' give "Range: 0 ... 100 kg". A missing low limit leaves the text before the dots empty.
        If String.IsNullOrWhiteSpace(lowLimit) = False OrElse String.IsNullOrWhiteSpace(highLimit) = False Then
            Dim rangeText As String = "Range: " & lowLimit & " ... " & highLimit
            If String.IsNullOrWhiteSpace(units) = False Then
                rangeText &= " " & units
            End If

            stack.Children.Add(New TextBlock With {
                .Text = rangeText,
                .FontSize = 11
            })
        End If

        If NormalizeDefinitionType(definitionType) = "PHASE" Then
            ' Only the origins CONSTANT and OPERATOR, in any case, add a tag, shown upper-cased. A
            ' null origin matches neither and adds nothing.
            If String.Equals(parameterRow.PhaseOrigin, "CONSTANT", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(parameterRow.PhaseOrigin, "OPERATOR", StringComparison.OrdinalIgnoreCase) Then
                stack.Children.Add(New TextBlock With {
                    .Text = parameterRow.PhaseOrigin.ToUpperInvariant(),
                    .FontSize = 10,
                    .FontWeight = FontWeights.Bold,
                    .Foreground = Brushes.SteelBlue,
                    .Margin = New Thickness(0, 3, 0, 0)
                })

            End If

        End If

        ' The 2-unit top and bottom margin is part of the card's measured DesiredSize, so
        ' GetNodeHeight counts it in the box height.
        Dim border As New Border With {
            .Background = Brushes.White,
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(3),
            .Padding = New Thickness(6),
            .Margin = New Thickness(0, 2, 0, 2)
        }

        border.Child = stack

        Return border
    End Function

    Private Shared Function GetDefinitionFromStepName(stepName As String) As String

        If String.IsNullOrWhiteSpace(stepName) Then
            Return ""
        End If

        Dim colonPosition As Integer = stepName.LastIndexOf(":"c)

        If colonPosition <= 0 Then
            Return stepName
        End If

        Return stepName.Substring(0, colonPosition)

    End Function


    ''' <summary>
    ''' Makes type comparisons tolerant of case, spacing and underscores. For example, "
    ''' unit_procedure" becomes "UNIT PROCEDURE", and Nothing becomes "".
    ''' </summary>
    Private Shared Function NormalizeDefinitionType(definitionType As String) As String
        Return If(definitionType, "").Replace("_", " ").Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Draws a three-segment elbow: across to the midpoint of the gap, then vertical, then across
    ''' into the child. A parent at x = 30 gives startX = 330, a child at x = 430 gives endX = 430,
    ''' and the vertical runs at x = 380.
    ''' </summary>
    Private Sub DrawConnector(parentPoint As Point, childPoint As Point)

        Dim startX As Double = parentPoint.X + NodeWidth
        ' Both ends sit 36 below their box's top edge, which is half of the 72 base height. For
        ' boxes without parameters, the line meets the vertical middle.
        Dim startY As Double = parentPoint.Y + 36
        Dim endX As Double = childPoint.X
        Dim endY As Double = childPoint.Y + 36

        Dim middleX As Double = startX + ((endX - startX) / 2)

        Dim path As New Path With {
            .Stroke = Brushes.Gray,
            .StrokeThickness = 1.5
        }

        Dim pathFigure As New PathFigure With {
            .StartPoint = New Point(startX, startY)
        }

        pathFigure.Segments.Add(New LineSegment(New Point(middleX, startY), True))
        pathFigure.Segments.Add(New LineSegment(New Point(middleX, endY), True))
        pathFigure.Segments.Add(New LineSegment(New Point(endX, endY), True))

        Dim geometry As New PathGeometry()
        geometry.Figures.Add(pathFigure)

        path.Data = geometry
        Canvas.SetZIndex(path, 1)

        DiagramCanvas.Children.Add(path)
    End Sub

    ''' <summary>
    ''' Only upper-cases the type and does not call NormalizeDefinitionType. "Phase" shows as PHASE,
    ''' while an underscore form such as "unit_procedure" reaches Else and is shown as stored.
    ''' </summary>
    Private Shared Function GetNodeTypeText(node As FhxRecipeTreeNode) As String
        Select Case If(node.DefinitionType, "").ToUpperInvariant()
            Case "PROCEDURE"
                Return "PROCEDURE"
            Case "UNIT PROCEDURE"
                Return "UNIT PROCEDURE"
            Case "OPERATION"
                Return "OPERATION"
            Case "PHASE"
                Return "PHASE"
            Case Else
                Return node.DefinitionType
        End Select
    End Function

    ''' <summary>
    ''' Picks a fill per level using the same upper-case-only match. Any other type, including
    ''' underscore forms, gets WhiteSmoke.
    ''' </summary>
    Private Shared Function GetNodeBackground(definitionType As String) As Brush
        Select Case If(definitionType, "").ToUpperInvariant()
            Case "PROCEDURE"
                Return New SolidColorBrush(Color.FromRgb(231, 238, 248))
            Case "UNIT PROCEDURE"
                Return New SolidColorBrush(Color.FromRgb(237, 247, 237))
            Case "OPERATION"
                Return New SolidColorBrush(Color.FromRgb(255, 244, 214))
            Case "PHASE"
                Return New SolidColorBrush(Color.FromRgb(241, 232, 250))
            Case Else
                Return Brushes.WhiteSmoke
        End Select
    End Function

    ''' <summary>
    ''' The border colour matches the fill chosen in GetNodeBackground. Unmatched types get Gray.
    ''' </summary>
    Private Shared Function GetNodeBorderBrush(definitionType As String) As Brush
        Select Case If(definitionType, "").ToUpperInvariant()
            Case "PROCEDURE"
                Return New SolidColorBrush(Color.FromRgb(76, 120, 168))
            Case "UNIT PROCEDURE"
                Return New SolidColorBrush(Color.FromRgb(90, 154, 97))
            Case "OPERATION"
                Return New SolidColorBrush(Color.FromRgb(200, 150, 32))
            Case "PHASE"
                Return New SolidColorBrush(Color.FromRgb(129, 86, 179))
            Case Else
                Return Brushes.Gray
        End Select
    End Function

    ''' <summary>
    ''' Height is the 72 base plus a wrapped name's further lines and the measured height of every
    ''' parameter panel. The panels are built here only to be measured and are then discarded.
    ''' DrawRecipeNode builds its own copies, so both must pass the same CreateParameterPanel
    ''' arguments or the box will not fit its content.
    ''' </summary>
    Private Function GetNodeHeight(
        node As FhxRecipeTreeNode,
        procedureName As String,
        unitProcedureStep As String,
        operationStep As String) As Double

        Dim parameterRows As List(Of FhxParameterAnalysisRow) = GetNodeParameterRows(node, procedureName, unitProcedureStep, operationStep)
        Dim nodeHeight As Double = MinimumNodeHeight

        ' The base height holds a one-line name; a name that wraps adds its further lines.
        Dim nameTextBlock As New TextBlock With {.Text = node.DisplayName, .FontSize = 15, .FontWeight = FontWeights.Bold, .TextWrapping = TextWrapping.Wrap}
        ' The name is measured without a width limit to get the height of a single line.
        nameTextBlock.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Dim oneLineHeight As Double = nameTextBlock.DesiredSize.Height
        ' The name is measured again at the 276 content width. If a name wraps from a 20-high line
        ' to 40, the box grows by 20.
        nameTextBlock.Measure(New Size(NodeWidth - 24, Double.PositiveInfinity))
        nodeHeight += nameTextBlock.DesiredSize.Height - oneLineHeight

        For Each parameterRow In parameterRows
            Dim phaseName As String = If(NormalizeDefinitionType(node.DefinitionType) = "PHASE", node.DisplayName, "")
            Dim panel As Border = CreateParameterPanel(node.DefinitionType, parameterRow, operationStep, phaseName)
            ' Fixing the card's width to the content width makes its text wrap as it will inside
            ' the box, so the measured height is the drawn height.
            panel.Width = NodeWidth - 24
            panel.Measure(New Size(panel.Width, Double.PositiveInfinity))
            nodeHeight += panel.DesiredSize.Height
        Next

        Return nodeHeight
    End Function

    ''' <summary>
    ''' Picks the rows whose step context matches this node down to its own level and whose
    ''' parameter name at that level is non-blank. It keeps the first row for each name, compared
    ''' case-insensitively, in first-appearance order. Rows "Temp", "TEMP" and "Speed" yield two
    ''' cards, "Temp" then "Speed".
    ''' </summary>
    Private Function GetNodeParameterRows(
        node As FhxRecipeTreeNode,
        procedureName As String,
        unitProcedureStep As String,
        operationStep As String) As List(Of FhxParameterAnalysisRow)

        Select Case NormalizeDefinitionType(node.DefinitionType)

            Case "PROCEDURE"
                Return _parameterRows _
                    .Where(Function(row) String.Equals(row.ProcedureName, procedureName, StringComparison.OrdinalIgnoreCase) _
                        AndAlso String.IsNullOrWhiteSpace(row.ProcedureParameter) = False) _
                    .GroupBy(Function(row) row.ProcedureParameter, StringComparer.OrdinalIgnoreCase) _
                    .Select(Function(group) group.First()) _
                    .ToList()
            Case "UNIT PROCEDURE"
                Return _parameterRows _
                .Where(Function(row) String.Equals(row.ProcedureName, procedureName, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(row.UnitProcedureStep, unitProcedureStep, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.IsNullOrWhiteSpace(row.UnitProcedureParameter) = False) _
                .GroupBy(Function(row) row.UnitProcedureParameter, StringComparer.OrdinalIgnoreCase) _
                .Select(Function(group) group.First()) _
                .ToList()
            Case "OPERATION"
                Return _parameterRows _
                .Where(Function(row) String.Equals(row.ProcedureName, procedureName, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(row.UnitProcedureStep, unitProcedureStep, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(row.OperationStep, operationStep, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.IsNullOrWhiteSpace(row.OperationParameter) = False) _
                .GroupBy(Function(row) row.OperationParameter, StringComparer.OrdinalIgnoreCase) _
                .Select(Function(group) group.First()) _
                .ToList()
            Case "PHASE"
                Return _parameterRows _
                .Where(Function(row) String.Equals(row.ProcedureName, procedureName, StringComparison.OrdinalIgnoreCase) _
                AndAlso String.Equals(row.UnitProcedureStep, unitProcedureStep, StringComparison.OrdinalIgnoreCase) _
                AndAlso String.Equals(row.OperationStep, operationStep, StringComparison.OrdinalIgnoreCase) _
                AndAlso String.Equals(row.PhaseStep, node.DisplayName, StringComparison.OrdinalIgnoreCase) _
                AndAlso String.IsNullOrWhiteSpace(row.PhaseParameter) = False) _
                .GroupBy(Function(row) row.PhaseParameter, StringComparer.OrdinalIgnoreCase) _
                .Select(Function(group) group.First()) _
                .ToList()

            ' Other node types return a new empty list, so their boxes have no cards and take the
            ' base height plus any name wrap.
            Case Else
                Return New List(Of FhxParameterAnalysisRow)
        End Select

    End Function

    ''' <summary>
    ''' Finds the drawn card for one chain member. The member's own StepName identifies its level,
    ''' while the outer levels come from the context DrawParameterConnections has gathered. The
    ''' first match wins, and Nothing is returned when nothing matches or the type is not one of the
    ''' four.
    ''' </summary>
    Private Function FindParameterLocation(
        chainNode As FhxParameterChainNode,
        procedureName As String,
        unitProcedureStep As String,
        operationStep As String) As DiagramParameterLocation

        Select Case NormalizeDefinitionType(chainNode.DefinitionType)
            Case "PROCEDURE"
                ' At procedure level, the procedure name given by the caller and the parameter
                ' name identify the card.
                Return _parameterLocations.FirstOrDefault(
                    Function(location) location.DefinitionType = "PROCEDURE" _
                    AndAlso String.Equals(location.ProcedureName, procedureName, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(location.ParameterName, chainNode.Parameter, StringComparison.OrdinalIgnoreCase))

            Case "UNIT PROCEDURE"
                ' At unit procedure level, the member's StepName is compared with the stored unit
                ' procedure step instead of the gathered context.
                Return _parameterLocations.FirstOrDefault(
                    Function(location) location.DefinitionType = "UNIT PROCEDURE" _
                    AndAlso String.Equals(location.ProcedureName, procedureName, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(location.UnitProcedureStep, chainNode.StepName, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(location.ParameterName, chainNode.Parameter, StringComparison.OrdinalIgnoreCase))

            Case "OPERATION"
                Return _parameterLocations.FirstOrDefault(
                    Function(location) location.DefinitionType = "OPERATION" _
                    AndAlso String.Equals(location.ProcedureName, procedureName, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(location.UnitProcedureStep, unitProcedureStep, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(location.OperationStep, chainNode.StepName, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(location.ParameterName, chainNode.Parameter, StringComparison.OrdinalIgnoreCase))

            Case "PHASE"
                Return _parameterLocations.FirstOrDefault(
                    Function(location) location.DefinitionType = "PHASE" _
                    AndAlso String.Equals(location.ProcedureName, procedureName, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(location.UnitProcedureStep, unitProcedureStep, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(location.OperationStep, operationStep, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(location.PhaseStep, chainNode.StepName, StringComparison.OrdinalIgnoreCase) _
                    AndAlso String.Equals(location.ParameterName, chainNode.Parameter, StringComparison.OrdinalIgnoreCase))
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' For each chain with two or more members, walks the members in order. It gathers the
    ''' procedure, unit procedure and operation context from the members and links each found card
    ''' to the previous found card.
    ''' </summary>
    Private Sub DrawParameterConnections()
        For Each chain In _parameterChains
            ' A chain with one parameter has nothing to connect.
            If chain.Nodes.Count < 2 Then
                Continue For
            End If

            ' The context is reset for every chain, so a chain cannot inherit the step names of
            ' the one before it.
            Dim procedureName As String = ""
            Dim unitProcedureStep As String = ""
            Dim operationStep As String = ""

            Dim sourceLocation As DiagramParameterLocation = Nothing

            For Each chainNode In chain.Nodes

                ' Procedure members set the procedure from their Definition, and unit procedure
                ' and operation members set their step when non-blank. Phase members leave the
                ' context unchanged.
                Select Case NormalizeDefinitionType(chainNode.DefinitionType)

                    Case "PROCEDURE"
                        procedureName = chainNode.Definition

                    Case "UNIT_PROCEDURE", "UNIT PROCEDURE"
                        If String.IsNullOrWhiteSpace(chainNode.StepName) = False Then
                            unitProcedureStep = chainNode.StepName
                        End If

                    Case "OPERATION"
                        If String.IsNullOrWhiteSpace(chainNode.StepName) = False Then
                            operationStep = chainNode.StepName
                        End If

                End Select

                Dim targetLocation = FindParameterLocation(chainNode, procedureName, unitProcedureStep, operationStep)

                ' A member with no drawn card resets the source, so the chain is broken at that
                ' point. No line jumps over the gap.
                If targetLocation Is Nothing Then
                    sourceLocation = Nothing
                    Continue For
                End If

                ' A line is drawn only between two consecutive members whose cards were both
                ' found.
                If sourceLocation IsNot Nothing Then
                    DrawParameterConnector(sourceLocation, targetLocation)
                End If

                sourceLocation = targetLocation
            Next
        Next
    End Sub

    ''' <summary>
    ''' Draws a steel-blue elbow from the middle of the source card's right edge to the middle of
    ''' the target card's left edge. It does nothing if either card is missing.
    ''' </summary>
    Private Sub DrawParameterConnector(sourceLocation As DiagramParameterLocation, targetLocation As DiagramParameterLocation)

        If sourceLocation.ParameterControl Is Nothing OrElse targetLocation.ParameterControl Is Nothing Then
            Return
        End If

        ' TranslatePoint and the Actual sizes are only meaningful after layout, which is why this
        ' runs from ContentRendered rather than during construction.
        Dim sourcePoint As Point = sourceLocation.ParameterControl.TranslatePoint(
            New Point(sourceLocation.ParameterControl.ActualWidth,
            sourceLocation.ParameterControl.ActualHeight / 2),
            DiagramCanvas)

        Dim targetPoint As Point = targetLocation.ParameterControl.TranslatePoint(
            New Point(0,
            targetLocation.ParameterControl.ActualHeight / 2),
            DiagramCanvas)

        ' The vertical part runs halfway between the two cards. A source at x = 326 and a target
        ' at x = 430 give x = 378.
        Dim middleX As Double = sourcePoint.X + ((targetPoint.X - sourcePoint.X) / 2)

        Dim path As New Path With {
            .Stroke = Brushes.SteelBlue,
            .StrokeThickness = 2
        }

        Dim pathFigure As New PathFigure With {
            .StartPoint = sourcePoint
        }

        pathFigure.Segments.Add(New LineSegment(New Point(middleX, sourcePoint.Y), True))
        pathFigure.Segments.Add(New LineSegment(New Point(middleX, targetPoint.Y), True))
        pathFigure.Segments.Add(New LineSegment(targetPoint, True))

        Dim geometry As New PathGeometry()
        geometry.Figures.Add(pathFigure)

        path.Data = geometry
        ' The z-index of 20 keeps these links above the boxes (10) and the tree connectors (1).
        Canvas.SetZIndex(path, 20)

        DiagramCanvas.Children.Add(path)
    End Sub

    ''' <summary>
    ''' Returns the parameter name for the level given by the definition type. It reads the same
    ''' property that GetNodeParameterRows filtered on, and returns "" for any other type.
    ''' </summary>
    Private Shared Function GetParameterName(definitionType As String, parameterRow As FhxParameterAnalysisRow) As String

        Select Case NormalizeDefinitionType(definitionType)

            Case "PROCEDURE"
                Return parameterRow.ProcedureParameter

            Case "UNIT PROCEDURE"
                Return parameterRow.UnitProcedureParameter

            Case "OPERATION"
                Return parameterRow.OperationParameter

            Case "PHASE"
                Return parameterRow.PhaseParameter

            Case Else
                Return ""

        End Select

    End Function

    Private Sub CopyToClipboard_Click(sender As Object, e As RoutedEventArgs)

        ' Forces layout so that the Actual sizes reflect the current canvas before the image size
        ' is taken.
        DiagramCanvas.UpdateLayout()

        Dim imageWidth As Integer = CInt(Math.Ceiling(DiagramCanvas.ActualWidth))
        Dim imageHeight As Integer = CInt(Math.Ceiling(DiagramCanvas.ActualHeight))

        ' A canvas that has not been laid out has zero size, and nothing is copied in that case.
        If imageWidth <= 0 OrElse imageHeight <= 0 Then
            Return
        End If

        ' Render the same Canvas that was drawn on screen.
        ' This copies everything currently visible in DiagramCanvas.
        Dim renderTargetBitmap As New RenderTargetBitmap(
            imageWidth,
            imageHeight,
            96,
            96,
            PixelFormats.Pbgra32)

        ' At 96 DPI, one pixel equals one device-independent unit, so a 1000 by 500 canvas becomes
        ' a 1000 by 500 bitmap containing every child drawn so far.
        renderTargetBitmap.Render(DiagramCanvas)

        Clipboard.SetImage(renderTargetBitmap)
    End Sub

    Private Sub ExportSvg_Click(sender As Object, e As RoutedEventArgs)

        DiagramCanvas.UpdateLayout()

        ' The suggested file name is the diagram title with characters that are invalid in file
        ' names replaced. For example, "Mix/Heat" becomes "Mix_Heat.svg".
        Dim dialog As New SaveFileDialog With {
            .Title = "Export Recipe Diagram as SVG",
            .Filter = "SVG files (*.svg)|*.svg",
            .DefaultExt = ".svg",
            .AddExtension = True,
            .FileName = MakeSafeFileName(DiagramTitle.Text) & ".svg"
        }

        If dialog.ShowDialog(Me) <> True Then
            Return
        End If

        ' The SVG is built only after the user confirms a path. It relies on the layout updated at
        ' the start of this handler.
        Dim svgText As String = CreateSvg()

        ' Write a true UTF-8 file without a byte order mark.
        IO.File.WriteAllText(
            dialog.FileName,
            svgText,
            New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
    End Sub

    ''' <summary>
    ''' Replaces every character in GetInvalidFileNameChars with an underscore, then trims the ends.
    ''' Interior spaces are kept.
    ''' </summary>
    Private Shared Function MakeSafeFileName(value As String) As String
        Dim safeName As String = value

        For Each invalidCharacter As Char In IO.Path.GetInvalidFileNameChars()
            safeName = safeName.Replace(invalidCharacter, "_"c)
        Next

        Return safeName.Trim()
    End Function

    ''' <summary>
    ''' Builds the SVG in memory: a white background rectangle, then one or more elements for each
    ''' canvas child. The sizes and positions are taken from the laid-out WPF elements.
    ''' </summary>
    Private Function CreateSvg() As String

        Dim width As Double = Math.Ceiling(DiagramCanvas.ActualWidth)
        Dim height As Double = Math.Ceiling(DiagramCanvas.ActualHeight)

        Dim settings As New XmlWriterSettings With {
            .Indent = True,
            .OmitXmlDeclaration = False,
            .Encoding = New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)
        }

        ' This writer reports UTF-8, so the XML declaration agrees with the UTF-8 bytes that
        ' ExportSvg writes.
        Using stringWriter As New StringWriterWithEncoding(New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
            Using xmlWriter As XmlWriter = XmlWriter.Create(stringWriter, settings)

                xmlWriter.WriteStartDocument()

                xmlWriter.WriteStartElement("svg", "http://www.w3.org/2000/svg")
                xmlWriter.WriteAttributeString("width", FormatSvgNumber(width))
                xmlWriter.WriteAttributeString("height", FormatSvgNumber(height))
                ' The viewBox equals the width and height, so one SVG unit maps to one WPF unit.
                ' Canvas coordinates can therefore be written unchanged.
                xmlWriter.WriteAttributeString("viewBox", $"0 0 {FormatSvgNumber(width)} {FormatSvgNumber(height)}")
                xmlWriter.WriteAttributeString("version", "1.1")

                ' White background.
                xmlWriter.WriteStartElement("rect")
                xmlWriter.WriteAttributeString("x", "0")
                xmlWriter.WriteAttributeString("y", "0")
                xmlWriter.WriteAttributeString("width", FormatSvgNumber(width))
                xmlWriter.WriteAttributeString("height", FormatSvgNumber(height))
                xmlWriter.WriteAttributeString("fill", "white")
                xmlWriter.WriteEndElement()

                ' Export in the original order.
                For Each control As UIElement In DiagramCanvas.Children
                    ' Canvas z-index is not read here. In the SVG, each element paints over the
                    ' ones before it, following the order of Children.
                    WriteSvgElement(xmlWriter, control)
                Next

                xmlWriter.WriteEndElement()

                xmlWriter.WriteEndDocument()
            End Using

            Return stringWriter.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Uses at most three decimals and no trailing zeros, with the invariant culture so the decimal
    ''' separator is always a point. For example, 12.34567 becomes "12.346" and 300 becomes "300".
    ''' </summary>
    Private Shared Function FormatSvgNumber(value As Double) As String
        Return value.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Only solid brushes are converted, and alpha is dropped. Brushes.White becomes "#FFFFFF",
    ''' while Nothing or any other brush type becomes "none".
    ''' </summary>
    Private Shared Function BrushToSvg(brush As Brush) As String
        Dim solidBrush = TryCast(brush, SolidColorBrush)

        If solidBrush Is Nothing Then
            Return "none"
        End If

        Return $"#{solidBrush.Color.R:X2}{solidBrush.Color.G:X2}{solidBrush.Color.B:X2}"
    End Function

    ''' <summary>
    ''' Only Path and Border children are exported. Any other element on the canvas is skipped.
    ''' </summary>
    Private Sub WriteSvgElement(writer As XmlWriter, element As UIElement)

        Dim path = TryCast(element, Path)

        If path IsNot Nothing Then
            WriteSvgPath(writer, path)
            Return
        End If

        Dim border = TryCast(element, Border)

        If border IsNot Nothing Then
            WriteSvgBorder(writer, border)
            Return
        End If

    End Sub

    ''' <summary>
    ''' Converts each figure to an M command followed by one L command per LineSegment. A connector
    ''' therefore becomes something like "M 330 66 L 380 66 L 380 114 L 430 114". Segments of other
    ''' types are left out.
    ''' </summary>
    Private Sub WriteSvgPath(writer As XmlWriter, path As Path)

        Dim geometry = TryCast(path.Data, PathGeometry)

        If geometry Is Nothing Then
            Return
        End If

        Dim data As New StringBuilder()

        For Each figure As PathFigure In geometry.Figures
            data.Append("M ")
            data.Append(FormatSvgNumber(figure.StartPoint.X))
            data.Append(" ")
            data.Append(FormatSvgNumber(figure.StartPoint.Y))

            For Each segment As PathSegment In figure.Segments
                Dim lineSegment = TryCast(segment, LineSegment)

                If lineSegment IsNot Nothing Then
                    data.Append(" L ")
                    data.Append(FormatSvgNumber(lineSegment.Point.X))
                    data.Append(" ")
                    data.Append(FormatSvgNumber(lineSegment.Point.Y))
                End If
            Next
        Next

        ' Only a geometry with no figures leaves the data empty. No path element is written in
        ' that case.
        If data.Length = 0 Then
            Return
        End If

        writer.WriteStartElement("path")
        writer.WriteAttributeString("d", data.ToString())
        writer.WriteAttributeString("fill", "none")
        writer.WriteAttributeString("stroke", BrushToSvg(path.Stroke))
        writer.WriteAttributeString("stroke-width", FormatSvgNumber(path.StrokeThickness))
        writer.WriteEndElement()

    End Sub

    Private Sub WriteSvgBorder(writer As XmlWriter, border As Border)

        Dim left As Double = Canvas.GetLeft(border)
        Dim top As Double = Canvas.GetTop(border)

        ' Canvas.GetLeft and GetTop return NaN when no position was set, and such an element sits
        ' at the origin, so 0 is used.
        If Double.IsNaN(left) Then
            left = 0
        End If

        If Double.IsNaN(top) Then
            top = 0
        End If

        writer.WriteStartElement("rect")
        writer.WriteAttributeString("x", FormatSvgNumber(left))
        writer.WriteAttributeString("y", FormatSvgNumber(top))
        writer.WriteAttributeString("width", FormatSvgNumber(border.ActualWidth))
        writer.WriteAttributeString("height", FormatSvgNumber(border.ActualHeight))
        ' SVG rect takes a single corner radius, so only the top-left radius is used. Likewise,
        ' only the left border thickness is used as the stroke width.
        writer.WriteAttributeString("rx", FormatSvgNumber(border.CornerRadius.TopLeft))
        writer.WriteAttributeString("ry", FormatSvgNumber(border.CornerRadius.TopLeft))
        writer.WriteAttributeString("fill", BrushToSvg(border.Background))
        writer.WriteAttributeString("stroke", BrushToSvg(border.BorderBrush))
        writer.WriteAttributeString("stroke-width", FormatSvgNumber(border.BorderThickness.Left))
        writer.WriteEndElement()

        WriteSvgBorderContent(writer, border, left, top)

    End Sub

    ''' <summary>
    ''' Walks the box's StackPanel. Text lines are written with WriteSvgTextBlock and parameter
    ''' cards with WriteSvgParameterBorder. Other child types are ignored.
    ''' </summary>
    Private Sub WriteSvgBorderContent(writer As XmlWriter, border As Border, borderLeft As Double, borderTop As Double)

        Dim stackPanel = TryCast(border.Child, StackPanel)

        If stackPanel Is Nothing Then
            Return
        End If

        For Each child As UIElement In stackPanel.Children

            Dim textBlock = TryCast(child, TextBlock)

            If textBlock IsNot Nothing Then
                WriteSvgTextBlock(writer, textBlock, borderLeft, borderTop)
                Continue For
            End If

            Dim parameterBorder = TryCast(child, Border)

            If parameterBorder IsNot Nothing Then
                WriteSvgParameterBorder(writer, parameterBorder, borderLeft, borderTop)
            End If

        Next

    End Sub

    Private Sub WriteSvgTextBlock(writer As XmlWriter, textBlock As TextBlock, borderLeft As Double, borderTop As Double)
        If String.IsNullOrEmpty(textBlock.Text) Then
            Return
        End If

        ' The point is the TextBlock's top-left corner in canvas coordinates.
        Dim point As Point = textBlock.TranslatePoint(New Point(0, 0), DiagramCanvas)
        Dim x As Double = point.X
        ' point.Y is the top of the TextBlock layout box.
        ' SVG text y is measured to the text baseline, so move down by
        ' one font size to match the WPF TextBlock visual position.
        Dim y As Double = point.Y + textBlock.FontSize

        writer.WriteStartElement("text")

        If textBlock.HorizontalAlignment = HorizontalAlignment.Center Then
            ' The TextBlock itself may be as wide as the node, but its visible
            ' text is centered inside the node.  SVG text should therefore be
            ' centered on the node center, not the full TextBlock width.
            x = borderLeft + (NodeWidth / 2)
            writer.WriteAttributeString("text-anchor", "middle")
        End If

        writer.WriteAttributeString("x", FormatSvgNumber(x))
        writer.WriteAttributeString("y", FormatSvgNumber(y))
        writer.WriteAttributeString("font-family", textBlock.FontFamily.Source)
        writer.WriteAttributeString("font-size", FormatSvgNumber(textBlock.FontSize))
        writer.WriteAttributeString("fill", BrushToSvg(textBlock.Foreground))

        ' FontWeight compares by numeric weight, so Bold and any heavier weight are all written as
        ' bold.
        If textBlock.FontWeight >= FontWeights.Bold Then
            writer.WriteAttributeString("font-weight", "bold")
        End If

        ' The whole text goes into one SVG text element, without splitting it into lines.
        writer.WriteString(textBlock.Text)
        writer.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Writes a card's rectangle at its canvas position and then each TextBlock inside it. The box
    ''' offsets passed in are not needed, because every position comes from TranslatePoint.
    ''' </summary>
    Private Sub WriteSvgParameterBorder(writer As XmlWriter, parameterBorder As Border, borderLeft As Double, borderTop As Double)

        Dim point As Point = parameterBorder.TranslatePoint(New Point(0, 0), DiagramCanvas)

        writer.WriteStartElement("rect")
        writer.WriteAttributeString("x", FormatSvgNumber(point.X))
        writer.WriteAttributeString("y", FormatSvgNumber(point.Y))
        writer.WriteAttributeString("width", FormatSvgNumber(parameterBorder.ActualWidth))
        writer.WriteAttributeString("height", FormatSvgNumber(parameterBorder.ActualHeight))
        writer.WriteAttributeString("rx", FormatSvgNumber(parameterBorder.CornerRadius.TopLeft))
        writer.WriteAttributeString("ry", FormatSvgNumber(parameterBorder.CornerRadius.TopLeft))
        writer.WriteAttributeString("fill", BrushToSvg(parameterBorder.Background))
        writer.WriteAttributeString("stroke", BrushToSvg(parameterBorder.BorderBrush))
        writer.WriteAttributeString("stroke-width", FormatSvgNumber(parameterBorder.BorderThickness.Left))
        writer.WriteEndElement()

        Dim stackPanel = TryCast(parameterBorder.Child, StackPanel)

        If stackPanel Is Nothing Then
            Return
        End If

        For Each child As UIElement In stackPanel.Children
            Dim textBlock = TryCast(child, TextBlock)

            If textBlock IsNot Nothing Then
                WriteSvgParameterTextBlock(writer, textBlock)
            End If
        Next

    End Sub

    ''' <summary>
    ''' SVG text does not wrap, so each card line is split into rows at the width WPF laid it out
    ''' with. Each row becomes its own text element, placed one line step lower than the last.
    ''' </summary>
    Private Sub WriteSvgParameterTextBlock(writer As XmlWriter, textBlock As TextBlock)
        If String.IsNullOrEmpty(textBlock.Text) Then
            Return
        End If

        Dim point As Point = textBlock.TranslatePoint(New Point(0, 0), DiagramCanvas)
        Dim x As Double = point.X
        ' The TextBlock's laid-out width is the wrap limit, which keeps the SVG rows close to the
        ' rows WPF showed.
        Dim availableWidth As Double = textBlock.ActualWidth
        Dim typeface As New Typeface(
            textBlock.FontFamily,
            textBlock.FontStyle,
            textBlock.FontWeight,
            textBlock.FontStretch)
        ' When LineHeight is automatic (NaN), the step is 1.2 times the font size, so 11-point
        ' text advances 13.2 per row.
        Dim lineStep As Double = If(Double.IsNaN(textBlock.LineHeight), textBlock.FontSize * 1.2, textBlock.LineHeight)

        Dim remainingText As String = textBlock.Text
        ' point.Y is the top of the WPF TextBlock layout box.  SVG <text> y is
        ' the baseline of the first line, so move down by one font size.
        ' Subsequent wrapped text lines are moved down by the same line spacing
        ' used by WPF.
        Dim lineY As Double = point.Y + textBlock.FontSize

        While remainingText.Length > 0
            Dim lineLength As Integer = GetSvgWrappedLineLength(
                remainingText,
                typeface,
                textBlock.FontSize,
                availableWidth,
                textBlock.FlowDirection,
                VisualTreeHelper.GetDpi(textBlock).PixelsPerDip)

            ' A non-positive length would make no progress, so the loop stops instead of spinning
            ' forever.
            If lineLength <= 0 Then
                Exit While
            End If

            ' Trailing spaces at a break are dropped from the row, and leading spaces are trimmed
            ' from the rest below. For example, "ab cd" split after "ab " gives the rows "ab" and
            ' "cd".
            Dim currentLine As String = remainingText.Substring(0, lineLength).TrimEnd()

            writer.WriteStartElement("text")
            writer.WriteAttributeString("x", FormatSvgNumber(x))
            writer.WriteAttributeString("y", FormatSvgNumber(lineY))
            writer.WriteAttributeString("font-family", textBlock.FontFamily.Source)
            writer.WriteAttributeString("font-size", FormatSvgNumber(textBlock.FontSize))
            writer.WriteAttributeString("fill", BrushToSvg(textBlock.Foreground))

            If textBlock.FontWeight >= FontWeights.Bold Then
                writer.WriteAttributeString("font-weight", "bold")
            End If

            writer.WriteString(currentLine)
            writer.WriteEndElement()

            remainingText = remainingText.Substring(lineLength).TrimStart()
            lineY += lineStep
        End While
    End Sub

    ''' <summary>
    ''' Returns how many characters of the text fit on the next row. Text that fits returns its full
    ''' length. Otherwise it measures ever longer prefixes until one overflows, and breaks after the
    ''' last whitespace seen or, failing that, before the overflowing character. This builds a
    ''' FormattedText for each prefix.
    ''' </summary>
    Private Shared Function GetSvgWrappedLineLength(
        text As String,
        typeface As Typeface,
        fontSize As Double,
        maximumWidth As Double,
        flowDirection As FlowDirection,
        pixelsPerDip As Double) As Integer

        If String.IsNullOrEmpty(text) Then
            Return 0
        End If

        Dim wholeText As New FormattedText(
            text,
            CultureInfo.CurrentCulture,
            flowDirection,
            typeface,
            fontSize,
            Brushes.Black,
            pixelsPerDip)

        ' This fast path avoids the per-character loop for text that already fits. Trailing spaces
        ' count toward the width.
        If wholeText.WidthIncludingTrailingWhitespace <= maximumWidth Then
            Return text.Length
        End If

        Dim lastWordBreak As Integer = -1

        For length As Integer = 1 To text.Length
            Dim candidate As String = text.Substring(0, length)

            Dim candidateText As New FormattedText(
                candidate,
                CultureInfo.CurrentCulture,
                flowDirection,
                typeface,
                fontSize,
                Brushes.Black,
                pixelsPerDip)

            ' When "ab c" is the first prefix to overflow, a whitespace was seen at length 3, so
            ' "ab " is returned.
            If candidateText.WidthIncludingTrailingWhitespace > maximumWidth Then
                If lastWordBreak > 0 Then
                    Return lastWordBreak
                End If

                ' With no earlier whitespace, the row breaks mid-word before the overflowing
                ' character. The result is at least 1, so even a single character wider than the
                ' limit moves the caller forward.
                Return Math.Max(1, length - 1)
            End If

            ' Recording the length that includes the whitespace lets the caller cut after the
            ' space and then trim it away.
            If Char.IsWhiteSpace(text(length - 1)) Then
                lastWordBreak = length
            End If
        Next

        Return text.Length

    End Function

End Class
