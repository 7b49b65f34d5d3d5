' Plays SAP2000's part: makes a small model through the stand-in, runs the plug-in on it and
' prints the model's nonlinear static cases afterwards.
Module Program

    ''' <summary>
    ''' PUSHOVER is a plain nonlinear case (sub type 1) with two loads, and ERECTION is a staged
    ''' construction case (sub type 2) with two stages.
    ''' </summary>
    Sub Main()
        Dim model As New cSapModel
        With model.LoadCases.StaticNonlinear
            .SetCase("PUSHOVER")
            .SetLoads("PUSHOVER", 2, {"Load", "Load"}, {"DEAD", "LIVE"}, {1.0, 0.25})
        End With
        With model.LoadCases.StaticNonlinearStaged
            .SetCase("ERECTION")
            .SetStageDefinitions_1("ERECTION", 2, {30, 60}, {True, True}, {"", ""}, {"columns", "slab"})
            .SetStageData_1("ERECTION", 1, 1, {1}, {"Group"}, {"COLUMNS"}, {7}, {""}, {""}, {0.0})
            .SetStageData_1("ERECTION", 2, 1, {4}, {"Group"}, {"SLAB"}, {0}, {"Load"}, {"DEAD"}, {1.0})
        End With
        Dim callback As New cPluginCallback

        ' For each kind, Main passes the base case to CopyLoadCase under its name with _OPT
        ' appended, so the listing below covers those copies too.
        Call New cPlugin().Main(model, callback)

        Dim count As Integer
        Dim names() As String = Nothing
        model.LoadCases.GetNameList(count, names, eLoadCaseType.NonlinearStatic)
        For Each name As String In names
            Dim subType As Integer
            ' Each Nothing argument gets a temporary from VB, so the outputs that are not needed
            ' are dropped and only subType is kept: 1 for a plain case, 2 for a staged one.
            model.LoadCases.GetTypeOAPI_1(name, Nothing, subType, Nothing, Nothing, Nothing)
            Console.WriteLine(name)
            If subType = 1 Then
                Dim loadTypes(), loadNames() As String, factors() As Double
                ' count still holds the number from GetNameList and is overwritten here with this
                ' case's number of loads, for example 2 for PUSHOVER.
                model.LoadCases.StaticNonlinear.GetLoads(name, count, loadTypes, loadNames, factors)
                For i As Integer = 0 To count - 1
                    Console.WriteLine($"  {loadTypes(i)} {loadNames(i)} x {factors(i)}")
                Next
            Else
                Dim stages As Integer
                model.LoadCases.StaticNonlinearStaged.GetStageDefinitions_1(name, stages, Nothing, Nothing, Nothing, Nothing)
                ' Stages are numbered from 1, so for ERECTION this prints stage 1's COLUMNS
                ' operation and then stage 2's SLAB load.
                For stage As Integer = 1 To stages
                    Dim operations(), ages() As Integer, objectTypes(), objectNames(), loadTypes(), loadNames() As String, factors() As Double
                    model.LoadCases.StaticNonlinearStaged.GetStageData_1(name, stage, count, operations, objectTypes, objectNames, ages, loadTypes, loadNames, factors)
                    For i As Integer = 0 To count - 1
                        Console.WriteLine($"  stage {stage}: operation {operations(i)} on {objectTypes(i)} {objectNames(i)} {loadTypes(i)} {loadNames(i)} x {factors(i)}")
                    Next
                Next
            End If
        Next
        ' If the plug-in never calls Finish, FinishValue stays Nothing and prints as an empty
        ' string.
        Console.WriteLine($"Finish: {callback.FinishValue}")
    End Sub

End Module
