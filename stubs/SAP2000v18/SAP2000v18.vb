' Stand-in for the parts of SAP2000 v18's API that CytaBex calls. SAP2000 is a host program and
' is not rebuilt here: this keeps a model's nonlinear static load cases in memory, stores what
' each Set call is given and hands it back through the matching Get call. A call that names an
' unknown case of its kind, or a stage beyond the case's stage count, returns 1 and changes nothing.

Public Enum eLoadCaseType
    NonlinearStatic
End Enum

Public Enum eLoadPatternType
    Dead
End Enum

Public Class cSapModel
    Public ReadOnly Property LoadCases As New cLoadCases
End Class

Public Class cPluginCallback
    ' The value handed to Finish, Nothing until the plug-in calls it.
    Public Property FinishValue As Integer?

    Public Sub Finish(ByVal iVal As Integer)
        FinishValue = iVal
    End Sub
End Class

' One load case: its name, kind and settings, each setting kept as the values of its Set call.
Friend Class ModelCase
    Public Name As String
    Public SubType As Integer
    Public Settings As New Dictionary(Of String, Object())
End Class

Public Class cLoadCases
    Friend ReadOnly Cases As New List(Of ModelCase)

    Public ReadOnly Property StaticNonlinear As New cCaseStaticNonlinear(Me)
    Public ReadOnly Property StaticNonlinearStaged As New cCaseStaticNonlinearStaged(Me)

    Public Function GetNameList(ByRef loadCasesCount As Integer, ByRef loadCasesNames As String(), ByVal loadCaseType As eLoadCaseType) As Integer
        ' every case kept here is a nonlinear static one
        loadCasesNames = If(loadCaseType = eLoadCaseType.NonlinearStatic, Cases.Select(Function(c) c.Name).ToArray(), New String() {})
        loadCasesCount = loadCasesNames.Length
        Return 0
    End Function

    Public Function GetTypeOAPI_1(ByVal Name As String, ByRef CaseType As eLoadCaseType, ByRef SubType As Integer, ByRef DesignType As eLoadPatternType, ByRef DesignTypeOption As Integer, ByRef Auto As Integer) As Integer
        Dim found As ModelCase = Cases.Find(Function(c) c.Name = Name)
        If found Is Nothing Then Return 1
        CaseType = eLoadCaseType.NonlinearStatic
        SubType = found.SubType
        ' the stand-in keeps no design type
        DesignType = eLoadPatternType.Dead
        DesignTypeOption = 0
        Auto = 0
        Return 0
    End Function
End Class

