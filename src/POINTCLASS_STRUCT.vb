''' <summary>
''' Two small value types pair an intensity with either a duration (PointInfo, the element type of
''' the global Full_GoTo_Section) or a string marker (OutputPoint).
''' </summary>
Public Structure PointInfo
    Public intensity As Integer
    Public duration As TimeSpan

    Public Sub New(ByVal int As Integer, ByVal ts As TimeSpan)
        intensity = int
        duration = ts
    End Sub

End Structure

Public Structure OutputPoint
    Public marker As String
    Public intensity As Integer
    ''' <summary>
    ''' The argument order is intensity first and then marker, the reverse of the field order.
    ''' </summary>
    Public Sub New(ByVal int As Integer, ByVal m As String)
        marker = m
        intensity = int
    End Sub
End Structure
