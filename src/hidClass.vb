''' <summary>
''' Program and history record structures with public fields and no logic; copying one copies only
''' the reference to its par array, so both copies share that array.
''' </summary>
Public Module hidClass
    Public Structure PG_INFO
        Public pid As Integer
        Public name As String
        Public stepNumber As Integer
    End Structure

    Public Structure PG_STEP
        Public pg_id As Integer
        Public stepID As Integer
        Public eventID As Integer
        Public par() As Integer
    End Structure

    Public Structure HST_INFO
        Public hid As Integer
        Public name As String
        Public startTime As DateTime
        Public endTime As DateTime
        ''' <summary>
        ''' Stored apart from the two times, so nothing here keeps it equal to endTime minus
        ''' startTime.
        ''' </summary>
        Public totalMinutes As Double
        Public noteNumber As Integer
    End Structure

    Public Structure HST_NOTE
        Public h_id As Integer
        Public n_id As Integer
        Public eventID As Integer
        Public par() As Integer
    End Structure
End Module