' What both kinds of nonlinear static case share: a case of sub type subType addressed by name.
Public MustInherit Class cCaseStaticNonlinearBase
    Private ReadOnly loadCases As cLoadCases
    Private ReadOnly subType As Integer

    Friend Sub New(ByVal loadCases As cLoadCases, ByVal subType As Integer)
        Me.loadCases = loadCases
        Me.subType = subType
    End Sub

    Public Function SetCase(ByVal Name As String) As Integer
        ' Here a new or reset case starts with no settings at all, whereas SAP2000 gives the case
        ' its default settings.
        Dim newCase As New ModelCase With {.Name = Name, .SubType = subType}
        Dim index As Integer = loadCases.Cases.FindIndex(Function(c) c.Name = Name)
        If index < 0 Then loadCases.Cases.Add(newCase) Else loadCases.Cases(index) = newCase
        Return 0
    End Function

    ' Stores a copy of values (arrays copied too) as setting key of case name.
    Protected Function Store(ByVal name As String, ByVal key As String, ByVal ParamArray values() As Object) As Integer
        Dim found As ModelCase = Find(name)
        If found Is Nothing Then Return 1
        found.Settings(key) = Copy(values)
        Return 0
    End Function

    ' Hands back a copy of setting key of case name in values, count Nothing values while unset.
    Protected Function Fetch(ByVal name As String, ByVal key As String, ByVal count As Integer, ByRef values() As Object) As Integer
        Dim found As ModelCase = Find(name)
        If found Is Nothing Then Return 1
        ' An unset setting comes back as count Nothing values, so the Get calls return 0, False or
        ' Nothing, whereas SAP2000 reports the defaults it gave the case.
        If Not found.Settings.TryGetValue(key, values) Then values = New Object(count - 1) {}
        values = Copy(values)
        Return 0
    End Function

    Private Function Find(ByVal name As String) As ModelCase
        Return loadCases.Cases.Find(Function(c) c.Name = name AndAlso c.SubType = subType)
    End Function

    Private Shared Function Copy(ByVal values() As Object) As Object()
        Return values.Select(Function(v) If(TypeOf v Is Array, DirectCast(v, Array).Clone(), v)).ToArray()
    End Function

    Public Function SetGeometricNonlinearity(ByVal Name As String, ByVal GeometricNonlinearityFlag As Integer) As Integer
        Return Store(Name, "GeometricNonlinearity", GeometricNonlinearityFlag)
    End Function

    Public Function GetGeometricNonlinearity(ByVal Name As String, ByRef GeometricNonlinearityFlag As Integer) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "GeometricNonlinearity", 1, v) <> 0 Then Return 1
        GeometricNonlinearityFlag = v(0)
        Return 0
    End Function

    Public Function SetHingeUnloading(ByVal Name As String, ByVal HingeUnloadingFlag As Integer) As Integer
        Return Store(Name, "HingeUnloading", HingeUnloadingFlag)
    End Function

    Public Function GetHingeUnloading(ByVal Name As String, ByRef HingeUnloadingFlag As Integer) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "HingeUnloading", 1, v) <> 0 Then Return 1
        HingeUnloadingFlag = v(0)
        Return 0
    End Function

    Public Function SetInitialCase(ByVal Name As String, ByVal InitialCaseName As String) As Integer
        Return Store(Name, "InitialCase", InitialCaseName)
    End Function

    Public Function GetInitialCase(ByVal Name As String, ByRef InitialCaseName As String) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "InitialCase", 1, v) <> 0 Then Return 1
        InitialCaseName = v(0)
        Return 0
    End Function

    Public Function SetSolControlParameters(ByVal Name As String, ByVal MaxTotalSteps As Integer, ByVal MaxFailedSteps As Integer, ByVal MaxIterCS As Integer, ByVal MaxIterNR As Integer, ByVal ConvergenceTol As Double, ByVal UseEventStepping As Boolean, ByVal EventTol As Double, ByVal MaxLineSearches As Integer, ByVal LineSearchTol As Double, ByVal LineSearchStepFactor As Double) As Integer
        Return Store(Name, "SolControlParameters", MaxTotalSteps, MaxFailedSteps, MaxIterCS, MaxIterNR, ConvergenceTol, UseEventStepping, EventTol, MaxLineSearches, LineSearchTol, LineSearchStepFactor)
    End Function

    Public Function GetSolControlParameters(ByVal Name As String, ByRef MaxTotalSteps As Integer, ByRef MaxFailedSteps As Integer, ByRef MaxIterCS As Integer, ByRef MaxIterNR As Integer, ByRef ConvergenceTol As Double, ByRef UseEventStepping As Boolean, ByRef EventTol As Double, ByRef MaxLineSearches As Integer, ByRef LineSearchTol As Double, ByRef LineSearchStepFactor As Double) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "SolControlParameters", 10, v) <> 0 Then Return 1
        MaxTotalSteps = v(0) : MaxFailedSteps = v(1) : MaxIterCS = v(2) : MaxIterNR = v(3) : ConvergenceTol = v(4)
        UseEventStepping = v(5) : EventTol = v(6) : MaxLineSearches = v(7) : LineSearchTol = v(8) : LineSearchStepFactor = v(9)
        Return 0
    End Function

    Public Function SetTargetForceParameters(ByVal Name As String, ByVal TargetForce As Double, ByVal TargetCount As Integer, ByVal TargetIteration As Double, ByVal UseTargetForce As Boolean) As Integer
        Return Store(Name, "TargetForceParameters", TargetForce, TargetCount, TargetIteration, UseTargetForce)
    End Function

    Public Function GetTargetForceParameters(ByVal Name As String, ByRef TargetForce As Double, ByRef TargetCount As Integer, ByRef TargetIteration As Double, ByRef UseTargetForce As Boolean) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "TargetForceParameters", 4, v) <> 0 Then Return 1
        TargetForce = v(0) : TargetCount = v(1) : TargetIteration = v(2) : UseTargetForce = v(3)
        Return 0
    End Function
