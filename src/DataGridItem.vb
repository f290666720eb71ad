''' <summary>
''' Holds one grid row as three strings (step number, intensity, duration), all set together by the
''' constructor.
''' </summary>
Public Structure DataGridItem
    Property StepNO As String
    Property Intensity As String
    Property Duration As String

    Public Sub New(ByVal n As String, ByVal int As String, ByVal dur As String)
        StepNO = n
        Intensity = int
        Duration = dur
    End Sub
End Structure
