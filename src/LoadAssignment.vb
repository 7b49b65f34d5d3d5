''' <summary>
''' One load of a base load case: a plain nonlinear load (Stage -1) or a stage's operation.
''' </summary>
<Serializable()> _
Friend Class LoadAssignment

    Public Stage As Integer
    Public OperationType As Integer
    Public ObjectType As String
    Public ObjectName As String
    Public LoadType As String
    Public LoadName As String
    Public ScaleFactor As Double
    Public Variable As String
    Public Sign As String
    Public Cost As Double
    Public PerturbationFactor As Double

End Class
