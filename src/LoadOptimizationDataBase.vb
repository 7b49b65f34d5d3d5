''' <summary>
''' The load-optimization data of one kind of base load case: its name, the load assignments
''' read from it, and the jobs each kind does on the model through the plug-in.
''' </summary>
<Serializable()> _
<System.Runtime.InteropServices.ComVisible(False)> _
Friend MustInherit Class LoadOptimizationDataBase

    ' Nothing until RetrieveLoadCases picks a base load case.
    Public Property BaseLoadCaseName As String

    Public Property LoadAssignments As New LoadAssignmentCollection

    Public MustOverride ReadOnly Property BaseLoadCaseType() As String

    Public MustOverride Function RetrieveLoadCases(ByRef plugin As cPlugin) As String()

    Public MustOverride Function RetrieveLoadAssignments(ByRef plugin As cPlugin) As LoadAssignmentCollection

    Public MustOverride Sub CopyLoadCase(ByRef plugin As cPlugin, ByVal destinationLoadCase As String, Optional ByVal sourceLoadCase As String = "")

    Public MustOverride Sub UpdateScaleFactors(ByRef plugin As cPlugin, ByVal loadCaseName As String, ByVal loadAssigns As LoadAssignmentCollection)

    Public MustOverride Function CheckLoadAssignsValidity(ByRef plugin As cPlugin) As Boolean

End Class
