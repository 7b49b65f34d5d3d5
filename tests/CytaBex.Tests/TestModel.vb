' The model the tests work on, made through the SAP2000 stand-in's own Set calls.
Module TestModel

    ' A plain nonlinear static case NL with two loads and a staged construction case SC with two
    ' stages, each with every setting the stand-in keeps.
    Function NewModel() As cSapModel
        Dim model As New cSapModel
        With model.LoadCases.StaticNonlinear
            .SetCase("NL")
            .SetGeometricNonlinearity("NL", 1)
            .SetHingeUnloading("NL", 2)
            .SetInitialCase("NL", "GRAVITY")
            .SetLoadApplication("NL", 2, 1, 0.3, 1, 3, "TOP", "")
            .SetLoads("NL", 2, {"Load", "Accel"}, {"DEAD", "UX"}, {1.0, 0.5})
            .SetModalCase("NL", "MODAL")
            .SetResultsSaved("NL", True, 20, 5, True)
            .SetSolControlParameters("NL", 300, 40, 12, 30, 0.0002, True, 0.02, 25, 0.15, 1.7)
            .SetTargetForceParameters("NL", 0.05, 12, 0.2, True)
        End With
        With model.LoadCases.StaticNonlinearStaged
            .SetCase("SC")
            .SetGeometricNonlinearity("SC", 2)
            .SetHingeUnloading("SC", 1)
            .SetInitialCase("SC", "PRESTRESS")
            .SetMaterialNonlinearity("SC", True)
            .SetResultsSaved("SC", 1, 4, 2)
            .SetSolControlParameters("SC", 250, 30, 8, 20, 0.0003, True, 0.03, 15, 0.2, 1.5)
            .SetStageDefinitions_1("SC", 2, {10, 20}, {True, False}, {"PIERS", "DECK"}, {"first", "second"})
            .SetStageData_1("SC", 1, 2, {1, 4}, {"Group", "Group"}, {"PIERS", "PIERS"}, {7, 0}, {"", "Load"}, {"", "DEAD"}, {0.0, 1.0})
            .SetStageData_1("SC", 2, 3, {3, 2, 4}, {"Group", "Group", "Object"}, {"DECK", "DECK", "SPAN1"}, {0, 14, 0}, {"Load", "", "Accel"}, {"LIVE", "", "UX"}, {1.5, 0.0, 0.8})
            .SetTargetForceParameters("SC", 0.04, 9, 0.3, True)
        End With
        Return model
    End Function

    Function NewPlugin() As cPlugin
        Return New cPlugin With {.sapModel = NewModel()}
    End Function

    ' The stand-in's interface for the cases of data's kind.
    Function CasesOfKind(ByVal plugin As cPlugin, ByVal data As LoadOptimizationDataBase) As cCaseStaticNonlinearBase
        If TypeOf data Is LoadOptimizationDataStaged Then Return plugin.sapModel.LoadCases.StaticNonlinearStaged
        Return plugin.sapModel.LoadCases.StaticNonlinear
    End Function

    ' Everything that the Get calls of cases hand back for case name, stage data stage by stage
    ' until a stage beyond the stage count is refused.
    Function CaseSettings(ByVal cases As cCaseStaticNonlinearBase, ByVal name As String) As List(Of Object)
        Dim settings As New List(Of Object)
        For Each method In cases.GetType().GetMethods().Where(Function(m) m.Name.StartsWith("Get") AndAlso m.GetParameters().Any(Function(p) p.ParameterType.IsByRef))
            Dim stage As Integer = 1
            Do
                Dim args(method.GetParameters().Length - 1) As Object
                args(0) = name
                If method.Name = "GetStageData_1" Then args(1) = stage
                If method.Invoke(cases, args) <> 0 Then Exit Do
                settings.Add(method.Name)
                settings.AddRange(args.Skip(1))
                stage += 1
            Loop While method.Name = "GetStageData_1"
        Next
        Return settings
    End Function

    ' One line a load assignment: stage, operation, object, load, scale factor and Variable.
    Function Describe(ByVal loadAssignments As LoadAssignmentCollection) As String()
        Return loadAssignments.Data.Select(Function(a) String.Join("|", a.Stage, a.OperationType, a.ObjectType, a.ObjectName, a.LoadType, a.LoadName, a.ScaleFactor, a.Variable)).ToArray()
    End Function

End Module