End Class

' Nonlinear static cases that are not staged: sub type 1.
Public Class cCaseStaticNonlinear
    Inherits cCaseStaticNonlinearBase

    Friend Sub New(ByVal loadCases As cLoadCases)
        MyBase.New(loadCases, 1)
    End Sub

    Public Function SetLoadApplication(ByVal Name As String, ByVal LoadApplicationFlag As Integer, ByVal DisplacementType As Integer, ByVal Displacement As Double, ByVal Monitor As Integer, ByVal DOF As Integer, ByVal PointName As String, ByVal GeneralizedDisplacement As String) As Integer
        Return Store(Name, "LoadApplication", LoadApplicationFlag, DisplacementType, Displacement, Monitor, DOF, PointName, GeneralizedDisplacement)
    End Function

    Public Function GetLoadApplication(ByVal Name As String, ByRef LoadApplicationFlag As Integer, ByRef DisplacementType As Integer, ByRef Displacement As Double, ByRef Monitor As Integer, ByRef DOF As Integer, ByRef PointName As String, ByRef GeneralizedDisplacement As String) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "LoadApplication", 7, v) <> 0 Then Return 1
        LoadApplicationFlag = v(0) : DisplacementType = v(1) : Displacement = v(2) : Monitor = v(3) : DOF = v(4) : PointName = v(5) : GeneralizedDisplacement = v(6)
        Return 0
    End Function

    Public Function SetLoads(ByVal Name As String, ByVal NumberLoads As Integer, ByVal LoadType() As String, ByVal LoadName() As String, ByVal SF() As Double) As Integer
        Return Store(Name, "Loads", NumberLoads, LoadType, LoadName, SF)
    End Function

    Public Function GetLoads(ByVal Name As String, ByRef NumberLoads As Integer, ByRef LoadType() As String, ByRef LoadName() As String, ByRef SF() As Double) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "Loads", 4, v) <> 0 Then Return 1
        NumberLoads = v(0) : LoadType = v(1) : LoadName = v(2) : SF = v(3)
        Return 0
    End Function

    Public Function SetModalCase(ByVal Name As String, ByVal ModalLoadCaseName As String) As Integer
        Return Store(Name, "ModalCase", ModalLoadCaseName)
    End Function

    Public Function GetModalCase(ByVal Name As String, ByRef ModalLoadCaseName As String) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "ModalCase", 1, v) <> 0 Then Return 1
        ModalLoadCaseName = v(0)
        Return 0
    End Function

    Public Function SetResultsSaved(ByVal Name As String, ByVal loadCasesResults As Boolean, ByVal maximumSavedStates As Integer, ByVal minimumNumberSavedStates As Integer, ByVal nonlinearStatesOnly As Boolean) As Integer
        Return Store(Name, "ResultsSaved", loadCasesResults, maximumSavedStates, minimumNumberSavedStates, nonlinearStatesOnly)
    End Function

    Public Function GetResultsSaved(ByVal Name As String, ByRef loadCasesResults As Boolean, ByRef maximumSavedStates As Integer, ByRef minimumNumberSavedStates As Integer, ByRef nonlinearStatesOnly As Boolean) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "ResultsSaved", 4, v) <> 0 Then Return 1
        loadCasesResults = v(0) : maximumSavedStates = v(1) : minimumNumberSavedStates = v(2) : nonlinearStatesOnly = v(3)
        Return 0
    End Function
End Class

