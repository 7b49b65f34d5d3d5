''' <summary>
''' The plug-in class that SAP2000 calls.
''' </summary>
Public Class cPlugin

    Public sapModel As cSapModel

End Class
