''' <summary>
''' What FhxRecipeAnalyzer.Analyze finds in the loaded documents. Text that does not apply is "".
''' </summary>
Public Class FhxRecipeAnalysis
    ''' <summary>
    ''' Every BATCH_RECIPE block of every document is listed in load order, including later
    ''' duplicates and recipes whose TYPE fits no level.
    ''' </summary>
    Public Property Recipes As New List(Of FhxRecipeInfo)
    ''' <summary>
    ''' Roots are the first-loaded procedures, unit procedures and operations whose name no kept
    ''' recipe one level up uses as a step DEFINITION.
    ''' </summary>
    Public Property RecipeTreeRoots As New List(Of FhxRecipeTreeNode)
    ''' <summary>
    ''' There is one entry per phase node in depth-first tree order, so a phase class used by
    ''' several steps appears once for each use.
    ''' </summary>
    Public Property PhaseUsages As New List(Of FhxPhaseUsage)
    ''' <summary>
    ''' There is one entry for each FORMULA_PARAMETER, and one for each STEP_PARAMETER of a step
    ''' that names a definition, for every recipe, duplicates included.
    ''' </summary>
    Public Property ParameterUsages As New List(Of FhxRecipeParameterUsage)
    Public Property ParameterFlows As New List(Of FhxParameterFlow)
    ''' <summary>
    ''' Chains and rows are added together, one pair per STEP_PARAMETER of a phase step in the tree,
    ''' so the same index in each list describes the same parameter.
    ''' </summary>
    Public Property ParameterChains As New List(Of FhxParameterChain)
    Public Property ParameterAnalysisRows As New List(Of FhxParameterAnalysisRow)
End Class

''' <summary>
''' A found recipe node shares the instance that is listed in Recipes. A missing node or a phase
''' node gets a new instance whose RecipeType is the level word, such as UNIT_PROCEDURE.
''' </summary>
Public Class FhxRecipeInfo
    ''' <summary>
    ''' PROCEDURE, UNIT_PROCEDURE or OPERATION as written in the file; PHASE for a phase node.
    ''' </summary>
    Public Property RecipeType As String = ""
    Public Property Name As String = ""
End Class

Public Class FhxRecipeTreeNode
    Public Property Recipe As FhxRecipeInfo
    ''' <summary>
    ''' This is the NAME of the step that uses the definition, or the recipe's own name for a root.
    ''' </summary>
    Public Property DisplayName As String = ""
    Public Property Definition As String = ""
    ''' <summary>
    ''' PROCEDURE, UNIT PROCEDURE, OPERATION or PHASE.
    ''' </summary>
    Public Property DefinitionType As String = ""
    ''' <summary>
    ''' Found or Missing.
    ''' </summary>
    Public Property Status As String = ""
    ''' <summary>
    ''' This is the file name without its directory, or "" when the definition is missing.
    ''' </summary>
    Public Property SourceFile As String = ""
    ''' <summary>
    ''' Children stays empty for phase nodes and for missing definitions.
    ''' </summary>
    Public Property Children As New List(Of FhxRecipeTreeNode)
End Class

Public Class FhxPhaseUsage
    Public Property Phase As String = ""
    Public Property PhaseStatus As String = ""
    ''' <summary>
    ''' These three hold the definition names of the levels above; a level absent from the path, as
    ''' in a tree rooted at an operation, stays "".
    ''' </summary>
    Public Property ProcedureName As String = ""
    Public Property UnitProcedureName As String = ""
    Public Property OperationName As String = ""
    Public Property StepName As String = ""
    ''' <summary>
    ''' This joins the display names from the root down with " → ".
    ''' </summary>
    Public Property RecipePath As String = ""
    ''' <summary>
    ''' This is the file of the recipe one level above the phase, not of the phase class.
    ''' </summary>
    Public Property SourceFile As String = ""
End Class

Public Class FhxRecipeParameterUsage
    Public Property RecipeType As String = ""
    Public Property Recipe As String = ""
    ''' <summary>
    ''' This is the line of the FORMULA_PARAMETER or STEP_PARAMETER keyword.
    ''' </summary>
    Public Property SourceLine As Integer