' Staged construction cases: sub type 2, with numbered stages from 1 to the stage count.
Public Class cCaseStaticNonlinearStaged
    Inherits cCaseStaticNonlinearBase

    Friend Sub New(ByVal loadCases As cLoadCases)
        MyBase.New(loadCases, 2)
    End Sub

    Private Function StageCount(ByVal name As String) As Integer
        Dim definitions() As Object = {0}
        Fetch(name, "StageDefinitions", 1, definitions)
        Return definitions(0)
    End Function

    Public Function SetMaterialNonlinearity(ByVal Name As String, ByVal MaterialNonlinearityFlag As Boolean) As Integer
        Return Store(Name, "MaterialNonlinearity", MaterialNonlinearityFlag)
    End Function

    Public Function GetMaterialNonlinearity(ByVal Name As String, ByRef MaterialNonlinearityFlag As Boolean) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "MaterialNonlinearity", 1, v) <> 0 Then Return 1
        MaterialNonlinearityFlag = v(0)
        Return 0
    End Function

    Public Function SetResultsSaved(ByVal Name As String, ByVal StagedSaveOption As Integer, ByVal StagedMinSteps As Integer, ByVal StagedMinStepsTF As Integer) As Integer
        Return Store(Name, "ResultsSaved", StagedSaveOption, StagedMinSteps, StagedMinStepsTF)
    End Function

    Public Function GetResultsSaved(ByVal Name As String, ByRef StagedSaveOption As Integer, ByRef StagedMinSteps As Integer, ByRef StagedMinStepsTF As Integer) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "ResultsSaved", 3, v) <> 0 Then Return 1
        StagedSaveOption = v(0) : StagedMinSteps = v(1) : StagedMinStepsTF = v(2)
        Return 0
    End Function

    Public Function SetStageDefinitions_1(ByVal Name As String, ByVal nofStages As Integer, ByVal nofOps() As Integer, ByVal vary() As Boolean, ByVal objTypes() As String, ByVal objNames() As String) As Integer
        Return Store(Name, "StageDefinitions", nofStages, nofOps, vary, objTypes, objNames)
    End Function

    Public Function GetStageDefinitions_1(ByVal Name As String, ByRef nofStages As Integer, ByRef nofOps() As Integer, ByRef vary() As Boolean, ByRef objTypes() As String, ByRef objNames() As String) As Integer
        Dim v() As Object = Nothing
        If Fetch(Name, "StageDefinitions", 5, v) <> 0 Then Return 1
        nofStages = v(0) : nofOps = v(1) : vary = v(2) : objTypes = v(3) : objNames = v(4)
        Return 0
    End Function

    Public Function SetStageData_1(ByVal Name As String, ByVal Stage As Integer, ByVal numberOps As Integer, ByVal opTypes() As Integer, ByVal objTypes() As String, ByVal objNames() As String, ByVal ages() As Integer, ByVal loadTypeNames() As String, ByVal loadPatternNames() As String, ByVal scaleFactors() As Double) As Integer
        If Stage < 1 OrElse Stage > StageCount(Name) Then Return 1
        Return Store(Name, "Stage" & Stage, numberOps, opTypes, objTypes, objNames, ages, loadTypeNames, loadPatternNames, scaleFactors)
    End Function

    Public Function GetStageData_1(ByVal Name As String, ByVal Stage As Integer, ByRef numberOps As Integer, ByRef opTypes() As Integer, ByRef objTypes() As String, ByRef objNames() As String, ByRef ages() As Integer, ByRef loadTypeNames() As String, ByRef loadPatternNames() As String, ByRef scaleFactors() As Double) As Integer
        Dim v() As Object = Nothing
        If Stage < 1 OrElse Stage > StageCount(Name) OrElse Fetch(Name, "Stage" & Stage, 8, v) <> 0 Then Return 1
        numberOps = v(0) : opTypes = v(1) : objTypes = v(2) : objNames = v(3) : ages = v(4) : loadTypeNames = v(5) : loadPatternNames = v(6) : scaleFactors = v(7)
        Return 0
    End Function
End Class
