''' <summary>
''' Window whose only code closes it when BtnClose is clicked.
''' </summary>
Public Class WarningPage

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub
End Class
