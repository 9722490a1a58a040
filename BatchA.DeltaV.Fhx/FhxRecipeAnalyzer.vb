Imports System.IO
Imports BatchA.DeltaV.Fhx.Model

''' <summary>
''' Builds the recipe tree, the phase usages and the parameter analysis from loaded FHX documents.
''' A procedure's steps are unit procedures, a unit procedure's are operations and an operation's are
''' phase classes. Names match ignoring case; where a name is defined twice, the first loaded wins.
''' </summary>
Public Module FhxRecipeAnalyzer

    ''' <summary>
    ''' The levels top first, as recipe TYPE words. The tree's DefinitionType has a space for "_".
    ''' </summary>
    Private ReadOnly LevelTypes As String() = {"PROCEDURE", "UNIT_PROCEDURE", "OPERATION", "PHASE"}
    ''' <summary>
    ''' The prefix of each level's columns in FhxParameterAnalysisRow.
    ''' </summary>
    Private ReadOnly LevelColumns As String() = {"Procedure", "UnitProcedure", "Operation", "Phase"}
    Private Const PhaseLevel As Integer = 3

    ''' <summary>
    ''' A loaded recipe or phase class. Info is Nothing for a phase class.
    ''' </summary>
    Private Class Definition
        Public Level As Integer
        Public Block As FhxBlock
        Public Info As FhxRecipeInfo
        Public SourceFile As String
    End Class

    ''' <summary>
    ''' One node on the way from a root down to the node being built. StepBlock is the STEP of the
    ''' recipe above that uses this definition, Nothing for a root; Definition is Nothing when missing.
    ''' </summary>
    Private Class Frame
        Public Node As FhxRecipeTreeNode
        Public Level As Integer
        Public Definition As Definition
        Public StepBlock As FhxBlock
    End Class

    Public Function Analyze(documents As IEnumerable(Of FhxDocument)) As FhxRecipeAnalysis
        Dim analysis As New FhxRecipeAnalysis()
        Dim definitions = LevelTypes.Select(Function(x) New Dictionary(Of String, Definition)(StringComparer.OrdinalIgnoreCase)).ToArray()
        Dim usedNames = LevelTypes.Select(Function(x) New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)).ToArray()
        Dim candidateRoots As New List(Of Definition)

        For Each document In documents
            Dim sourceFile As String = Path.GetFileName(document.FilePath)

            For Each block In document.Blocks
                Dim name As String = block.GetValue("NAME")

                If String.Equals(block.Keyword, "BATCH_RECIPE", StringComparison.OrdinalIgnoreCase) Then
                    Dim info As New FhxRecipeInfo With {.RecipeType = block.GetValue("TYPE"), .Name = name}
                    analysis.Recipes.Add(info)
                    AddParameterUsages(analysis, block, info)

                    Dim level As Integer = Array.IndexOf(LevelTypes, info.RecipeType.ToUpperInvariant())
                    If level < 0 OrElse level = PhaseLevel Then Continue For

                    ' A later recipe of a name already defined is left out, and so are its steps.
                    If Not definitions(level).ContainsKey(name) Then
                        Dim definition As New Definition With {.Level = level, .Block = block, .Info = info, .SourceFile = sourceFile}
                        definitions(level).Add(name, definition)
                        candidateRoots.Add(definition)
                        For Each stepBlock In GetSteps(block)
                            usedNames(level + 1).Add(stepBlock.GetValue("DEFINITION"))
                        Next
                    End If

                ElseIf String.Equals(block.Keyword, "BATCH_EQUIPMENT_PHASE_CLASS", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not definitions(PhaseLevel).ContainsKey(name) Then
                    definitions(PhaseLevel).Add(name, New Definition With {.Level = PhaseLevel, .Block = block, .SourceFile = sourceFile})
                End If
            Next
        Next

        For Each root In candidateRoots.Where(Function(x) Not usedNames(x.Level).Contains(x.Info.Name))
            analysis.RecipeTreeRoots.Add(BuildNode(analysis, definitions, New List(Of Frame), root.Level, root.Info.Name, root.Info.Name, Nothing))
        Next

        Return analysis
    End Function

    ''' <summary>
    ''' The STEP blocks directly in the recipe's PFC_ALGORITHM that name a definition, in file order.
    ''' </summary>
    Private Function GetSteps(recipe As FhxBlock) As IEnumerable(Of FhxBlock)
        Return recipe.Children("PFC_ALGORITHM").SelectMany(Function(pfc) pfc.Children("STEP")) _
            .Where(Function(stepBlock) Not String.IsNullOrWhiteSpace(stepBlock.GetValue("DEFINITION")))
    End Function

    Private Sub AddParameterUsages(analysis As FhxRecipeAnalysis, recipe As FhxBlock, info As FhxRecipeInfo)
        For Each formulaParameter In recipe.Children("FORMULA_PARAMETER")
            analysis.ParameterUsages.Add(New FhxRecipeParameterUsage With {
                .RecipeType = info.RecipeType, .Recipe = info.Name, .SourceLine = formulaParameter.Line})
        Next

        For Each stepBlock In GetSteps(recipe)
            For Each stepParameter In stepBlock.Children("STEP_PARAMETER")
                analysis.ParameterUsages.Add(New FhxRecipeParameterUsage With {
                    .RecipeType = info.RecipeType, .Recipe = info.Name, .SourceLine = stepParameter.Line})
                analysis.ParameterFlows.Add(New FhxParameterFlow With {
                    .ParentRecipe = info.Name,
                    .StepName = stepBlock.GetValue("NAME"),
                    .ChildParameter = stepParameter.GetValue("NAME")})
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds a node and its subtree; a phase node adds its usage and parameter rows in tree order.
    ''' </summary>
    Private Function BuildNode(analysis As FhxRecipeAnalysis,
                               definitions As Dictionary(Of String, Definition)(),
                               path As List(Of Frame),
                               level As Integer,
                               displayName As String,
                               definitionName As String,
                               stepBlock As FhxBlock) As FhxRecipeTreeNode

        Dim definition As Definition = Nothing
        definitions(level).TryGetValue(definitionName, definition)

        Dim node As New FhxRecipeTreeNode With {
            .DisplayName = displayName,
            .Definition = definitionName,
            .DefinitionType = LevelTypes(level).Replace("_", " "),
            .Status = If(definition Is Nothing, "Missing", "Found"),
            .SourceFile = If(definition?.SourceFile, ""),
            .Recipe = If(definition?.Info, New FhxRecipeInfo With {.RecipeType = LevelTypes(level), .Name = definitionName})
        }

        path.Add(New Frame With {.Node = node, .Level = level, .Definition = definition, .StepBlock = stepBlock})

        If level = PhaseLevel Then
            AddPhase(analysis, path)
        ElseIf definition IsNot Nothing Then
            For Each childStep In GetSteps(definition.Block)
                node.Children.Add(BuildNode(analysis, definitions, path, level + 1,
                                            childStep.GetValue("NAME"), childStep.GetValue("DEFINITION"), childStep))
            Next
        End If

        path.RemoveAt(path.Count - 1)
        Return node
    End Function

    Private Function GetFrameText(path As List(Of Frame), level As Integer, selector As Func(Of FhxRecipeTreeNode, String)) As String
        Dim frame As Frame = path.FirstOrDefault(Function(x) x.Level = level)
        Return If(frame Is Nothing, "", selector(frame.Node))
    End Function

    Private Sub AddPhase(analysis As FhxRecipeAnalysis, path As List(Of Frame))
        Dim phase As Frame = path(path.Count - 1)

        analysis.PhaseUsages.Add(New FhxPhaseUsage With {
            .Phase = phase.Node.Definition,
            .PhaseStatus = phase.Node.Status,
            .ProcedureName = GetFrameText(path, 0, Function(x) x.Definition),
            .UnitProcedureName = GetFrameText(path, 1, Function(x) x.Definition),
            .OperationName = GetFrameText(path, 2, Function(x) x.Definition),
            .StepName = phase.Node.DisplayName,
            .RecipePath = String.Join(" → ", path.Select(Function(x) x.Node.DisplayName)),
            .SourceFile = path(path.Count - 2).Definition.SourceFile
        })

        For Each stepParameter In phase.StepBlock.Children("STEP_PARAMETER")
            AddParameterRow(analysis, path, stepParameter)
        Next
    End Sub

    ''' <summary>
    ''' Fills the phase columns from the step parameter, then walks up while its ORIGIN is
    ''' DEFERRED: DEFERRED_TO names a formula parameter of the recipe one level up, whose own ORIGIN
    ''' comes from the STEP_PARAMETER of that name in the step that holds that recipe.
    ''' </summary>
    Private Sub AddParameterRow(analysis As FhxRecipeAnalysis, path As List(Of Frame), stepParameter As FhxBlock)
        Dim phase As Frame = path(path.Count - 1)
        Dim row As New FhxParameterAnalysisRow With {
            .ProcedureName = GetFrameText(path, 0, Function(x) x.DisplayName),
            .UnitProcedureStep = GetFrameText(path, 1, Function(x) x.DisplayName),
            .OperationStep = GetFrameText(path, 2, Function(x) x.DisplayName),
            .PhaseStep = phase.Node.DisplayName,
            .PhaseOrigin = stepParameter.GetValue("ORIGIN")
        }

        Dim index As Integer = path.Count - 1
        Dim name As String = stepParameter.GetValue("NAME")
        Dim phaseParameter As FhxBlock = FillParameter(row, phase, name)
        Dim parameter As FhxBlock = stepParameter
        Dim nodes As New List(Of FhxParameterChainNode)
        Dim rootIndex As Integer
        Dim origin As String = ""

        Do
            nodes.Insert(0, New FhxParameterChainNode With {
                .DefinitionType = path(index).Node.DefinitionType,
                .Definition = path(index).Node.Definition,
                .StepName = path(index).Node.DisplayName,
                .Parameter = name})

            ' Nothing above sets this parameter: it belongs to the root of the walk.
            If parameter Is Nothing Then
                rootIndex = index
                Exit Do
            End If

            ' Fixed in the step: the recipe holding that step is the root.
            If Not String.Equals(parameter.GetValue("ORIGIN"), "DEFERRED", StringComparison.OrdinalIgnoreCase) Then
                origin = parameter.GetValue("ORIGIN")
                rootIndex = index - 1
                Exit Do
            End If

            name = parameter.GetValue("DEFERRED_TO")
            index -= 1
            FillParameter(row, path(index), name)
            parameter = path(index).StepBlock?.Child("STEP_PARAMETER", name)
        Loop

        analysis.ParameterAnalysisRows.Add(row)

        Dim root As FhxRecipeInfo = path(rootIndex).Node.Recipe
        analysis.ParameterChains.Add(New FhxParameterChain With {
            .RootRecipeType = root.RecipeType,
            .RootRecipe = root.Name,
            .RootParameter = nodes(0).Parameter,
            .RootOrigin = origin,
            .Path = String.Join(" → ", nodes.Select(Function(x) x.StepName & "/" & x.Parameter)),
            .EndDefinition = phase.Node.Definition,
            .EndDefinitionType = phase.Node.DefinitionType,
            .EndParameter = row.PhaseParameter,
            .EndStatus = phase.Node.Status,
            .EndParameterDirection = If(phaseParameter?.GetValue("DIRECTION"), ""),
            .EndParameterType = row.PhaseParameterType,
            .EndCurrentValue = row.PhaseCurrentValue,
            .EndLowLimit = row.PhaseLowLimit,
            .EndHighLimit = row.PhaseHighLimit,
            .EndUnits = row.PhaseUnits,
            .Nodes = nodes
        })
    End Sub

    ''' <summary>
    ''' Fills one level's columns for the named parameter and returns the block that declares it
    ''' (FORMULA_PARAMETER, or BATCH_PHASE_PARAMETER for a phase), Nothing when undeclared. Type,
    ''' limits and units come from the definition; the current value is the one the step above gives,
    ''' else the definition's own.
    ''' </summary>
    Private Function FillParameter(row As FhxParameterAnalysisRow, frame As Frame, name As String) As FhxBlock
        Dim definitionBlock As FhxBlock = frame.Definition?.Block
        Dim declaration As FhxBlock = If(frame.Level = PhaseLevel,
                                         FindPhaseParameter(definitionBlock, name),
                                         definitionBlock?.Child("FORMULA_PARAMETER", name))
        Dim ownValue As FhxBlock = FindValue(definitionBlock, name)
        Dim currentValue As FhxBlock = If(FindValue(frame.StepBlock, name), ownValue)

        SetColumn(row, frame.Level, "Parameter", name)
        SetColumn(row, frame.Level, "ParameterType", If(declaration?.GetValue("TYPE"), ""))
        SetColumn(row, frame.Level, "LowLimit", If(ownValue?.GetValue("LOW"), ""))
        SetColumn(row, frame.Level, "HighLimit", If(ownValue?.GetValue("HIGH"), ""))
        SetColumn(row, frame.Level, "Units", If(ownValue?.GetValue("UNITS"), ""))
        SetColumn(row, frame.Level, "CurrentValue",
                  If(currentValue Is Nothing, "",
                     currentValue.GetValue(If(currentValue.Properties.ContainsKey("CV"), "CV", "STRING_VALUE"))))

        Return declaration
    End Function

    Private Sub SetColumn(row As FhxParameterAnalysisRow, level As Integer, column As String, value As String)
        GetType(FhxParameterAnalysisRow).GetProperty(LevelColumns(level) & column).SetValue(row, value)
    End Sub

    ''' <summary>
    ''' The VALUE of the ATTRIBUTE_INSTANCE of that name directly in the block.
    ''' </summary>
    Private Function FindValue(block As FhxBlock, name As String) As FhxBlock
        Return block?.Child("ATTRIBUTE_INSTANCE", name)?.Children("VALUE").FirstOrDefault()
    End Function

    ''' <summary>
    ''' A BATCH_PHASE_PARAMETER may stand anywhere in the phase class.
    ''' </summary>
    Private Function FindPhaseParameter(block As FhxBlock, name As String) As FhxBlock
        If block Is Nothing Then Return Nothing
        Return If(block.Child("BATCH_PHASE_PARAMETER", name),
                  block.Blocks.Select(Function(nested) FindPhaseParameter(nested, name)).FirstOrDefault(Function(found) found IsNot Nothing))
    End Function

End Module
