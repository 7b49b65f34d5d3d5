Option Strict On
Imports SAP2000v18

<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class LoadOptimizationDataNonlinear
    Inherits LoadOptimizationDataBase

    Public Overrides ReadOnly Property BaseLoadCaseType() As String
        Get
            Return "Nonlinear Static"
        End Get
    End Property

    ''' <summary>
    ''' Keeps only cases whose loadCaseSubType is 1. Returns an empty array, never Nothing, when
    ''' none qualify. BaseLoadCaseName is filled only while it is still Nothing, so an earlier
    ''' choice survives later calls.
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
                ' type 1 = nonlinear static (i.e., nonstaged construction)
                If loadCaseSubType = 1 Then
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
    ''' Builds one LoadAssignment per load of BaseLoadCaseName, in the order GetLoads returns
    ''' them. UpdateScaleFactors and CheckLoadAssignsValidity match entries by this index. If
    ''' GetLoads leaves numberLoads at 0, the collection is empty.
    ''' </summary>
    Public Overrides Function RetrieveLoadAssignments(ByRef plugin As cPlugin) As LoadAssignmentCollection

        '### Declarations ###

        ' COM return codes
        Dim loadName() As String
        Dim loadType() As String
        Dim numberLoads As Integer
        Dim returnCode As Integer
        Dim scaleFactor() As Double
        ' return array
        Dim loadAssignmentsCollection As New LoadAssignmentCollection

        ' load assignment objects
        Dim loadAssignment As LoadAssignment

        ' counters
        Dim i As Integer

        '### Execution ###

        ' retrieve the load assignments using: 'SAP2000.cLoadCases.cNonlinearStatic.GetLoads()'
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.GetLoads(BaseLoadCaseName, numberLoads, loadType, loadName, scaleFactor)

        ' check and set to array
        If numberLoads > 0 Then

            For i = 0 To numberLoads - 1

                loadAssignment = New LoadAssignment

                With loadAssignment
                    ' These cases have no stages or operations, so Stage and OperationType are
                    ' -1 and the object fields are empty. Only LoadType, LoadName and
                    ' ScaleFactor come from the model.
                    .Stage = -1
                    .OperationType = -1
                    .ObjectType = ""
                    .ObjectName = ""
                    .LoadType = loadType(i)
                    .LoadName = loadName(i)
                    .ScaleFactor = scaleFactor(i)
                    ' Every load of a plain nonlinear case is marked Variable, while staged
                    ' cases mark only operation types 3 and 4 this way.
                    .Variable = "Variable"
                    .Sign = "+/-"
                    .Cost = 1.0
                    .PerturbationFactor = 0.001
                End With

                loadAssignmentsCollection.Add(loadAssignment)

            Next i

        End If

        Return loadAssignmentsCollection

    End Function

    ''' <summary>
    ''' Copies every setting of sourceLoadCase (BaseLoadCaseName when blank) to
    ''' destinationLoadCase. Each Get/Set pair passes the same variables in the same order, so
    ''' each value read lands in the matching Set argument.
    ''' </summary>
    Public Overrides Sub CopyLoadCase(ByRef plugin As cPlugin, ByVal destinationLoadCase As String, Optional ByVal sourceLoadCase As String = "")

        'if the parameter sourceLoadCase is left blank, then make sourceLoadCase the BaseLoadCaseName
        If sourceLoadCase = "" Then
            sourceLoadCase = Me.BaseLoadCaseName
        End If

        ' The destination is created before any setting is copied, since every Set call below
        ' addresses it by name.
        Dim returnCode As Integer

        ' insert new load case
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.SetCase(destinationLoadCase)

        Dim GeometricNonlinearityFlag As Integer
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.GetGeometricNonlinearity(sourceLoadCase, GeometricNonlinearityFlag)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.SetGeometricNonlinearity(destinationLoadCase, GeometricNonlinearityFlag)

        'Get HingeUnloading
        Dim HingeUnloadingFlag As Integer
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.GetHingeUnloading(sourceLoadCase, HingeUnloadingFlag)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.SetHingeUnloading(destinationLoadCase, HingeUnloadingFlag)

        'Get initial condition case
        Dim InitialCaseName As String
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.GetInitialCase(sourceLoadCase, InitialCaseName)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.SetInitialCase(destinationLoadCase, InitialCaseName)

        'Get Load Application (displacement or load control)
        Dim LoadApplicationFlag As Integer
        Dim DisplacementType As Integer
        Dim Displacement As Double
        Dim Monitor As Integer
        Dim DOF As Integer
        Dim PointName As String
        Dim GeneralizedDisplacement As String

        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.GetLoadApplication(sourceLoadCase, LoadApplicationFlag, DisplacementType, Displacement, Monitor, DOF, PointName, GeneralizedDisplacement)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.SetLoadApplication(destinationLoadCase, LoadApplicationFlag, DisplacementType, Displacement, Monitor, DOF, PointName, GeneralizedDisplacement)

        'get load assigns in base load case
        Dim NumberLoads As Integer
        Dim LoadType As String()
        Dim LoadName As String()
        Dim SF As Double()
        ' The three parallel arrays and NumberLoads are passed on unchanged, so the new case
        ' gets the same loads, in the same order, as the source.
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.GetLoads(sourceLoadCase, NumberLoads, LoadType, LoadName, SF)

        'set load assigns in new load case
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.SetLoads(destinationLoadCase, NumberLoads, LoadType, LoadName, SF)

        'get modal case in base load case
        Dim ModalLoadCaseName As String
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.GetModalCase(sourceLoadCase, ModalLoadCaseName)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.SetModalCase(destinationLoadCase, ModalLoadCaseName)

        ' set results saved
        Dim loadCasesResults As Boolean
        Dim maximumSavedStates As Integer
        Dim minimumNumberSavedStates As Integer
        Dim nonlinearStatesOnly As Boolean

        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.GetResultsSaved(sourceLoadCase, loadCasesResults, maximumSavedStates, minimumNumberSavedStates, nonlinearStatesOnly)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.SetResultsSaved(destinationLoadCase, loadCasesResults, maximumSavedStates, minimumNumberSavedStates, nonlinearStatesOnly)

        ' set solution control parameters
        Dim maxTotalSteps As Integer
        Dim maxFailedSteps As Integer
        Dim maxIterCS As Integer
        Dim maxIterNR As Integer
        Dim convergenceTol As Double
        Dim useEventStepping As Boolean
        Dim eventTol As Double
        Dim maxLineSearches As Integer
        Dim lineSearchTol As Double
        Dim lineSearchStepFactor As Double

        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.GetSolControlParameters(sourceLoadCase, maxTotalSteps, maxFailedSteps, maxIterCS, maxIterNR, convergenceTol, useEventStepping, eventTol, maxLineSearches, lineSearchTol, lineSearchStepFactor)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.SetSolControlParameters(destinationLoadCase, maxTotalSteps, maxFailedSteps, maxIterCS, maxIterNR, convergenceTol, useEventStepping, eventTol, maxLineSearches, lineSearchTol, lineSearchStepFactor)

        ' set target force parameters
        Dim targetCount As Integer
        Dim targetIteration As Double
        Dim targetForce As Double
        Dim useTargetForce As Boolean

        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.GetTargetForceParameters(sourceLoadCase, targetForce, targetCount, targetIteration, useTargetForce)
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.SetTargetForceParameters(destinationLoadCase, targetForce, targetCount, targetIteration, useTargetForce)

    End Sub

    ''' <summary>
    ''' Writes the scale factors from loadAssigns over the case's current loads by position.
    ''' Entry i sets the factor of the i-th load that GetLoads returns, and load types and names
    ''' are written back as they were read. loadAssigns must follow that order and hold at most
    ''' numberLoads entries, or index i runs past scaleFactors. Loads beyond its length keep
    ''' their model factor. Example: model loads DEAD, LIVE with loadAssigns factors 1.2, 1.6
    ''' give DEAD 1.2 and LIVE 1.6.
    ''' </summary>
    Public Overrides Sub UpdateScaleFactors(ByRef plugin As cPlugin, ByVal loadCaseName As String, ByVal loadAssigns As LoadAssignmentCollection)

        Dim numberLoads As Integer

        ' get the existing load assignments in the SAP2000 model so that we can edit the scale factors
        Dim loadType() As String
        Dim loadName() As String
        Dim scaleFactors() As Double

        Dim returnCode As Integer = plugin.sapModel.LoadCases.StaticNonlinear.GetLoads(loadCaseName, numberLoads, loadType, loadName, scaleFactors)

        ' change the scale factors in the model
        Dim i As Integer

        For i = 0 To loadAssigns.Data.Length - 1

            scaleFactors(i) = loadAssigns(i).ScaleFactor

        Next i


        'set load assigns
        returnCode = plugin.sapModel.LoadCases.StaticNonlinear.SetLoads(loadCaseName, numberLoads, loadType, loadName, scaleFactors)

    End Sub

    ''' <summary>
    ''' Re-reads the base case and returns False if the count differs or any position has a
    ''' different LoadType or LoadName. Matching entries take the model's scale factor, so on a
    ''' mismatch at position k the entries before k have already been overwritten.
    ''' </summary>
    Public Overrides Function CheckLoadAssignsValidity(ByRef plugin As cPlugin) As Boolean

        ' rerieve the load assignments
        Dim loadedAssignsRetrieved As LoadAssignmentCollection = RetrieveLoadAssignments(plugin)

        ' check the number of load assignments
        If loadedAssignsRetrieved.Data.Length <> LoadAssignments.Data.Length Then Return False

        ' enumerate over all load assignments and check the validity
        Dim i As Integer

        For i = 0 To loadedAssignsRetrieved.Data.Length - 1

            If loadedAssignsRetrieved(i).LoadType = LoadAssignments(i).LoadType And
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
