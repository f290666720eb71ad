Public Class UpdateFormComplete

    Private Sub UpdateFormComplete_Loaded(sender As Object, e As RoutedEventArgs)
        If IsUpdateSuccess Then
            UpdateResultDisplay.Content = "The firmware update is complete."
        Else
            UpdateResultDisplay.Content = "The firmware update failed." + vbNewLine + ErrorRecord
        End If
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnClose.Click
        ' Clearing the flag lets the device polling resume, and the main window hid itself before
        ' the update.
        clickUpdateOnce = False
        Application.Current.MainWindow.Show()
        Me.Close()
    End Sub
End Class
