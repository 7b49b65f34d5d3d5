Option Strict On
Imports SAP2000v18

<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class LoadOptimizationDataStaged
    Inherits LoadOptimizationDataBase

    Public Overrides ReadOnly Property BaseLoadCaseType() As String
        Get
            Return "Staged Construction"
        End Get
    End Property

    ''' <summary>
    ''' Uses the same NonlinearStatic name list as the plain nonlinear variant but keeps cases
    ''' whose loadCaseSubType is 2. Returns an empty array, never Nothing, when none qualify.
    ''' BaseLoadCaseName is filled only while it is still Nothing.
    ''' </summary>
    Public Overrides Function RetrieveLoadCases(ByRef plugin As cPlugin) As String()

        '### Declarations ###

        ' COM return codes
        Dim loadCasesCount As Integer
        Dim loadCasesNames() As String
        Dim loadCaseType As eLoadCaseType
        Dim loadCasesNamesList As New ArrayList
        Dim returnCode As Integer

        Dim selectedLoadCases() As String

        ' load case properties
        Dim loadPatternType As eLoadPatternType
        Dim loadCaseSubType As Integer
        Dim designTypeOption As Integer
        Dim auto As Integer

        '### Execution ###

        ' Get the names of the nonlinear load cases.
        returnCode = plugin.sapModel.LoadCases.GetNameList(loadCasesCount, loadCasesNames, eLoadCaseType.NonlinearStatic)

        If loadCasesCount > 0 Then

            For Each loadCasesName As String In loadCasesNames
                ' get all properties that define the load case
                returnCode = plugin.sapModel.LoadCases.GetTypeOAPI_1(loadCasesName, loadCaseType, loadCaseSubType, loadPatternType, designTypeOption, auto)
                ' type 2 = staged construction
                If loadCaseSubType = 2 Then
                    loadCasesNamesList.Add(loadCasesName)
                End If
            Next


            ' convert to array
            selectedLoadCases = CType(loadCasesNamesList.ToArray(GetType(String)), String())
            ' if there is at least one selected load case, set the first one to be the new base load case
            If selectedLoadCases.Length > 0 AndAlso BaseLoadCaseName Is Nothing Then BaseLoadCaseName = selectedLoadCases(0)

        Else
            selectedLoadCases = New String() {}
        End If

        Return selectedLoadCases

    End Function

    ''' <summary>
    ''' Flattens every stage's operations into one collection, ordered by stage from 1 to
    ''' totalStagesCount and then by operation index within the stage. UpdateScaleFactors and
    ''' CheckLoadAssignsValidity rely on this order. Only the stage count is used from
    ''' GetStageDefinitions_1.
    ''' </summary>
    Public Overrides Function RetrieveLoadAssignments(ByRef plugin As cPlugin) As LoadAssignmentCollection

        '### Declarations ###

        ' COM return codes
        Dim returnCode As Integer
        ' return array
        Dim loadAssignmentsCollection As New LoadAssignmentCollection

        ' load assignment objects
        Dim loadAssignment As LoadAssignment

        ' counters
        Dim i As Integer
        Dim stage As Integer
        Dim totalStagesCount As Integer
        Dim operationType() As Integer
        Dim objectName() As String
        Dim objectType() As String
        Dim varyFlag() As Boolean

        '### Execution ###

        ' get the stage definitions
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetStageDefinitions_1(BaseLoadCaseName, totalStagesCount, operationType, varyFlag, objectType, objectName)

        ' check and enumerate
        If totalStagesCount > 0 Then

            ' Stage numbers start at 1 in the OAPI calls, while the operation arrays of each
            ' stage are indexed from 0.
            For stage = 1 To totalStagesCount

                '
                ' investigate each stage
                '
                Dim loadPatternName() As String
                Dim loadType() As String
                Dim operationCount As Integer
                Dim scaleFactor() As Double
                Dim ages() As Integer
                Dim objectTypes() As String
                Dim objectNames() As String
                Dim operationTypes() As Integer

                returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetStageData_1(BaseLoadCaseName, stage, operationCount, operationTypes, objectTypes, objectNames, ages, loadType, loadPatternName, scaleFactor)

                ' enumerate through the operations on each stage
                If operationCount > 0 Then
                    For i = 0 To operationCount - 1

                        '### Collect the load assignments ###
                        loadAssignment = New LoadAssignment

                        With loadAssignment
                            .Stage = stage
                            .OperationType = operationTypes(i)
                            .ObjectType = objectTypes(i)
                            .ObjectName = objectNames(i)
                            .LoadType = loadType(i)
                            .LoadName = loadPatternName(i)
                            .ScaleFactor = scaleFactor(i)
                            ' Only operation types 3 and 4 are marked Variable. Every other
                            ' operation is marked Fixed but still collected, so positions keep
                            ' matching the model's operation list in each stage.
                            If .OperationType = 3 Or
                                .OperationType = 4 Then
                                .Variable = "Variable"
                            Else
                                .Variable = "Fixed"
                            End If

                            .Sign = "+/-"
                            .Cost = 1.0
                            .PerturbationFactor = 0.001
                        End With

                        loadAssignmentsCollection.Add(loadAssignment)

                    Next i

                End If

            Next stage


        End If

        Return loadAssignmentsCollection

    End Function

    ''' <summary>
    ''' Copies sourceLoadCase (BaseLoadCaseName when blank) into destinationLoadCase, including
    ''' material nonlinearity, staged result options and the operations of every stage. Each
    ''' Get/Set pair passes the same variables in the same order.
    ''' </summary>
    Public Overrides Sub CopyLoadCase(ByRef plugin As cPlugin, ByVal destinationLoadCase As String, Optional ByVal sourceLoadCase As String = "")

        'if the parameter sourceLoadCase is left blank, then make sourceLoadCase the BaseLoadCaseName
        If sourceLoadCase = "" Then
            sourceLoadCase = Me.BaseLoadCaseName
        End If

        ' The destination is created before anything is copied, since every Set call below
        ' addresses it by name.
        Dim returnCode As Integer

        ' insert new load case
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.SetCase(destinationLoadCase)

        Dim GeometricNonlinearityFlag As Integer
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetGeometricNonlinearity(sourceLoadCase, GeometricNonlinearityFlag)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.SetGeometricNonlinearity(destinationLoadCase, GeometricNonlinearityFlag)

        'Get HingeUnloading
        Dim HingeUnloadingFlag As Integer
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetHingeUnloading(sourceLoadCase, HingeUnloadingFlag)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.SetHingeUnloading(destinationLoadCase, HingeUnloadingFlag)

        'Get initial condition case
        Dim InitialCaseName As String
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetInitialCase(sourceLoadCase, InitialCaseName)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.SetInitialCase(destinationLoadCase, InitialCaseName)

        Dim MaterialNonlinearityFlag As Boolean
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetMaterialNonlinearity(sourceLoadCase, MaterialNonlinearityFlag)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.SetMaterialNonlinearity(destinationLoadCase, MaterialNonlinearityFlag)

        ' set results saved
        Dim stagedSaveOption As Integer
        Dim stagedMinSteps As Integer
        Dim stagedMinStepsTF As Integer

        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetResultsSaved(sourceLoadCase, stagedSaveOption, stagedMinSteps, stagedMinStepsTF)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.SetResultsSaved(destinationLoadCase, stagedSaveOption, stagedMinSteps, stagedMinStepsTF)

        Dim MaxTotalSteps As Integer
        Dim MaxFailedSteps As Integer
        Dim MaxIterCS As Integer
        Dim MaxIterNR As Integer
        Dim ConvergenceTol As Double
        Dim UseEventStepping As Boolean
        Dim EventTol As Double
        Dim MaxLineSearches As Integer
        Dim LineSearchTol As Double
        Dim LineSearchStepFactor As Double
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetSolControlParameters(sourceLoadCase, MaxTotalSteps, MaxFailedSteps,
                                         MaxIterCS, MaxIterNR, ConvergenceTol,
                                         UseEventStepping, EventTol, MaxLineSearches,
                                         LineSearchTol, LineSearchStepFactor)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.SetSolControlParameters(destinationLoadCase, MaxTotalSteps, MaxFailedSteps,
                                         MaxIterCS, MaxIterNR, ConvergenceTol,
                                         UseEventStepping, EventTol, MaxLineSearches,
                                         LineSearchTol, LineSearchStepFactor)

        'set load assigns for the various load stages
        Dim nofStages As Integer
        Dim nofOps() As Integer
        Dim vary() As Boolean
        Dim objTypes() As String
        Dim objNames() As String
        ' Stage definitions are copied first so that stages 1 to nofStages exist in the
        ' destination before SetStageData_1 writes each one by its number.
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetStageDefinitions_1(sourceLoadCase, nofStages, nofOps, vary, objTypes, objNames)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.SetStageDefinitions_1(destinationLoadCase, nofStages, nofOps, vary, objTypes, objNames)

        ' With no stages, no stage data is copied. The stage data arrays are shared by all
        ' stages and read again for each stage before being written.
        If nofStages > 0 Then
            Dim stage As Integer
            Dim operationCount As Integer
            Dim operationTypes() As Integer
            Dim objectTypes() As String
            Dim objectNames() As String
            Dim ages() As Integer
            Dim loadTypes() As String
            Dim loadPatternNames() As String
            Dim scaleFactors() As Double

            For stage = 1 To nofStages
                returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetStageData_1(sourceLoadCase, stage, operationCount, operationTypes, objectTypes, objectNames, ages, loadTypes, loadPatternNames, scaleFactors)
                returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.SetStageData_1(destinationLoadCase, stage, operationCount, operationTypes, objectTypes, objectNames, ages, loadTypes, loadPatternNames, scaleFactors)
            Next
        End If

        ' set target force parameters
        Dim targetCount As Integer
        Dim targetIteration As Double
        Dim targetForce As Double
        Dim useTargetForce As Boolean

        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetTargetForceParameters(sourceLoadCase, targetForce, targetCount, targetIteration, useTargetForce)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.SetTargetForceParameters(destinationLoadCase, targetForce, targetCount, targetIteration, useTargetForce)

    End Sub

    ''' <summary>
    ''' For each stage from 1 to GetLastStage, reads the stage's operations and changes only
    ''' their scale factors. Operation types, objects, ages and load names are written back as
    ''' read. The k-th assignment of a stage in loadAssigns sets the factor of the k-th
    ''' operation of that stage. So entries must keep the model's order within each stage, Fixed
    ''' ones included, and no stage may have more entries than numberOps. Stages after
    ''' GetLastStage are left untouched.
    ''' </summary>
    Public Overrides Sub UpdateScaleFactors(ByRef plugin As cPlugin, ByVal loadCaseName As String, loadAssigns As LoadAssignmentCollection)

        ' update the scale factors for each stage
        Dim stage As Integer
        Dim oper As Integer

        For stage = 1 To loadAssigns.GetLastStage()
            'for each stage
            Dim returnCode As Integer
            Dim numberOps As Integer
            Dim opTypes() As Integer
            Dim objTypes() As String
            Dim objNames() As String
            Dim ages() As Integer
            Dim loadTypeNames() As String
            Dim loadPatternNames() As String
            Dim scaleFactors() As Double

            'get the current Load Assigns for this stage
            returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.GetStageData_1(loadCaseName, stage, numberOps, opTypes, objTypes, objNames, ages, loadTypeNames, loadPatternNames, scaleFactors)

            'counter for the operations within a single stage
            oper = 0

            'enumerate through the loadAssigns object's loadAssignments and change/set the load assignments for their respective stages
            For i As Integer = 0 To loadAssigns.Data.Length - 1
                ' Only change the scale factors of load assignments that are in the current stage
                If loadAssigns(i).Stage = stage Then
                    ' oper counts only this stage's matches and restarts at 0 for every stage.
                    ' Example: stages [1, 1, 2] with factors [0.9, 1.1, 1.3] set stage 1
                    ' operations 0 and 1 to 0.9 and 1.1, and stage 2 operation 0 to 1.3.
                    scaleFactors(oper) = loadAssigns(i).ScaleFactor
                    oper += 1
                End If
            Next i

            'set the OAPI model's load assignments with scale factors, which may or may not have been changed
            returnCode = plugin.sapModel.LoadCases.StaticNonlinearStaged.SetStageData_1(loadCaseName, stage, numberOps, opTypes, objTypes, objNames, ages, loadTypeNames, loadPatternNames, scaleFactors)

        Next stage

    End Sub

    ''' <summary>
    ''' Re-reads all stages and returns False when the count differs or any position differs in
    ''' stage, operation type, object type, object name, load type or load name. Matching
    ''' entries take the model's scale factor, so after a False return the entries before the
    ''' mismatch may already be updated.
    ''' </summary>
    Public Overrides Function CheckLoadAssignsValidity(ByRef plugin As cPlugin) As Boolean

        ' retrieve the load assignments
        Dim loadedAssignsRetrieved As LoadAssignmentCollection = RetrieveLoadAssignments(plugin)

        ' check the number of load assignments
        If loadedAssignsRetrieved.Data.Length <> LoadAssignments.Data.Length Then Return False

        ' enumerate through all load assignments and check the validity
        For i As Integer = 0 To loadedAssignsRetrieved.Data.Length - 1

            If loadedAssignsRetrieved(i).Stage = LoadAssignments(i).Stage And
                loadedAssignsRetrieved(i).OperationType = LoadAssignments(i).OperationType And
                loadedAssignsRetrieved(i).ObjectType = LoadAssignments(i).ObjectType And
                loadedAssignsRetrieved(i).ObjectName = LoadAssignments(i).ObjectName And
                loadedAssignsRetrieved(i).LoadType = LoadAssignments(i).LoadType And
                loadedAssignsRetrieved(i).LoadName = LoadAssignments(i).LoadName Then
                'if both load types and load patternNames are the same, set the scale factors of the working .OAPI file's load case to the updated loadAssignment
                LoadAssignments(i).ScaleFactor = loadedAssignsRetrieved(i).ScaleFactor
            Else
                'if a certain loadAssignment's loadType/loadName are not the same, then return False because the optimization settings probably need to be reset
                Return False
            End If


        Next i

        ' default
        Return True

    End Function

End Class
