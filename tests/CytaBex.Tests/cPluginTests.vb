Public Class cPluginTests

    <Fact>
    Public Sub MainCopiesEachKindsBaseCaseToOptAndFinishesWithZero()
        Dim model As cSapModel = NewModel()
        Dim callback As New cPluginCallback

        Call New cPlugin().Main(model, callback)

        Dim names() As String = Nothing
        model.LoadCases.GetNameList(0, names, eLoadCaseType.NonlinearStatic)
        ' The copies follow the originals, NL_OPT before SC_OPT, which matches Main's order of
        ' kinds.
        Assert.Equal({"NL", "SC", "NL_OPT", "SC_OPT"}, names)
        Assert.Equal(CaseSettings(model.LoadCases.StaticNonlinear, "NL"), CaseSettings(model.LoadCases.StaticNonlinear, "NL_OPT"))
        Assert.Equal(CaseSettings(model.LoadCases.StaticNonlinearStaged, "SC"), CaseSettings(model.LoadCases.StaticNonlinearStaged, "SC_OPT"))
        Assert.Equal(0, callback.FinishValue)
    End Sub

    <Fact>
    Public Sub MainLeavesAModelWithNoNonlinearStaticCaseAsItWas()
        Dim model As New cSapModel
        Dim callback As New cPluginCallback

        Call New cPlugin().Main(model, callback)

        Dim count As Integer = -1
        ' count starts at -1 so that the assertion proves GetNameList wrote 0.
        model.LoadCases.GetNameList(count, Nothing, eLoadCaseType.NonlinearStatic)
        Assert.Equal(0, count)
        Assert.Equal(0, callback.FinishValue)
    End Sub

End Class
