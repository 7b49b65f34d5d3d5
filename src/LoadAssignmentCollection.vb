''' <summary>
''' The load assignments of a base load case, in the order they were read from the model.
''' </summary>
<Serializable()> _
Friend Class LoadAssignmentCollection

    Public Data As LoadAssignment() = New LoadAssignment() {}

    Default Public ReadOnly Property Item(ByVal index As Integer) As LoadAssignment
        Get
            Return Data(index)
        End Get
    End Property

    Public Sub Add(ByVal loadAssignment As LoadAssignment)
        ReDim Preserve Data(Data.Length)
        Data(Data.Length - 1) = loadAssignment
    End Sub

    ''' <summary>
    ''' The highest Stage among the entries, 0 when there are none; plain nonlinear entries
    ''' (Stage -1) give no stage.
    ''' </summary>
    Public Function GetLastStage() As Integer
        Dim lastStage As Integer = 0
        For Each loadAssignment As LoadAssignment In Data
            lastStage = Math.Max(lastStage, loadAssignment.Stage)
        Next
        Return lastStage
    End Function

End Class
