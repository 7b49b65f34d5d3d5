''' <summary>
''' The plug-in class that SAP2000 calls.
''' </summary>
Public Class cPlugin

    Public sapModel As cSapModel

    ''' <summary>
    ''' SAP2000's entry point. For the nonlinear static and then the staged construction base
    ''' case: reads its load assignments anew unless the stored ones still match, copies it to
    ''' BaseLoadCaseName & "_OPT" and writes their scale factors into the copy. A kind with no
    ''' case in the model is passed over. Last, hands control back to SAP2000.
    ''' </summary>
    Public Sub Main(ByRef SapModel As cSapModel, ByRef ISapPlugin As cPluginCallback)

        Me.sapModel = SapModel

        For Each data As LoadOptimizationDataBase In New LoadOptimizationDataBase() {New LoadOptimizationDataNonlinear, New LoadOptimizationDataStaged}
            data.RetrieveLoadCases(Me)
            If data.BaseLoadCaseName IsNot Nothing Then
                If Not data.CheckLoadAssignsValidity(Me) Then data.LoadAssignments = data.RetrieveLoadAssignments(Me)
                data.CopyLoadCase(Me, data.BaseLoadCaseName & "_OPT")
                data.UpdateScaleFactors(Me, data.BaseLoadCaseName & "_OPT", data.LoadAssignments)
            End If
        Next

        ISapPlugin.Finish(0)

    End Sub

End Class
