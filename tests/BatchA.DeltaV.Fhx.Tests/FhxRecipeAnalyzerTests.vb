Imports System.IO
Imports BatchA.DeltaV.Fhx
Imports BatchA.DeltaV.Fhx.Model
Imports Xunit

''' <summary>
''' Two files loaded in turn, as the program loads them: plant.fhx holds the procedure and the unit
''' procedure, library.fhx the operation, the phase class, a second UP_A and an operation of its own.
''' Single quotes stand for double quotes.
''' </summary>
Public Class FhxRecipeAnalyzerTests

    Private Const Plant As String = "
BATCH_RECIPE NAME='PRC' TYPE=PROCEDURE
{
  FORMULA_PARAMETER NAME='P_TEMP' TYPE=BATCH_PARAMETER_REAL { CONNECTION=INPUT }
  ATTRIBUTE_INSTANCE NAME='P_TEMP' { VALUE { HIGH=95 LOW=5 CV=65 UNITS='degC' } }
  PFC_ALGORITHM
  {
    STEP NAME='START' DEFINITION='' { }
    STEP NAME='UP_A:1' DEFINITION='UP_A'
    {
      STEP_PARAMETER NAME='U_TEMP' { ORIGIN=DEFERRED DEFERRED_TO='P_TEMP' }
    }
    STEP NAME='UP_X:1' DEFINITION='UP_MISSING' { }
  }
}
BATCH_RECIPE NAME='UP_A' TYPE=UNIT_PROCEDURE
{
  FORMULA_PARAMETER NAME='U_TEMP' TYPE=BATCH_PARAMETER_REAL { }
  PFC_ALGORITHM
  {
    STEP NAME='OP_H:1' DEFINITION='OP_H'
    {
      STEP_PARAMETER NAME='H_SP' { ORIGIN=DEFERRED DEFERRED_TO='U_TEMP' }
      STEP_PARAMETER NAME='H_RAMP' { ORIGIN=CONSTANT }
      ATTRIBUTE_INSTANCE NAME='H_RAMP' { VALUE { CV=2.5 } }
    }
  }
}
"

    Private Const Library As String = "
BATCH_RECIPE NAME='OP_H' TYPE=OPERATION
{
  FORMULA_PARAMETER NAME='H_SP' TYPE=BATCH_PARAMETER_REAL { }
  FORMULA_PARAMETER NAME='H_RAMP' TYPE=BATCH_PARAMETER_REAL { }
  ATTRIBUTE_INSTANCE NAME='H_SP' { VALUE { HIGH=100 LOW=0 CV=70 UNITS='degC' } }
  ATTRIBUTE_INSTANCE NAME='H_RAMP' { VALUE { HIGH=10 LOW=0 CV=1 UNITS='degC/min' } }
  PFC_ALGORITHM
  {
    STEP NAME='PH_HEAT:1' DEFINITION='PH_HEAT'
    {
      STEP_PARAMETER NAME='TARGET' { ORIGIN=DEFERRED DEFERRED_TO='H_SP' }
      STEP_PARAMETER NAME='RATE' { ORIGIN=DEFERRED DEFERRED_TO='H_RAMP' }
      STEP_PARAMETER NAME='GRADE' { ORIGIN=CONSTANT }
      ATTRIBUTE_INSTANCE NAME='GRADE' { VALUE { SET='GRADE_SET' STRING_VALUE='PREMIUM' } }
    }
  }
}
BATCH_EQUIPMENT_PHASE_CLASS NAME='PH_HEAT'
{
  BATCH_PHASE
  {
    BATCH_PHASE_PARAMETER NAME='TARGET' TYPE=BATCH_PARAMETER_REAL DIRECTION=INPUT { }
    BATCH_PHASE_PARAMETER NAME='GRADE' { TYPE=ENUMERATION_VALUE DIRECTION=INPUT }
  }
  ATTRIBUTE_INSTANCE NAME='TARGET' { VALUE { HIGH=120 LOW=0 CV=50 UNITS='degC' } }
}
BATCH_RECIPE NAME='up_a' TYPE=UNIT_PROCEDURE
{
  FORMULA_PARAMETER NAME='U_TEMP' TYPE=BATCH_PARAMETER_REAL { }
  PFC_ALGORITHM
  {
    STEP NAME='OP_SOLO:1' DEFINITION='OP_SOLO' { }
  }
}
BATCH_RECIPE NAME='OP_SOLO' TYPE=OPERATION { }
"

    Private Shared Function AnalyzeFiles() As FhxRecipeAnalysis
        ' CreateTempSubdirectory gives every call a fresh folder, so the fixed names plant.fhx and
        ' library.fhx never meet files left by an earlier call.
        Dim folder As String = Directory.CreateTempSubdirectory().FullName
        Dim documents As New List(Of FhxDocument)
        ' Plant is loaded before Library, and that order decides which of the two UP_A recipes
        ' wins and the order of analysis.Recipes checked below.
        For Each file In {("plant.fhx", Plant), ("library.fhx", Library)}
            Dim filePath As String = Path.Combine(folder, file.Item1)
            IO.File.WriteAllText(filePath, file.Item2.Replace("'", """"))
            ' Each file is loaded on its own, and only the list of loaded documents reaches the
            ' analyzer, so every link between files is resolved inside Analyze.
            documents.Add(FhxLoader.Load(filePath))
        Next
        Return FhxRecipeAnalyzer.Analyze(documents)
    End Function

    ''' <summary>
    ''' String.Join writes a Nothing field as empty text, which is how a missing step's source file
    ''' shows up as an empty segment instead of failing.
    ''' </summary>
    Private Shared Function Describe(node As FhxRecipeTreeNode) As String
        Return String.Join("|", node.DisplayName, node.Definition, node.DefinitionType, node.Status, node.SourceFile,
                           node.Recipe.RecipeType, node.Recipe.Name, node.Children.Count)
    End Function

    <Fact>
    Public Sub Analyze_BuildsTheTreeAcrossFiles()
        Dim analysis = AnalyzeFiles()

        ' Names are upper-cased before comparing because the library spells its second unit
        ' procedure up_a. The phase class PH_HEAT is not listed, so only BATCH_RECIPE blocks count
        ' as recipes.
        Assert.Equal({"PRC", "UP_A", "OP_H", "UP_A", "OP_SOLO"}, analysis.Recipes.Select(Function(x) x.Name.ToUpperInvariant()))
        ' The first UP_A wins, so OP_SOLO, used only by the second, is a root too.
        Assert.Equal({"PRC", "OP_SOLO"}, analysis.RecipeTreeRoots.Select(Function(x) x.DisplayName))

        Dim procedure = analysis.RecipeTreeRoots(0)
        ' Assert.Same requires the root node to hold the very recipe object found in Recipes, not
        ' an equal one.
        Assert.Same(analysis.Recipes(0), procedure.Recipe)
        ' Only two children are expected although PRC has three steps, so the START step with an
        ' empty DEFINITION adds no node.
        Assert.Equal("PRC|PRC|PROCEDURE|Found|plant.fhx|PROCEDURE|PRC|2", Describe(procedure))
        Assert.Equal("UP_A:1|UP_A|UNIT PROCEDURE|Found|plant.fhx|UNIT_PROCEDURE|UP_A|1", Describe(procedure.Children(0)))
        ' UP_MISSING is defined in neither file, yet the node is still expected to carry a recipe
        ' named after it, typed one level below a procedure, with status Missing and no source
        ' file.
        Assert.Equal("UP_X:1|UP_MISSING|UNIT PROCEDURE|Missing||UNIT_PROCEDURE|UP_MISSING|0", Describe(procedure.Children(1)))
        ' OP_H comes from library.fhx although its caller UP_A is in plant.fhx, which shows that
        ' lookups cross files.
        Dim operation = procedure.Children(0).Children(0)
        Assert.Equal("OP_H:1|OP_H|OPERATION|Found|library.fhx|OPERATION|OP_H|1", Describe(operation))
        ' The phase node resolves to the equipment phase class and ends the branch with no
        ' children.
        Assert.Equal("PH_HEAT:1|PH_HEAT|PHASE|Found|library.fhx|PHASE|PH_HEAT|0", Describe(operation.Children(0)))
    End Sub

    <Fact>
    Public Sub Analyze_ListsPhaseUsages()
        ' Only one usage is expected because OP_SOLO, the only other operation, has no steps.
        Dim usage = Assert.Single(AnalyzeFiles().PhaseUsages)

        ' RecipePath starts with the procedure name, then adds each step's display name down to
        ' the phase step.
        Assert.Equal("PH_HEAT|Found|PRC|UP_A|OP_H|PH_HEAT:1|PRC → UP_A:1 → OP_H:1 → PH_HEAT:1|library.fhx",
                     String.Join("|", usage.Phase, usage.PhaseStatus, usage.ProcedureName, usage.UnitProcedureName,
                                 usage.OperationName, usage.StepName, usage.RecipePath, usage.SourceFile))
    End Sub

    <Fact>
    Public Sub Analyze_FollowsADeferredParameterUpToTheProcedure()
        Dim analysis = AnalyzeFiles()

        ' TARGET is followed upward: it defers to H_SP in OP_H, the OP_H:1 step in UP_A defers
        ' H_SP to U_TEMP, and the UP_A:1 step in PRC defers U_TEMP to P_TEMP.
        Dim row = analysis.ParameterAnalysisRows.Single(Function(x) x.PhaseParameter = "TARGET")
        Assert.Equal("PRC|P_TEMP|5|95|degC|65|BATCH_PARAMETER_REAL",
                     String.Join("|", row.ProcedureName, row.ProcedureParameter, row.ProcedureLowLimit, row.ProcedureHighLimit,
                                 row.ProcedureUnits, row.ProcedureCurrentValue, row.ProcedureParameterType))
        ' UP_A declares U_TEMP without an ATTRIBUTE_INSTANCE, so that level has no current value
        ' or limits and shows empty fields.
        Assert.Equal("UP_A:1|U_TEMP||", String.Join("|", row.UnitProcedureStep, row.UnitProcedureParameter,
                                                       row.UnitProcedureCurrentValue, row.UnitProcedureLowLimit))
        Assert.Equal("OP_H:1|H_SP|0|100|degC|70", String.Join("|", row.OperationStep, row.OperationParameter, row.OperationLowLimit,
                                                              row.OperationHighLimit, row.OperationUnits, row.OperationCurrentValue))
        ' The phase's limits 0 to 120 and value 50 come from the phase class's attribute, not from
        ' the operation's H_SP range of 0 to 100.
        Assert.Equal("PH_HEAT:1|TARGET|DEFERRED|0|120|degC|50|BATCH_PARAMETER_REAL",
                     String.Join("|", row.PhaseStep, row.PhaseParameter, row.PhaseOrigin, row.PhaseLowLimit, row.PhaseHighLimit,
                                 row.PhaseUnits, row.PhaseCurrentValue, row.PhaseParameterType))

        Dim chain = analysis.ParameterChains.Single(Function(x) x.EndParameter = "TARGET")
        ' RootOrigin is empty because the walk reached the procedure through deferrals alone,
        ' without meeting a fixed origin.
        Assert.Equal("PROCEDURE|PRC|P_TEMP|", String.Join("|", chain.RootRecipeType, chain.RootRecipe, chain.RootParameter, chain.RootOrigin))
        Assert.Equal("PRC/P_TEMP → UP_A:1/U_TEMP → OP_H:1/H_SP → PH_HEAT:1/TARGET", chain.Path)
        ' DefinitionType uses spaced words such as UNIT PROCEDURE, while Recipe.RecipeType keeps
        ' the file's UNIT_PROCEDURE.
        Assert.Equal({"PROCEDURE PRC", "UNIT PROCEDURE UP_A", "OPERATION OP_H", "PHASE PH_HEAT"},
                     chain.Nodes.Select(Function(x) x.DefinitionType & " " & x.Definition))
        Assert.Equal("PH_HEAT|PHASE|Found|INPUT|BATCH_PARAMETER_REAL|50|0|120|degC",
                     String.Join("|", chain.EndDefinition, chain.EndDefinitionType, chain.EndStatus, chain.EndParameterDirection,
                                 chain.EndParameterType, chain.EndCurrentValue, chain.EndLowLimit, chain.EndHighLimit, chain.EndUnits))
    End Sub

    <Fact>
    Public Sub Analyze_StopsTheWalkAtAFixedOrigin()
        Dim analysis = AnalyzeFiles()

        ' Fixed in the unit procedure's step: the value that step gives wins over the operation's own.
        Dim rate = analysis.ParameterAnalysisRows.Single(Function(x) x.PhaseParameter = "RATE")
        ' RATE defers to H_RAMP in OP_H. The OP_H:1 step in UP_A fixes H_RAMP with ORIGIN=CONSTANT
        ' and CV 2.5, so the procedure and unit procedure parameter fields stay empty, while the
        ' limits 0 to 10 still come from OP_H.
        Assert.Equal("PRC||UP_A:1||OP_H:1|H_RAMP|2.5|0|10|degC/min",
                     String.Join("|", rate.ProcedureName, rate.ProcedureParameter, rate.UnitProcedureStep, rate.UnitProcedureParameter,
                                 rate.OperationStep, rate.OperationParameter, rate.OperationCurrentValue, rate.OperationLowLimit,
                                 rate.OperationHighLimit, rate.OperationUnits))
        Dim rateChain = analysis.ParameterChains.Single(Function(x) x.EndParameter = "RATE")
        ' The chain's root is the recipe that holds the CONSTANT step (UP_A), and its path begins
        ' at that step, OP_H:1.
        Assert.Equal("UNIT_PROCEDURE|UP_A|H_RAMP|CONSTANT|OP_H:1/H_RAMP → PH_HEAT:1/RATE",
                     String.Join("|", rateChain.RootRecipeType, rateChain.RootRecipe, rateChain.RootParameter, rateChain.RootOrigin, rateChain.Path))

        ' Fixed in the operation's own step, with a named-set value.
        Dim grade = analysis.ParameterAnalysisRows.Single(Function(x) x.PhaseParameter = "GRADE")
        ' GRADE is fixed in the PH_HEAT:1 step itself, so no operation parameter is named. The
        ' value is the STRING_VALUE PREMIUM, not the SET name, and the type comes from the TYPE
        ' nested inside the phase class parameter.
        Assert.Equal("|PREMIUM|ENUMERATION_VALUE", String.Join("|", grade.OperationParameter, grade.PhaseCurrentValue, grade.PhaseParameterType))
        Dim gradeChain = analysis.ParameterChains.Single(Function(x) x.EndParameter = "GRADE")
        ' The path holds only the phase step, because the walk stops at the step it starts from.
        Assert.Equal("OPERATION|OP_H|GRADE|CONSTANT|PH_HEAT:1/GRADE|INPUT",
                     String.Join("|", gradeChain.RootRecipeType, gradeChain.RootRecipe, gradeChain.RootParameter, gradeChain.RootOrigin,
                                 gradeChain.Path, gradeChain.EndParameterDirection))
    End Sub

    <Fact>
    Public Sub Analyze_CountsParameterUsagesAndFlows()
        Dim analysis = AnalyzeFiles()

        ' Eleven matches the five FORMULA_PARAMETER and six STEP_PARAMETER entries across both
        ' files.
        Assert.Equal(11, analysis.ParameterUsages.Count)
        Dim usage = analysis.ParameterUsages.First(Function(x) x.Recipe = "UP_A")
        Assert.Equal("UNIT_PROCEDURE|UP_A|18", String.Join("|", usage.RecipeType, usage.Recipe, usage.SourceLine))
        ' The expected flows are the six STEP_PARAMETER entries in tree order, and the CONSTANT
        ' ones H_RAMP and GRADE are among them.
        Assert.Equal({"PRC UP_A:1 U_TEMP", "UP_A OP_H:1 H_SP", "UP_A OP_H:1 H_RAMP", "OP_H PH_HEAT:1 TARGET", "OP_H PH_HEAT:1 RATE", "OP_H PH_HEAT:1 GRADE"},
                     analysis.ParameterFlows.Select(Function(x) x.ParentRecipe & " " & x.StepName & " " & x.ChildParameter))
    End Sub

End Class
