''' <summary>
''' Pairs a history description with its period, both kept as text.
''' </summary>
Public Module HistoryClass
    Public Structure HST_Description
        Public desc As String
        Public period As String
    End Structure
End Module
