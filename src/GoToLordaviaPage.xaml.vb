''' <summary>
''' Window that opens LatestFilePackageLink through Process.Start or closes itself.
''' </summary>
Public Class GoToLordaviaPage

    Private Sub BtnDownload_Click(sender As Object, e As RoutedEventArgs) Handles BtnDownload.Click
        Process.Start(LatestFilePackageLink)
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub
End Class