End Class

Public Class FhxParameterFlow
    Public Property ParentRecipe As String = ""
    Public Property StepName As String = ""
    Public Property ChildParameter As String = ""
End Class

Public Class FhxParameterChain
    Public Property RootRecipeType As String = ""
    Public Property RootRecipe As String = ""
    Public Property RootParameter As String = ""
    ''' <summary>
    ''' This is the ORIGIN of the first step parameter that is not DEFERRED. It stays "" when the
    ''' walk ended because no step above sets the parameter.
    ''' </summary>
    Public Property RootOrigin As String = ""
    ''' <summary>
    ''' Each node gives StepName/Parameter, top first, joined by " → ", for example PRC_MIX/MIX_TEMP
    ''' → UP_BLEND:1/UP_TEMP.
    ''' </summary>
    Public Property Path As String = ""
    Public Property EndDefinition As String = ""
    Public Property EndDefinitionType As String = ""
    Public Property EndParameter As String = ""
    Public Property EndStatus As String = ""
    ''' <summary>
    ''' This is the DIRECTION of the phase class's BATCH_PHASE_PARAMETER, or "" when the class does
    ''' not declare it.
    ''' </summary>
    Public Property EndParameterDirection As String = ""
    Public Property EndParameterType As String = ""
    Public Property EndCurrentValue As String = ""
    Public Property EndLowLimit As String = ""
    Public Property EndHighLimit As String = ""
    Public Property EndUnits As String = ""
    ''' <summary>
    ''' One node per level the walk reached, top first.
    ''' </summary>
    Public Property Nodes As New List(Of FhxParameterChainNode)
End Class

Public Class FhxParameterChainNode
    Public Property DefinitionType As String = ""
    Public Property Definition As String = ""
    Public Property StepName As String = ""
    Public Property Parameter As String = ""
End Class

''' <summary>
''' One phase step parameter and the parameters above it that its value is deferred to.
''' </summary>
Public Class FhxParameterAnalysisRow
    ''' <summary>
    ''' Each level's columns are set by reflection from a prefix in LevelColumns plus a fixed
    ''' suffix, so renaming one of these properties breaks SetColumn. A level above where the walk
    ''' stopped keeps "" in every column.
    ''' </summary>
    Public Property ProcedureName As String = ""
    Public Property ProcedureParameter As String = ""
    Public Property ProcedureLowLimit As String = ""
    Public Property ProcedureHighLimit As String = ""
    Public Property ProcedureUnits As String = ""
    Public Property ProcedureCurrentValue As String = ""
    Public Property ProcedureParameterType As String = ""

    ''' <summary>
    ''' This is the display name of the step, not the name of the definition it uses.
    ''' </summary>
    Public Property UnitProcedureStep As String = ""
    Public Property UnitProcedureParameter As String = ""
    Public Property UnitProcedureLowLimit As String = ""
    Public Property UnitProcedureHighLimit As String = ""
    Public Property UnitProcedureUnits As String = ""
    Public Property UnitProcedureCurrentValue As String = ""
    Public Property UnitProcedureParameterType As String = ""

    Public Property OperationStep As String = ""
    Public Property OperationParameter As String = ""
    Public Property OperationLowLimit As String = ""
    Public Property OperationHighLimit As String = ""
    Public Property OperationUnits As String = ""
    Public Property OperationCurrentValue As String = ""
    Public Property OperationParameterType As String = ""

    Public Property PhaseStep As String = ""
    Public Property PhaseParameter As String = ""
    Public Property PhaseLowLimit As String = ""
    Public Property PhaseHighLimit As String = ""
    Public Property PhaseUnits As String = ""
    Public Property PhaseCurrentValue As String = ""
    Public Property PhaseParameterType As String = ""
    ''' <summary>
    ''' This is the ORIGIN of the phase's own step parameter as written, whether or not the walk
    ''' continued upward.
    ''' </summary>
    Public Property PhaseOrigin As String = ""
End Class
