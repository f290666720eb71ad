Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input


''' <summary>
''' A window that starts the picture-then-firmware upgrade on a BackgroundWorker as soon as it loads
''' and shows packet progress. When the work ends, it opens UpdateFormComplete and closes itself.
''' </summary>
Public Class UpdateFormProgress
    Public currentprogress As Integer = 0
    Public sleeptime As Integer = 10
    ''' <summary>
    ''' DoWork runs off the UI thread. ProgressChanged and RunWorkerCompleted are raised back on the
    ''' UI thread, which is why only those handlers touch controls.
    ''' </summary>
    Dim bgw As New BackgroundWorker()
    Public tWaitingDisplay As Thread
    ''' <summary>
    ''' Entries take the form "label:milliseconds" for PrintTimeList; DoWork2 clears the list at
    ''' start.
    ''' </summary>
    Dim timelist = New List(Of String)

    ''' <summary>
    ''' DragMove is only valid while the left button is held, hence the check; it lets the window be
    ''' dragged from anywhere on its surface.
    ''' </summary>
    Private Sub Window_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.LeftButton = MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    Private Sub UpdateFormProgress_Loaded(sender As Object, e As RoutedEventArgs)
        bgw.WorkerSupportsCancellation = True
        bgw.WorkerReportsProgress = True
        ' The handler takes no parameters; Visual Basic relaxed delegate conversion lets a
        ' parameterless Sub handle DoWork.
        AddHandler bgw.DoWork, AddressOf FirmwareUpdateProcess_DoWork2
        AddHandler bgw.ProgressChanged, AddressOf FirmwareUpdateProcess_ProgressChanged
        AddHandler bgw.RunWorkerCompleted, AddressOf FirmwareUpdateProcess_RunWorkerCompleted

        bgw.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Emits "i/100" strings every 20 ms, the same numerator/denominator format that
    ''' ProgressChanged parses.
    ''' </summary>
    Private Sub FirmwareUpdateProcess_DoWork()
        Dim i As Integer
        For i = 1 To 100
            bgw.ReportProgress(i / 100, i.ToString + "/100")
            Thread.Sleep(20)
        Next
    End Sub


    ''' <summary>
    ''' Runs the whole upgrade in order: set the device clock, enter upgrade mode, then erase, info,
    ''' program and CRC-check the picture, then the same for the firmware, then sign the flash and
    ''' wait for the reboot. Any failing step stores its reason in ErrorRecord and leaves with Exit
    ''' Sub. That skips the line that sets IsUpdateFinish, so both flags stay False.
    ''' </summary>
    Private Sub FirmwareUpdateProcess_DoWork2()

        timelist.Clear()

        ' Resets the shared outcome first, so results from an earlier run cannot survive into this
        ' one.
        ErrorRecord = "Initialize."
        IsUpdateSuccess = False
        IsUpdateFinish = False
        Try
            ''<PICTURE new firmware size check>
            If BinaryDataPICTURE.Length Mod PICTURE_BLOCK_SIZE > 0 Then
                totalPacketNum_PICTURE = BinaryDataPICTURE.Length \ PICTURE_BLOCK_SIZE + 1
                modPacketNum_PICTURE = BinaryDataPICTURE.Length Mod PICTURE_BLOCK_SIZE
            Else
                totalPacketNum_PICTURE = BinaryDataPICTURE.Length \ PICTURE_BLOCK_SIZE
                modPacketNum_PICTURE = 0
            End If
            ''</PICTURE check new firmware size>
            ''<FIRMWARE new firmware size check>
            If (BinaryDataFW.Length - StartAddress) Mod FW_BLOCK_SIZE > 0 Then
                totalPacketNum_FW = (BinaryDataFW.Length - StartAddress) \ FW_BLOCK_SIZE + 1
                modPacketNum_FW = (BinaryDataFW.Length - StartAddress) Mod FW_BLOCK_SIZE
            Else
                totalPacketNum_FW = (BinaryDataFW.Length - StartAddress) \ FW_BLOCK_SIZE
                modPacketNum_FW = 0
            End If
            ''</new firmware size check>

            totaltick = totalPacketNum_FW + totalPacketNum_PICTURE
            currenttick = 0

            ' The device is opened, if present, so the clock can be set. Presence is checked again
            ' after 500 ms, and only that second check aborts.
            If hidController.CheckIfPresentAndGetUSBDevicePath() = True Then
                hidController.OpenDevice()
            End If

            ' Sends six strings with no zero padding (two-digit year, month, day, hour, minute,
            ' second; a minute of 7 gives "7"), plus the DayOfWeek value, where Sunday is 0.
            hidController.SET_RTC(Split(System.DateTime.Now.ToString("yy-M-d-H-m-s"), "-"), Now.DayOfWeek)
            Thread.Sleep(500)

            '' Get Device Present
            If hidController.CheckIfPresentAndGetUSBDevicePath() = True Then
                hidController.OpenDevice()
            Else
                ErrorRecord = "Device open error."
                Exit Sub
            End If

            '' Update Step 0
            If hidController.Update_0_EnterUPG_Mode(1) = True Then
                ' Reports "0/total" so the bar shows 0 while the device switches mode.
                bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
                Thread.Sleep(500)
            Else
                ErrorRecord = "UPG mode entering error."
                Exit Sub
            End If


            '' Update Step 1
            If hidController.Update_PICTURE_1_ERASE(0) = True Then
                bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
            Else
                ErrorRecord = "Picture flash erase error."
                Exit Sub
            End If

            '' Update Step 2
            If (hidController.Update_PICTURE_2_WRITE_PICTURE_INFO(0, BinaryDataPICTURE.Length, tempPICTURE_Name)) Then
                bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
            Else
                ErrorRecord = "Picture info write error."
                Exit Sub
            End If

            '' Update Step 3
            remainBytesNum = BinaryDataPICTURE.Length
            BLOCK_SIZE = PICTURE_BLOCK_SIZE
            Dim dataBLOCKarray_PICTURE(BLOCK_SIZE - 1) As Byte

            ' The loop variable is the module field seqNo, so the last picture index stays visible
            ' globally.
            For seqNo = 0 To totalPacketNum_PICTURE - 1
                ' Every full block overwrites all 53 bytes of the reused buffer, so no bytes from
                ' the previous packet leak through.
                If remainBytesNum >= BLOCK_SIZE Then
                    System.Array.Copy(BinaryDataPICTURE, (seqNo * BLOCK_SIZE), dataBLOCKarray_PICTURE, 0, BLOCK_SIZE)
                    remainBytesNum = remainBytesNum - BLOCK_SIZE
                ElseIf remainBytesNum = modPacketNum_PICTURE Then
                    System.Array.Copy(BinaryDataPICTURE, (seqNo * BLOCK_SIZE), dataBLOCKarray_PICTURE, 0, modPacketNum_PICTURE)
                    For i = 0 To (BLOCK_SIZE - modPacketNum_PICTURE - 1)
                        dataBLOCKarray_PICTURE(modPacketNum_PICTURE + i) = &HFF
                    Next
                End If

                ' Each packet carries its sequence index; the tick rises only on success, and a
                ' failure records the index that failed.
                If hidController.Update_PICTURE_3_PROGRAM_PICTURE(0, seqNo, dataBLOCKarray_PICTURE) = True Then
                    currenttick += 1
                    bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
                Else
                    ErrorRecord = "Picture block program error : " + CStr(seqNo)
                    Exit Sub
                End If
            Next
            '' Update Step 4
            If hidController.Update_PICTURE_4_GET_PICTURE_CRC(0) = True Then
                bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
            Else
                ErrorRecord = "Picture read CRC error."
                Exit Sub
            End If
            ' Computes the PC-side CRC over the whole picture from offset 0, so it covers the same
            ' bytes that were sent.
            hidController.GetCRC16(BinaryDataPICTURE, 0, "PICTURE")
            ''Update Step 5-- Send and get CRC to match
            If hidController.READ_CRC_IMG_byMCU = hidController.READ_CRC_IMG_byPC Then
                bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
            Else
                ' Runs on the worker thread and blocks the upgrade until dismissed, showing both
                ' CRC values.
                MsgBox(hidController.READ_CRC_IMG_byMCU + vbNewLine + hidController.READ_CRC_IMG_byPC)
                ErrorRecord = "Picture CRC matching error.(" + hidController.READ_CRC_IMG_byMCU + "/" + hidController.READ_CRC_IMG_byPC + ")"
                Exit Sub
            End If
            '' Update Step 6
            If hidController.Update_FW_1_ERASE(0) = True Then
                bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
            Else
                ErrorRecord = "Firmware flash erase error."
                Exit Sub
            End If

            '' Update Step 7
            If (hidController.Update_FW_2_WRITE_FW_INFO(0, BinaryDataFW.Length - StartAddress, tempFW_Name)) Then
                bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
            Else
                ErrorRecord = "Firmware info write error."
                Exit Sub
            End If

            '' Update Step 8
            remainBytesNum = BinaryDataFW.Length - StartAddress
            BLOCK_SIZE = FW_BLOCK_SIZE

            Dim dataBLOCKarray_FW(BLOCK_SIZE - 1) As Byte
            ' This declares a loop-local seqNo that shadows the module field used by the picture
            ' loop.
            For seqNo As Integer = 0 To totalPacketNum_FW - 1
                If remainBytesNum >= BLOCK_SIZE Then
                    remainBytesNum = remainBytesNum - BLOCK_SIZE
                    ' The source offset is StartAddress + seqNo * 55; for example, seqNo 2 reads
                    ' from 16384 + 110 = 16494.
                    System.Array.Copy(BinaryDataFW, StartAddress + seqNo * BLOCK_SIZE, dataBLOCKarray_FW, 0, BLOCK_SIZE)
                ElseIf remainBytesNum = modPacketNum_FW Then
                    System.Array.Copy(BinaryDataFW, StartAddress + seqNo * BLOCK_SIZE, dataBLOCKarray_FW, 0, modPacketNum_FW)
                    For i = 0 To (FW_BLOCK_SIZE - modPacketNum_FW - 1)
                        dataBLOCKarray_FW(modPacketNum_FW + i) = &HFF
                    Next
                End If


                If hidController.Update_FW_3_PROGRAM(0, seqNo, dataBLOCKarray_FW) = True Then
                    currenttick += 1
                    bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
                Else
                    ErrorRecord = "Firmware block program error : " + CStr(seqNo)
                    Exit Sub
                End If
            Next

            '' Update Step 9
            If hidController.Update_FW_4_GET_FW_CRC(0) = True Then
                bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
            Else
                ErrorRecord = "Firmware read CRC error."
                Exit Sub
            End If

            ' The CRC starts at StartAddress, so it covers exactly the firmware bytes that were
            ' sent.
            hidController.GetCRC16(BinaryDataFW, StartAddress, "FW")
            ''Update Step 10-- Send and get CRC to match
            If hidController.READ_CRC_FW_byMCU = hidController.READ_CRC_FW_byPC Then
                bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
            Else
                ErrorRecord = "Firmware CRC matching error."
                Exit Sub
            End If

            '' Update Step 11
            If hidController.Update_FW_5_SIGN_FLASH(0) = True Then
                bgw.ReportProgress(0, currenttick.ToString + "/" + totaltick.ToString)
            Else
                ErrorRecord = "Firmware flash sign error."
                Exit Sub
            End If

            '' MCU REBOOT
            Dim swReboot As New Stopwatch
            swReboot.Restart()
            While hidController.CheckIfPresentAndGetUSBDevicePath() = True
                If swReboot.ElapsedMilliseconds >= 10000 Then
                    ErrorRecord = "Firmware update is ok, but fail to reboot."
                    Exit Sub
                End If
                Thread.Sleep(20)
            End While
            swReboot.Restart()
            While True
                If swReboot.ElapsedMilliseconds < 10000 Then
                    If hidController.CheckIfPresentAndGetUSBDevicePath() = True Then
                        swReboot.Stop()
                        Exit While
                    End If
                Else
                    ErrorRecord = "Firmware update is ok, but fail to reboot."
                    Exit Sub
                End If

                Thread.Sleep(100)
            End While
            ' Success is set only after the device has come back after its reboot.
            IsUpdateSuccess = True
        Catch ex As Exception
            ' Catches any exception, such as a null image array or an error from the device calls,
            ' and stores its full text.
            ErrorRecord = "Exception." + vbNewLine + ex.ToString
            IsUpdateSuccess = False
        End Try

        IsUpdateFinish = True
    End Sub

    Private Sub FirmwareUpdateProcess_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        ' Parses the "numerator/denominator" UserState; ProgressPercentage is ignored because
        ' DoWork2 always passes 0.
        Dim data = e.UserState.ToString.Split("/")
        Dim numerator As Integer = Convert.ToInt32(data(0))
        Dim denominator As Integer = Convert.ToInt32(data(1))
        ' The result is rounded to one decimal. For example, 1/3 gives 33.3 and 1/2 gives 50.
        Dim percent As Double = Math.Round(numerator * 100 / denominator, 1)
        progressbar.Value = percent
        ' Whole numbers other than 0 and 100 get ".0" appended, so 50 shows "50.0%" while 0 shows
        ' "0%".
        If percent.ToString.Contains(".") = False Then
            If percent = 0 OrElse percent = 100 Then
                percentage.Content = percent.ToString + "%"
            Else
                percentage.Content = percent.ToString + ".0" + "%"
            End If
        Else
            ' A fractional value above 100 is shown as "100%".
            If percent > 100 Then
                percentage.Content = "100%"
            Else
                percentage.Content = percent & "%"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the completion window whatever the result; the outcome is not passed and stays in
    ''' IsUpdateSuccess, IsUpdateFinish and ErrorRecord. Errors while creating or showing that
    ''' window are swallowed, and this window closes either way.
    ''' </summary>
    Private Sub FirmwareUpdateProcess_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Try
            Dim UpdateForm As New UpdateFormComplete()
            UpdateForm.Show()
        Catch ex As Exception

        End Try
        Me.Close()
    End Sub


    Private Sub PrintTimeList()
        Dim result = ""
        Dim totalNumber As Integer = 0
        ' Each entry must contain a colon followed by an integer; an entry without a colon throws
        ' IndexOutOfRangeException at data(1).
        For Each i In timelist
            Dim data() As String = i.Split(":")
            totalNumber += Convert.ToInt32(data(1))
            result &= i & vbNewLine

        Next
        ' The milliseconds total becomes minutes through CInt, which rounds half to even. For
        ' example, 90000 ms is 1.5, which shows 2, and 150000 ms is 2.5, which also shows 2.
        MsgBox(result + vbNewLine + "Total : " + CInt(totalNumber / 1000 / 60).ToString + " minutes")
    End Sub

End Class
