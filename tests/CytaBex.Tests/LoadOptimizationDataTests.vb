Public Class LoadOptimizationDataTests

    <Theory>
    <InlineData(GetType(LoadOptimizationDataNonlinear), "NL", "NL2")>
    <InlineData(GetType(LoadOptimizationDataStaged), "SC", "SC2")>
    Public Sub RetrieveLoadCasesListsItsKindAndPicksTheFirstOnlyWhileNoneIsPicked(ByVal kind As Type, ByVal first As String, ByVal second As String)
        Dim plugin As cPlugin = NewPlugin()
        plugin.sapModel.LoadCases.StaticNonlinear.SetCase("NL2")
        ' With these two calls the model holds NL, SC, NL2 and SC2, so each kind must list only
        ' its own two cases, in the order they were added.
        plugin.sapModel.LoadCases.StaticNonlinearStaged.SetCase("SC2")
        Dim data As LoadOptimizationDataBase = Activator.CreateInstance(kind)

        Assert.Equal({first, second}, data.RetrieveLoadCases(plugin))
        Assert.Equal(first, data.BaseLoadCaseName)

        ' Setting a different name first shows that a second call keeps an existing pick rather
        ' than going back to the first case.
        data.BaseLoadCaseName = second
        data.RetrieveLoadCases(plugin)
        Assert.Equal(second, data.BaseLoadCaseName)
    End Sub

    <Fact>
    Public Sub NonlinearRetrieveLoadAssignmentsReadsEveryLoadAsVariable()
        Dim data As New LoadOptimizationDataNonlinear With {.BaseLoadCaseName = "NL"}

        ' Plain loads carry Stage and OperationType -1 and no object, and String.Join prints the
        ' Double 1.0 as 1.
        Assert.Equal({"-1|-1|||Load|DEAD|1|Variable", "-1|-1|||Accel|UX|0.5|Variable"}, Describe(data.RetrieveLoadAssignments(NewPlugin())))
    End Sub

    <Fact>
    Public Sub StagedRetrieveLoadAssignmentsReadsEveryStageMarkingOperations3And4Variable()
        Dim data As New LoadOptimizationDataStaged With {.BaseLoadCaseName = "SC"}

        ' Entries follow the stages and then the operations within each stage; only operations 3
        ' and 4 are Variable, and operations without a load keep factor 0.
        Assert.Equal({"1|1|Group|PIERS|||0|Fixed", "1|4|Group|PIERS|Load|DEAD|1|Variable",
                      "2|3|Group|DECK|Load|LIVE|1.5|Variable", "2|2|Group|DECK|||0|Fixed", "2|4|Object|SPAN1|Accel|UX|0.8|Variable"},
                     Describe(data.RetrieveLoadAssignments(NewPlugin())))
    End Sub

    <Theory>
    <InlineData(GetType(LoadOptimizationDataNonlinear), "NL")>
    <InlineData(GetType(LoadOptimizationDataStaged), "SC")>
    Public Sub CopyLoadCaseCopiesEverySettingOfTheBaseWhenNoSourceIsGiven(ByVal kind As Type, ByVal baseName As String)
        Dim plugin As cPlugin = NewPlugin()
        Dim data As LoadOptimizationDataBase = Activator.CreateInstance(kind)
        data.BaseLoadCaseName = baseName

        data.CopyLoadCase(plugin, "COPY")

        ' CaseSettings gathers every Get output, including each stage's data, so any setting left
        ' uncopied makes the two lists differ.
        Assert.Equal(CaseSettings(CasesOfKind(plugin, data), baseName), CaseSettings(CasesOfKind(plugin, data), "COPY"))
    End Sub

    <Fact>
    Public Sub NonlinearUpdateScaleFactorsWritesFactorsByPosition()
        Dim plugin As cPlugin = NewPlugin()
        Dim data As New LoadOptimizationDataNonlinear With {.BaseLoadCaseName = "NL"}
        Dim loads As LoadAssignmentCollection = data.RetrieveLoadAssignments(plugin)
        ' These changes exist only in memory, and the model keeps 1.0 and 0.5 until
        ' UpdateScaleFactors writes them.
        loads(0).ScaleFactor = 1.2
        loads(1).ScaleFactor = 1.6

        data.UpdateScaleFactors(plugin, "NL", loads)

        Assert.Equal({"-1|-1|||Load|DEAD|1.2|Variable", "-1|-1|||Accel|UX|1.6|Variable"}, Describe(data.RetrieveLoadAssignments(plugin)))
    End Sub

    <Fact>
    Public Sub StagedUpdateScaleFactorsCountsOperationsAnewInEachStage()
        Dim plugin As cPlugin = NewPlugin()
        Dim data As New LoadOptimizationDataStaged With {.BaseLoadCaseName = "SC"}
        Dim loads As LoadAssignmentCollection = data.RetrieveLoadAssignments(plugin)
        ' The factors are 2 to 6 by index, so indices 2 to 4 must land on stage 2's operations 1
        ' to 3, Fixed ones included, as the expected lines show.
        For i As Integer = 0 To 4
            loads(i).ScaleFactor = i + 2
        Next

        data.UpdateScaleFactors(plugin, "SC", loads)

        Assert.Equal({"1|1|Group|PIERS|||2|Fixed", "1|4|Group|PIERS|Load|DEAD|3|Variable",
                      "2|3|Group|DECK|Load|LIVE|4|Variable", "2|2|Group|DECK|||5|Fixed", "2|4|Object|SPAN1|Accel|UX|6|Variable"},
                     Describe(data.RetrieveLoadAssignments(plugin)))
    End Sub

    <Fact>
    Public Sub NonlinearCheckLoadAssignsValidityTakesTheModelsFactorsUntilACountOrNameDiffers()
        Dim plugin As cPlugin = NewPlugin()
        Dim data As New LoadOptimizationDataNonlinear With {.BaseLoadCaseName = "NL"}
        data.LoadAssignments = data.RetrieveLoadAssignments(plugin)
        Dim loads = plugin.sapModel.LoadCases.StaticNonlinear

        ' The same count, types and names with new factors is still valid, and the stored
        ' assignments take up 2.0 and 3.0.
        loads.SetLoads("NL", 2, {"Load", "Accel"}, {"DEAD", "UX"}, {2.0, 3.0})
        Assert.True(data.CheckLoadAssignsValidity(plugin))
        Assert.Equal({2.0, 3.0}, data.LoadAssignments.Data.Select(Function(a) a.ScaleFactor))

        ' Only one load name changes, UX to UY, and that alone makes the stored assignments
        ' invalid.
        loads.SetLoads("NL", 2, {"Load", "Accel"}, {"DEAD", "UY"}, {2.0, 3.0})
        Assert.False(data.CheckLoadAssignsValidity(plugin))

        loads.SetLoads("NL", 1, {"Load"}, {"DEAD"}, {2.0})
        Assert.False(data.CheckLoadAssignsValidity(plugin))
    End Sub

    <Fact>
    Public Sub StagedCheckLoadAssignsValidityTakesTheModelsFactorsUntilACountOrNameDiffers()
        Dim plugin As cPlugin = NewPlugin()
        Dim data As New LoadOptimizationDataStaged With {.BaseLoadCaseName = "SC"}
        data.LoadAssignments = data.RetrieveLoadAssignments(plugin)
        Dim stages = plugin.sapModel.LoadCases.StaticNonlinearStaged

        ' Only the factor of stage 1's DEAD load changes, from 1.0 to 1.4, and LoadAssignments(1)
        ' must take it up.
        stages.SetStageData_1("SC", 1, 2, {1, 4}, {"Group", "Group"}, {"PIERS", "PIERS"}, {7, 0}, {"", "Load"}, {"", "DEAD"}, {0.0, 1.4})
        Assert.True(data.CheckLoadAssignsValidity(plugin))
        Assert.Equal(1.4, data.LoadAssignments(1).ScaleFactor)

        stages.SetStageData_1("SC", 1, 2, {1, 4}, {"Group", "Group"}, {"PIERS", "PIERS"}, {7, 0}, {"", "Load"}, {"", "SDEAD"}, {0.0, 1.4})
        Assert.False(data.CheckLoadAssignsValidity(plugin))

        ' Stage 1 now has one operation instead of two, so the operation counts no longer match.
        stages.SetStageData_1("SC", 1, 1, {1}, {"Group"}, {"PIERS"}, {7}, {""}, {""}, {0.0})
        Assert.False(data.CheckLoadAssignsValidity(plugin))
    End Sub

End Class
