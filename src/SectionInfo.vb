''' <summary>
''' Holds one named section: its intensity and duration, plus start and end times for a program run;
''' the constructor sets all five fields. SectionFullList in the global module is a list of these.
''' </summary>
Public Structure SectionInfo
    Public name As String
    Public intensity As Integer
    Public duration As TimeSpan
    ''/// extra info for program run
    Public DateTime_start As DateTime
    Public DateTime_end As DateTime
    Public Sub New(ByVal n As String, ByVal int As Integer, ByVal ts As TimeSpan, ByVal dt_s As DateTime, ByVal dt_e As DateTime)
        name = n
        intensity = int
        duration = ts
        DateTime_start = dt_s
        DateTime_end = dt_e
    End Sub
End Structure
