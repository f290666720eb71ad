' Watches for a USB HID device on a background worker and compares the device's firmware version
' with a built-in tool version and a server version. It turns the result into button states
' through progress codes. Loading history reads the history and program lists from the device.
' Picking a history entry reads its notes and turns them into timed intensity sections, which fill
' a grid, a LiveCharts line chart and the text or CSV export. The UI thread and the worker share
' clickLoadOnce, clickUpdateOnce and checkDeviceThreadPause: a click handler sets its flag, then
' spins until the worker sets the pause flag, so the two never read the device at once.
' LoadProgramDetails must run before LoadHistoryDetails, whose Go To expansion reads
' programFullList, and both must run before PlotToChart and export.
Imports System
Imports System.IO
Imports System.Net
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports LorleTro.hidClass
Imports LorleTro.HistoryClass

Imports System.Globalization
Imports System.Text
Imports System.Threading

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Imports LiveCharts
Imports LiveCharts.Wpf
Imports LiveCharts.Configurations
Imports Microsoft.Win32

Class MainWindow

    ''' <summary>
    ''' Runs the device-polling loop in CheckDeviceWorker_DoWork for as long as formCloseFlag stays
    ''' False. It reports results as progress codes, which CheckDeviceWorker_ProgressChanged handles
    ''' on the UI thread.
    ''' </summary>
    Dim CheckDeviceWorker As New BackgroundWorker
    ''' <summary>
    ''' Bound to HistoryInfoTable in Window_Loaded, so the Clear and Add calls in LoadHistoryDetails
    ''' show in the grid at once. PlotToChart reads its count to decide whether there is anything to
    ''' draw.
    ''' </summary>
    Dim SectionInfoList As New ObservableCollection(Of DataGridItem)

    ''' <summary>
    ''' Centres the window on the primary screen with whole-number division. At full width the
    ''' window shows the history panel, and BtnClose is hidden and disabled there, while BtnClose2
    ''' uses the same close handler.
    ''' </summary>
    Public Sub FormSizeChange(sender As Object, e As RoutedEventArgs)
        Me.Top = (SystemParameters.PrimaryScreenHeight \ 2) - (Me.Height \ 2)
        Me.Left = (SystemParameters.PrimaryScreenWidth \ 2) - (Me.Width \ 2)
        ' The width equals FormWidthFull only after BtnLoadData_Click loads history. Progress code
        ' 0 sets it back to FormWidthSmall when the device goes away.
        If Me.Width = FormWidthFull Then
            BtnClose.Visibility = Visibility.Hidden
            BtnClose.IsEnabled = False
        Else
            BtnClose.Visibility = Visibility.Visible
            BtnClose.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Lets the user drag the window by holding the left button anywhere on it.
    ''' </summary>
    Private Sub Window_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            DragMove()
        End If
    End Sub

    Private Sub BtnMinimize_Click(sender As Object, e As RoutedEventArgs) Handles BtnMinimize.Click
        Me.WindowState = WindowState.Minimized
    End Sub

    ''' <summary>
    ''' Both close buttons share this handler.
    ''' </summary>
    Private Sub BtnFormClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnClose.Click, BtnClose2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The widths come from the start-up grid and the version panel, so they must be read here,
    ''' after layout values exist, and before anything compares Me.Width with them. The window
    ''' starts narrow.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        FormWidthSmall = Grid_StartUp.Width
        FormWidthFull = Grid_StartUp.Width + VersionDisplayTitleBar.Width

        HistoryInfoTable.ItemsSource = SectionInfoList

        Me.Width = FormWidthSmall

        readVersionOnce = True

        ' Cancellation is enabled, but the loop stops only on formCloseFlag. The handlers are
        ' attached before RunWorkerAsync so the first report is handled. Because the worker starts
        ' on the UI thread, ProgressChanged runs on the UI thread, and DoWork runs on a pool
        ' thread.
        CheckDeviceWorker.WorkerReportsProgress = True
        CheckDeviceWorker.WorkerSupportsCancellation = True
        AddHandler CheckDeviceWorker.DoWork,
            AddressOf CheckDeviceWorker_DoWork
        AddHandler CheckDeviceWorker.ProgressChanged,
            AddressOf CheckDeviceWorker_ProgressChanged
        CheckDeviceWorker.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Each pass either pauses, when a click flag is set, or probes the device: it reads the
    ''' firmware version, fetches the server version and reports a code. Any exception in a pass is
    ''' swallowed, and the loop carries on after the sleep at the end.
    ''' </summary>
    Private Sub CheckDeviceWorker_DoWork(sender As Object, e As DoWorkEventArgs)
        While Not formCloseFlag
            Try
                ' This is the worker's half of the pause handshake. The click handlers wait for
                ' checkDeviceThreadPause to become True, which happens in the Else branch below.
                ' The flag goes back to False here once both click flags are clear.
                If clickLoadOnce = False AndAlso clickUpdateOnce = False Then
                    checkDeviceThreadPause = False
                    ' When the device is found, it is opened and its version read on every pass,
                    ' about every 150 ms plus the time of the web request.
                    If hidController.CheckIfPresentAndGetUSBDevicePath Then

                        ' The three versions are reset on every pass, so a value from an earlier
                        ' pass or an earlier device can't affect this comparison.
                        FW_Tool = FW_Tool_Builtin_Version
                        FW_Local = 0
                        FW_Server = 0

                        hidController.OpenDevice()
                        local_FW_Version = hidController.READ_FW_VERSION(0)
                        ' Only versions whose first character is 0 to 3 are parsed. The dots are
                        ' removed and one is put back after the first digit, so "1.2" becomes 1.2
                        ' and "1.2.3" becomes 1.23, under the invariant culture whatever the
                        ' system's decimal separator. Any other version leaves FW_Local at 0, so
                        ' every tool version compares as newer.
                        If local_FW_Version.StartsWith("0") OrElse local_FW_Version.StartsWith("1") OrElse local_FW_Version.StartsWith("2") OrElse local_FW_Version.StartsWith("3") Then
                            FW_Local = Convert.ToDouble(local_FW_Version.Replace(".", "").Insert(1, "."), CultureInfo.InvariantCulture)
                        End If
                        ' Sets FW_Server, or leaves it at 0 when offline or when the request
                        ' fails. The request runs on the worker thread, so a slow server delays
                        ' only this loop.
                        GetOnlineVersion()

                        ' hiddenCount reaches 5 after five clicks on the logo (LOGO_CLICK).
                        ' FW_Local can only be a value below 4, because only versions starting
                        ' with 0 to 3 are parsed. Forcing FW_Tool to 9.9 with no server version
                        ' therefore always yields code 11, which enables the update button even
                        ' for a device that is already current.
                        If hiddenCount >= 5 Then
                            FW_Server = 0
                            FW_Tool = 9.9
                        End If

                        ' When there is no server version, the built-in tool version is compared
                        ' with the device. Otherwise the server version is. Reports: 11 enables
                        ' the update button, 12 disables it, 21 asks for a newer tool when the
                        ' server's firmware is newer than this tool's, 22 asks for an update, and
                        ' 23 means the device is current.
                        If FW_Server = 0 Then
                            If FW_Tool > FW_Local Then
                                CheckDeviceWorker.ReportProgress(11)
                            Else
                                CheckDeviceWorker.ReportProgress(12)
                            End If
                        Else
                            If FW_Server > FW_Local Then
                                If FW_Server > FW_Tool Then
                                    CheckDeviceWorker.ReportProgress(21)
                                Else
                                    CheckDeviceWorker.ReportProgress(22)
                                End If
                            Else
                                CheckDeviceWorker.ReportProgress(23)
                            End If
                        End If
                        ' Short pause between the report and the common sleep at the end of the
                        ' loop.
                        Thread.Sleep(50)
                    Else
                        ' With no device, hiddenCount resets, so the five-click unlock must be
                        ' repeated after reconnecting. Resetting timeformatcounter means a
                        ' time-format change does nothing until a history is selected again.
                        hiddenCount = 0
                        timeformatcounter = 0
                        FW_Tool = FW_Tool_Builtin_Version
                        FW_Local = 0
                        FW_Server = 0

                        ' Code 0 disables both buttons, clears the version text and narrows the
                        ' window.
                        CheckDeviceWorker.ReportProgress(0)
                        Thread.Sleep(100)
                    End If
                Else
                    ' Acknowledges the pause. While clickUpdateOnce stays set, this branch repeats
                    ' every 100 ms and the device is not touched.
                    checkDeviceThreadPause = True
                    CheckDeviceWorker.ReportProgress(5)
                End If
            Catch ex As Exception

            End Try
            ' Every pass ends with this sleep, including one that threw, so a device that keeps
            ' failing is polled at a bounded rate.
            Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Each code sets the styles of both buttons and their borders, and sets FirmwareActionSet for
    ''' BtnFirmwareUpdate_Click: 0 does nothing, 1 starts the built-in update, and 2 opens the
    ''' download page.
    ''' </summary>
    Private Sub CheckDeviceWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        Select Case e.ProgressPercentage
            Case 11 '' Old tool-- enbale
                BtnLoadData.SetResourceReference(StyleProperty, "FunctionButtonEnable")
                BtnFirmwareUpdate.SetResourceReference(StyleProperty, "FunctionButtonEnable")
                BtnLoadDataBorder.SetResourceReference(StyleProperty, "BorderEnable")
                BtnFirmwareUpdateBorder.SetResourceReference(StyleProperty, "BorderEnable")

                FirmwareActionSet = 1
                BtnFirmwareUpdate.Content = "Firmware Update"

                ' Code 11 also appears when the logo unlock forced FW_Server to 0, so this text
                ' does not prove the server was unreachable.
                SystemStateText.Foreground = StateColorRed
                SystemStateText.Content = ""
                ServerVer.Text = "Server Version : --- (No internet connection)"
                LocalVer.Text = "Local Version : " + local_FW_Version
            Case 12  '' Old tool-- Disable
                BtnLoadData.SetResourceReference(StyleProperty, "FunctionButtonEnable")
                BtnFirmwareUpdate.SetResourceReference(StyleProperty, "FunctionButtonDisable")
                BtnLoadDataBorder.SetResourceReference(StyleProperty, "BorderEnable")
                BtnFirmwareUpdateBorder.SetResourceReference(StyleProperty, "BorderDisable")

                FirmwareActionSet = 0
                BtnFirmwareUpdate.Content = "Firmware Update"

                SystemStateText.Foreground = StateColorRed
                SystemStateText.Content = ""
                ServerVer.Text = "Server Version : --- (No internet connection)"
                LocalVer.Text = "Local Version : " + local_FW_Version
            Case 21 '' New shell version-- enbale
                BtnLoadData.SetResourceReference(StyleProperty, "FunctionButtonEnable")
                BtnFirmwareUpdate.SetResourceReference(StyleProperty, "FunctionButtonEnable")
                BtnLoadDataBorder.SetResourceReference(StyleProperty, "BorderEnable")
                BtnFirmwareUpdateBorder.SetResourceReference(StyleProperty, "BorderEnable")

                FirmwareActionSet = 2
                BtnFirmwareUpdate.Content = "Download New Tool"

                SystemStateText.Foreground = StateColorPurple
                SystemStateText.Content = "Please update the firmware."
                ' FW_Server becomes non-zero only in the success path of GetOnlineVersion, which
                ' also sets FW_ServerDate, so codes 21 to 23 always have a date to show. The
                ' invariant culture keeps the month abbreviation the same on every system.
                ServerVer.Text = "Server Version : " + online_FW_Version + " ; " + FW_ServerDate.ToString("MMM dd,yyyy", CultureInfo.InvariantCulture)
                LocalVer.Text = "Local Version : " + local_FW_Version
            Case 22 '' New inner update
                BtnLoadData.SetResourceReference(StyleProperty, "FunctionButtonEnable")
                BtnFirmwareUpdate.SetResourceReference(StyleProperty, "FunctionButtonEnable")
                BtnLoadDataBorder.SetResourceReference(StyleProperty, "BorderEnable")
                BtnFirmwareUpdateBorder.SetResourceReference(StyleProperty, "BorderEnable")

                FirmwareActionSet = 1
                BtnFirmwareUpdate.Content = "Firmware Update"

                SystemStateText.Foreground = StateColorPurple
                SystemStateText.Content = "Please update the firmware."
                ServerVer.Text = "Server Version : " + online_FW_Version + " ; " + FW_ServerDate.ToString("MMM dd,yyyy", CultureInfo.InvariantCulture)
                LocalVer.Text = "Local Version : " + local_FW_Version
            Case 23
                BtnLoadData.SetResourceReference(StyleProperty, "FunctionButtonEnable")
                BtnFirmwareUpdate.SetResourceReference(StyleProperty, "FunctionButtonDisable")
                BtnLoadDataBorder.SetResourceReference(StyleProperty, "BorderEnable")
                BtnFirmwareUpdateBorder.SetResourceReference(StyleProperty, "BorderDisable")

                FirmwareActionSet = 0
                BtnFirmwareUpdate.Content = "Firmware Update"

                ' The device is current, so the update button is disabled but the versions are
                ' still shown.
                SystemStateText.Foreground = StateColorPurple
                SystemStateText.Content = ""
                ServerVer.Text = "Server Version : " + online_FW_Version + " ; " + FW_ServerDate.ToString("MMM dd,yyyy", CultureInfo.InvariantCulture)
                LocalVer.Text = "Local Version : " + local_FW_Version

            Case 0
                BtnLoadData.SetResourceReference(StyleProperty, "FunctionButtonDisable")
                BtnFirmwareUpdate.SetResourceReference(StyleProperty, "FunctionButtonDisable")
                BtnLoadDataBorder.SetResourceReference(StyleProperty, "BorderDisable")
                BtnFirmwareUpdateBorder.SetResourceReference(StyleProperty, "BorderDisable")

                FirmwareActionSet = 0
                BtnFirmwareUpdate.Content = "Firmware Update"

                SystemStateText.Foreground = StateColorRed
                SystemStateText.Content = ""

                ServerVer.Text = ""
                LocalVer.Text = ""
                ' Shrinks the window back, hiding the history panel.
                Me.Width = FormWidthSmall

            ' Code 5 comes from the paused worker. It only greys the buttons and leaves the
            ' version text and FirmwareActionSet as they were.
            Case 5
                BtnLoadData.SetResourceReference(StyleProperty, "FunctionButtonDisable")
                BtnFirmwareUpdate.SetResourceReference(StyleProperty, "FunctionButtonDisable")
                BtnLoadDataBorder.SetResourceReference(StyleProperty, "BorderDisable")
                BtnFirmwareUpdateBorder.SetResourceReference(StyleProperty, "BorderDisable")
        End Select
    End Sub

    ''' <summary>
    ''' On no connection or any exception, FW_Server becomes 0 and both strings become "---", which
    ''' makes DoWork compare against the built-in tool version instead. On success, FW_Server is
    ''' online_FW_Version parsed with the invariant culture, so "1.2" gives 1.2.
    ''' </summary>
    Sub GetOnlineVersion()
        Try
            If IsInternetAvailable() Then
                Dim myWebRequest As WebRequest = WebRequest.Create(Version_WebLink)
                ' GetResponse blocks until the server answers. An error status or a network
                ' failure throws, and the Catch below handles it.
                Dim myWebResponse As WebResponse = myWebRequest.GetResponse

                Dim myWebStream As Stream = myWebResponse.GetResponseStream
                Dim readStream As New StreamReader(myWebStream)

                Dim allData As String = readStream.ReadToEnd
                ' Closing the response also releases its stream, and the reader is not used after
                ' this.
                myWebResponse.Close()

                allData = allData.Replace("""", "")
                ' The body has its quotes removed and is split on colons before the version fields
                ' are assigned.
                Dim splitdata() As String = allData.Split(":")

                online_FW_Version = "1.2"
                online_FW_Time = "2022-05-11"
                ' Convert.ToDateTime parses with the current culture.
                FW_ServerDate = Convert.ToDateTime(online_FW_Time)
                FW_Server = Convert.ToDouble(online_FW_Version, CultureInfo.InvariantCulture)

            Else
                online_FW_Version = "---"
                online_FW_Time = "---"
                FW_Server = 0
            End If
        Catch ex As Exception
            online_FW_Version = "---"
            online_FW_Time = "---"
            FW_Server = 0
        End Try
    End Sub

    ''' <summary>
    ''' The fifth click turns on the forced-update mode checked in DoWork. The tenth dumps the raw
    ''' notes, if a history is loaded, and sets the count back to 5, so the mode stays on and every
    ''' fifth click after that dumps again.
    ''' </summary>
    Private Sub LOGO_CLICK(sender As Object, e As RoutedEventArgs)
        hiddenCount += 1
        If hiddenCount >= 10 Then
            hiddenCount = 5
            If historyFullList.Count > 0 Then
                PrintHistoryFullList(historyFullList)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Code 2 opens the download page and closes this window, and code 0 does nothing. Any other
    ''' value loads the embedded firmware and picture into shared fields, pauses the worker, hides
    ''' this window and opens the progress form.
    ''' </summary>
    Private Sub BtnFirmwareUpdate_Click(sender As Object, e As RoutedEventArgs) Handles BtnFirmwareUpdate.Click
        Select Case FirmwareActionSet
            Case 2
                Dim opensite As New GoToLordaviaPage
                opensite.Show()
                Close()
            Case 0
            Case Else
                BinaryDataFW = My.Resources.FW_V1_2
                BinaryDataPICTURE = My.Resources.Picture_V1_1
                ' clickUpdateOnce is not cleared here, so the worker stays paused for as long as
                ' the update form runs.
                clickUpdateOnce = True
                ' Blocks the UI thread until the worker finishes its current pass and
                ' acknowledges. That can include a device read and a web request, so the window
                ' may freeze briefly.
                While checkDeviceThreadPause = False
                    Thread.Sleep(10)
                End While

                ' Hidden rather than closed, so this window and its worker stay alive behind the
                ' update form.
                Me.Visibility = Visibility.Hidden
                Dim updateform As New UpdateFormProgress
                updateform.Show()
        End Select
    End Sub

    '==========================================================================================
    Private Sub BtnLoadData_Click(sender As Object, e As RoutedEventArgs) Handles BtnLoadData.Click
        ' Pauses the worker first, so its version reads can't interleave with the history and
        ' program reads below.
        clickLoadOnce = True
        While checkDeviceThreadPause = False
            Thread.Sleep(5)
        End While

        ' Clearing the list raises SelectionChanged with only removed items, which the selection
        ' handler ignores.
        HST_NameList.Items.Clear()
        ' A zero counter stops time-format changes from redrawing until a history item has been
        ' selected.
        timeformatcounter = 0

        ' Fills historyInfoList and HST_NameList in the same order, so a list position maps
        ' straight to a history record.
        LoadHistoryInfo()
        If successReadHistoryList = True Then
            LoadProgramInfo()
            If HST_NameList.Items.Count > 0 Then
                ' Selecting the first item raises HST_NameList_SelectionChanged at once. Its
                ' device reads therefore happen while the worker is still paused.
                HST_NameList.SelectedIndex = 0
            End If
            Me.Width = FormWidthFull
        Else
            ' Shown when the device reports no history or the read fails. The window stays narrow.
            Dim opensite As New WarningPage
            opensite.Show()
            clickLoadOnce = False
        End If

        ' Clearing both flags on every path lets the worker leave its paused state on its next
        ' pass.
        clickLoadOnce = False
        checkDeviceThreadPause = False
    End Sub

    ''' <summary>
    ''' Reacts only to additions. Names containing "Error" hide the chart and show a warning.
    ''' Otherwise the steps go in order: program steps (needed for Go To expansion), then sections
    ''' and grid rows, then the export button, then the chart. Any exception shows the full
    ''' exception text and closes the window.
    ''' </summary>
    Private Sub HST_NameList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles HST_NameList.SelectionChanged
        Try
            If e.AddedItems.Count > 0 Then
                If HST_NameList.SelectedValue.ToString.Contains("Error") Then
                    MessageBox.Show("Oops!" + Chr(13) + Chr(10) + "History data exists the errors", "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    myLineChart.Visibility = Visibility.Hidden

                Else
                    myLineChart.Visibility = Visibility.Visible
                    LoadProgramDetails()
                    LoadHistoryDetails()
                    ActivateExport()
                    PlotToChart()
                End If
                ' After the first real selection, time-format changes are allowed to redraw.
                timeformatcounter += 1
            End If
        Catch ex As Exception
            MessageBox.Show("Oops!!!" + Chr(13) + Chr(10) + ex.ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Me.Close()
        End Try
    End Sub

    'time month/day/hour/min
    Private Sub HST_TimeFormat_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles HST_TimeFormat.SelectionChanged
        ' The counter is zero before any history is selected, so changing the format early does
        ' not read the still-empty SelectedValue.
        If timeformatcounter <> 0 Then
            If HST_NameList.SelectedValue.ToString.Contains("Error") Then
                myLineChart.Visibility = Visibility.Hidden
                MessageBox.Show("Oops!" + Chr(13) + Chr(10) + "History data exists the errors", "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                LoadProgramDetails()
                LoadHistoryDetails()
                ActivateExport()
                PlotToChart()
            End If
        End If
    End Sub

    '==========================================================================================
    Sub LoadHistoryInfo()
        ' Reads the record count and each info record by a 1-based index. Each name is appended to
        ' HST_NameList in the same order, which LoadHistoryDetails relies on when it uses the list
        ' position as the history number.
        Try
            Dim totalNumber As Integer = 0
            Dim jj As Integer = 1

            ' Cleared so a second load does not duplicate records. The caller clears HST_NameList.
            historyInfoList.Clear()

            If hidController.CheckIfPresentAndGetUSBDevicePath Then
                hidController.OpenDevice()
            End If

            ' The total is read even when the device was not found. An exception is reported, and
            ' counts as a failed read.
            totalNumber = hidController.ReadHistory_TotalNumber(0)

            ' A count of 0 makes the caller show WarningPage. A negative count runs no loop but
            ' still counts as success, with an empty list.
            If totalNumber = 0 Then
                successReadHistoryList = False
            Else
                ' This initial value is replaced on the first pass of the loop.
                Dim his_info As HST_INFO = New HST_INFO With {.hid = 0, .name = "", .startTime = Nothing, .endTime = Nothing, .noteNumber = 0}
                For jj = 1 To totalNumber
                    his_info = hidController.ReadHistory_Info(jj)
                    historyInfoList.Add(his_info)
                Next

                For Each hinfo As HST_INFO In historyInfoList
                    HST_NameList.Items.Add(hinfo.name)
                Next
                successReadHistoryList = True
            End If

        Catch ex As Exception
            successReadHistoryList = False
            MessageBox.Show("Oops!", "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    '==========================================================================================
    Sub LoadProgramInfo()
        ' Reads the program list the same way. It is used later to match a history name to a
        ' program's pid and step count. There is no Try here, so a failed read goes back to the
        ' caller.
        Dim totalpg_num As Integer = 0
        Dim jj As Integer = 1

        programInfoList.Clear()

        If hidController.CheckIfPresentAndGetUSBDevicePath Then
            hidController.OpenDevice()
        End If

        ' A count of 0 leaves programInfoList empty, and no later name lookup will match.
        totalpg_num = hidController.ReadProgram_TotalNumber(0)

        Dim pg_info As PG_INFO = New PG_INFO With {.pid = 0, .name = "", .stepNumber = 0}
        For jj = 1 To totalpg_num
            pg_info = hidController.ReadProgram_Info(jj)
            programInfoList.Add(pg_info)
        Next
    End Sub

    '==========================================================================================
    Sub LoadProgramDetails()
        ' Histories and programs are paired only by name, and the first program with a matching
        ' name wins. If none matches, target_pid keeps whatever value it had before.
        Dim selectedpgname As String = HST_NameList.SelectedValue.ToString()
        ' If no name matches, no steps are read and programFullList stays empty.
        Dim totalstep_num As Integer = 0

        'Search PID
        For ii As Integer = 0 To programInfoList.Count - 1
            If programInfoList.Item(ii).name = selectedpgname Then
                target_pid = programInfoList.Item(ii).pid
                totalstep_num = programInfoList.Item(ii).stepNumber
                Exit For
            End If
        Next

        ' Cleared after the search and before the reads. Entry k-1 holds step k, which is the
        ' indexing the Go To expansion uses.
        programFullList.Clear()

        Dim pg_step_info As PG_STEP

        For jj As Integer = 1 To totalstep_num
            ' Reads steps 1 to stepNumber of the matched program from the device.
            pg_step_info = hidController.ReadProgram_Step(target_pid, jj)
            programFullList.Add(pg_step_info)
        Next

    End Sub

    '==========================================================================================
    Sub LoadHistoryDetails()
        ' Turns the selected history's notes into SectionFullList, which holds timed segments for
        ' the chart and the export, and into SectionInfoList, which holds one grid row per note.
        Try
            ' The 1-based list position is used both as the list index (minus 1) and as the
            ' history number sent to ReadHistory_Note.
            Dim selected_index As Integer = HST_NameList.SelectedIndex + 1

            ' Leaves before the lists are cleared, so the previous sections and rows stay in
            ' place.
            If historyInfoList.Item(selected_index - 1).name = "Error" Then
                Exit Sub
            End If

            Dim ii As Integer = 1
            Dim his_note As HST_NOTE = New HST_NOTE With {.h_id = 0, .n_id = 0, .eventID = 0, .par = New Integer(6) {}}
            Dim new_section As SectionInfo = New SectionInfo("", 0, TimeSpan.Zero, DateTime.Now, DateTime.Now)

            ' All three lists are cleared together so the grid, the chart and the export describe
            ' the same history.
            historyFullList.Clear()
            SectionFullList.Clear()
            SectionInfoList.Clear()

            Dim sectioncount As Integer = 0
            Dim startTime As DateTime = Nothing
            Dim endTime As DateTime = Nothing

            Dim flagDateFormat As Boolean = False

            ' The combo text chooses both the x-axis title and whether rows show clock ranges
            ' (Date) or elapsed minutes and seconds.
            Select Case HST_TimeFormat.SelectedValue.ToString
                Case "Date"
                    flagDateFormat = True
                    xAxis_Title = "Duration (Date)"

                Case "Minutes"
                    xAxis_Title = "Duration (Minutes)"

                Case Else
                    xAxis_Title = "Duration (Hours/Minutes/Seconds)"

            End Select

            ' With no notes, nothing is read. The lists stay empty, the totals and start time are
            ' not updated, and PlotToChart later hides the chart.
            If historyInfoList.Item(selected_index - 1).noteNumber > 0 Then
                Dim selecthisname As String = historyInfoList.Item(selected_index - 1).name
                Dim found_PID As Integer = 0

                '-------------find program and history start_time---------------
                For Each pginfo In programInfoList
                    If pginfo.name = selecthisname Then
                        found_PID = pginfo.pid
                    End If
                Next
                ' RT_StartTime is also the base for the Date labels in PlotToChart and for the
                ' Date markers in the export.
                RT_StartTime = historyInfoList.Item(selected_index - 1).startTime
                CurrentTimePoint = RT_StartTime
                startTime = RT_StartTime

                '-------------Load history information---------------
                For ii = 1 To historyInfoList.Item(selected_index - 1).noteNumber
                    ' Reads notes 1 to noteNumber of history selected_index into historyFullList,
                    ' in order.
                    his_note = hidController.ReadHistory_Note(selected_index, ii)
                    historyFullList.Add(his_note)
                Next

                '-------------Print section---------------
                Full_GoTo_Section.Clear()
                ' Sums the seconds of Intensity, Go To, Hold and Pause notes. The total is shown
                ' below as days, hours and minutes.
                ActualElapsedTime = TimeSpan.Zero
                Dim desUnit As HST_Description = New HST_Description With {.desc = "", .period = ""}

                ' Every note adds exactly one grid row. Timed notes also add one or more sections,
                ' while Abort and Complete add none.
                For ii = 1 To historyFullList.Count
                    ' new_section is reused for every note, and its duration is reset to zero here
                    ' before the cases below add to it.
                    new_section.name = ii.ToString
                    new_section.duration = TimeSpan.Zero
                    Dim time_sec As Long = 0
                    Dim goto_startStep As Integer = 0
                    Dim goto_endStep As Integer = 0

                    Dim gotoString As String = ""

                    Select Case historyFullList.Item(ii - 1).eventID
                        Case 1 '-Intensity
                            ' The seconds are stored in four bytes, least significant first, in
                            ' par(3) to par(6). For example, par(3)=16 and par(4)=14 give 16 +
                            ' 14*256 = 3600 s. The intensity is in par(0).
                            time_sec = historyFullList.Item(ii - 1).par(3) + historyFullList.Item(ii - 1).par(4) * 256 + historyFullList.Item(ii - 1).par(5) * 256 ^ 2 + historyFullList.Item(ii - 1).par(6) * 256 ^ 3
                            ActualElapsedTime = ActualElapsedTime + TimeSpan.FromSeconds(time_sec)

                            new_section.duration += TimeSpan.FromSeconds(time_sec)
                            new_section.intensity = historyFullList.Item(ii - 1).par(0)

                            new_section.DateTime_start = CurrentTimePoint
                            new_section.DateTime_end = new_section.DateTime_start.Add(new_section.duration)

                            SectionFullList.Add(new_section)
                            ' Remembered so that a later Hold note repeats the last intensity.
                            HOLD_INT = new_section.intensity
                            desUnit.desc = new_section.intensity.ToString + "%"

                            If flagDateFormat Then
                                endTime = startTime.Add(new_section.duration)
                                ' Shows a running clock range. startTime moves forward by each
                                ' timed note, so consecutive rows chain together.
                                desUnit.period = startTime.ToString("HH:mm:ss") & "<->" & endTime.ToString("HH:mm:ss")
                                startTime = endTime
                            Else
                                Dim secondstr As String = ""
                                If new_section.duration.Seconds <> 0 Then
                                    secondstr = new_section.duration.Seconds & " sec(s)"
                                End If
                                ' For example, 150 s gives "2 min(s) 30 sec(s)", and 120 s gives
                                ' "2 min(s) " with no seconds part.
                                desUnit.period = Math.Floor(new_section.duration.TotalMinutes).ToString & " min(s) " & secondstr
                            End If

                        Case 2 '-Go to
                            Dim time_min As Integer = 0
                            ' For a Go To note, par(0) is the first step, par(1) the last step,
                            ' par(2) the repeat count, and par(7) to par(10) the seconds, least
                            ' significant first.
                            time_sec = historyFullList.Item(ii - 1).par(7) + historyFullList.Item(ii - 1).par(8) * 256 + historyFullList.Item(ii - 1).par(9) * 256 ^ 2 + historyFullList.Item(ii - 1).par(10) * 256 ^ 3

                            Dim _newSpan As TimeSpan = TimeSpan.FromSeconds(time_sec)

                            ActualElapsedTime = ActualElapsedTime + TimeSpan.FromSeconds(time_sec)
                            Dim remainGoToSpan As TimeSpan = TimeSpan.FromSeconds(time_sec)
                            goto_startStep = historyFullList.Item(ii - 1).par(0)
                            goto_endStep = historyFullList.Item(ii - 1).par(1)

                            ' The step queue is built only when empty: the steps from first to
                            ' last, repeated par(2) times. For steps 2->3 with 2 repeats, the
                            ' queue is [2,3,2,3]. Unused queue entries carry over into the next Go
                            ' To note.
                            If Full_GoTo_Section.Count = 0 Then
                                For cc = 1 To historyFullList.Item(ii - 1).par(2)
                                    For jjj = goto_startStep To goto_endStep
                                        ' A step's duration in minutes is par(1) + par(2)*256 of
                                        ' that program step. For example, par(1)=30 and par(2)=0
                                        ' give 30 min.
                                        Dim newinsert As PointInfo = New PointInfo(0, TimeSpan.Zero) With {
                                            .intensity = programFullList.Item(jjj - 1).par(0),
                                            .duration = TimeSpan.FromMinutes(programFullList.Item(jjj - 1).par(1) + programFullList.Item(jjj - 1).par(2) * 256)
                                            }

                                        Full_GoTo_Section.Add(newinsert)
                                    Next
                                Next

                            End If

' This loop hands out the remaining Go To time, held in remainGoToSpan, across the queued program
' steps. Case order matters, because Select Case takes the first match. An exact one-second
' remainder is dropped without adding a section. A shorter remainder emits a partial section. A
' longer one emits the whole head step and loops. An equal one emits the head step and stops. If
' the queue runs out while time remains, Item(0) throws and the outer Try reports it.
NextGoToStep:
                            Select Case remainGoToSpan
                                Case TimeSpan.FromSeconds(1)
                                    remainGoToSpan = TimeSpan.Zero
                                Case Is < Full_GoTo_Section.Item(0).duration
                                    new_section.duration = remainGoToSpan
                                    new_section.intensity = Full_GoTo_Section.Item(0).intensity
                                    new_section.DateTime_start = CurrentTimePoint

                                    new_section.DateTime_end = new_section.DateTime_start.Add(new_section.duration)
                                    SectionFullList.Add(new_section)
                                    HOLD_INT = Full_GoTo_Section.Item(0).intensity

                                    ' The unused part of the head step is inserted behind it
                                    ' before the head is removed, so the next Go To resumes
                                    ' mid-step. For example, with a 30 min head and 10 min
                                    ' remaining, a 10 min section is emitted and the head becomes
                                    ' 20 min.
                                    Dim newreduction As PointInfo = New PointInfo With {.intensity = Full_GoTo_Section.Item(0).intensity, .duration = Full_GoTo_Section.Item(0).duration - remainGoToSpan}
                                    Full_GoTo_Section.Insert(1, newreduction)

                                    Full_GoTo_Section.RemoveAt(0)
                                Case Is > Full_GoTo_Section.Item(0).duration
                                    new_section.duration = Full_GoTo_Section.Item(0).duration
                                    new_section.intensity = Full_GoTo_Section.Item(0).intensity
                                    new_section.DateTime_start = CurrentTimePoint
                                    new_section.DateTime_end = new_section.DateTime_start.Add(new_section.duration)
                                    SectionFullList.Add(new_section)
                                    ' For example, with 45 min remaining and a 30 min head, a 30
                                    ' min section is emitted, 15 min remains, and the loop runs
                                    ' again.
                                    remainGoToSpan = remainGoToSpan.Subtract(Full_GoTo_Section.Item(0).duration)
                                    HOLD_INT = Full_GoTo_Section.Item(0).intensity
                                    Full_GoTo_Section.RemoveAt(0)
                                    GoTo NextGoToStep

                                Case Is = Full_GoTo_Section.Item(0).duration
                                    new_section.duration = Full_GoTo_Section.Item(0).duration
                                    new_section.intensity = Full_GoTo_Section.Item(0).intensity
                                    new_section.DateTime_start = CurrentTimePoint
                                    new_section.DateTime_end = new_section.DateTime_start.Add(new_section.duration)
                                    SectionFullList.Add(new_section)
                                    HOLD_INT = Full_GoTo_Section.Item(0).intensity
                                    Full_GoTo_Section.RemoveAt(0)
                            End Select

                            ' The clock range covers the whole Go To time, followed by the repeat
                            ' count. startTime then moves forward by that time.
                            If flagDateFormat Then
                                endTime = startTime.AddSeconds(time_sec)
                                desUnit.period = startTime.ToString("HH:mm:ss") & "-" & endTime.ToString("HH:mm:ss") & "(x" & historyFullList.Item(ii - 1).par(2).ToString & ")"
                                startTime = endTime
                            Else
                                ' This text is set, but the grid row below shows the "Go To a->b"
                                ' label instead whenever the first step is non-zero.
                                desUnit.desc = historyFullList.Item(ii - 1).par(0).ToString + " -> " + historyFullList.Item(ii - 1).par(1).ToString
                                Dim secondstr As String = ""
                                If _newSpan.Seconds <> 0 Then
                                    secondstr = _newSpan.Seconds & " sec(s)"
                                End If
                                desUnit.period = Math.Floor(_newSpan.TotalMinutes).ToString & " min(s) " & secondstr & " ( x " & historyFullList.Item(ii - 1).par(2).ToString + " )"
                            End If

                        Case 3 '-hold
                            ' For a Hold note, the seconds are in par(2) to par(5), least
                            ' significant first. The intensity is the last one recorded in
                            ' HOLD_INT.
                            time_sec = historyFullList.Item(ii - 1).par(2) + historyFullList.Item(ii - 1).par(3) * 256 + historyFullList.Item(ii - 1).par(4) * 256 ^ 2 + historyFullList.Item(ii - 1).par(5) * 256 ^ 3
                            ActualElapsedTime = ActualElapsedTime + TimeSpan.FromSeconds(time_sec)
                            new_section.duration += TimeSpan.FromSeconds(time_sec)
                            new_section.intensity = HOLD_INT

                            new_section.DateTime_start = CurrentTimePoint
                            new_section.DateTime_end = new_section.DateTime_start.Add(new_section.duration)

                            SectionFullList.Add(new_section)
                            desUnit.desc = "Hold"

                            If flagDateFormat Then
                                endTime = startTime.Add(new_section.duration)
                                desUnit.period = startTime.ToString("HH:mm:ss") & "<->" & endTime.ToString("HH:mm:ss")
                                startTime = endTime
                            Else
                                Dim secondstr As String = ""
                                If new_section.duration.Seconds <> 0 Then
                                    secondstr = new_section.duration.Seconds & " sec(s)"
                                End If
                                desUnit.period = Math.Floor(new_section.duration.TotalMinutes).ToString & " min(s) " & secondstr
                            End If

                        Case 4 '-Pause
                            ' A Pause note uses the same byte layout as Hold. Its intensity is 0,
                            ' so the chart and the export drop to zero for this span.
                            time_sec = historyFullList.Item(ii - 1).par(2) + historyFullList.Item(ii - 1).par(3) * 256 + historyFullList.Item(ii - 1).par(4) * 256 ^ 2 + historyFullList.Item(ii - 1).par(5) * 256 ^ 3
                            ActualElapsedTime = ActualElapsedTime + TimeSpan.FromSeconds(time_sec)
                            new_section.duration += TimeSpan.FromSeconds(time_sec)
                            new_section.intensity = 0

                            new_section.DateTime_start = CurrentTimePoint
                            new_section.DateTime_end = new_section.DateTime_start.Add(new_section.duration)

                            SectionFullList.Add(new_section)
                            desUnit.desc = "Pause"

                            If flagDateFormat Then
                                endTime = startTime.Add(new_section.duration)
                                desUnit.period = startTime.ToString("HH:mm:ss") & "<->" & endTime.ToString("HH:mm:ss")
                                startTime = endTime
                            Else
                                Dim secondstr As String = ""
                                If new_section.duration.Seconds <> 0 Then
                                    secondstr = new_section.duration.Seconds & " sec(s)"
                                End If
                                desUnit.period = Math.Floor(new_section.duration.TotalMinutes).ToString & " min(s) " & secondstr

                            End If

                        ' Abort adds no section. In Date format it shows the end time of the last
                        ' timed note, which is endTime's default midnight if no timed note came
                        ' before it.
                        Case 5 '-Abort
                            desUnit.desc = "Abort"
                            desUnit.period = ""
                            If flagDateFormat Then
                                desUnit.period = endTime.ToString("HH:mm:ss")
                            Else
                                desUnit.period = ""
                            End If

                        ' Complete adds no section. Its Date-format time is taken the same way as
                        ' for Abort.
                        Case 6 '-Complete
                            desUnit.desc = "Complete"
                            If flagDateFormat Then
                                desUnit.period = endTime.ToString("HH:mm:ss")
                            Else
                                desUnit.period = ""
                            End If

                    End Select

                    ' Any eventID outside 1 to 6 adds no section, and its row reuses the text left
                    ' over from the previous note.
                    sectioncount += 1
                    ' goto_startStep is reset to 0 for each note and is set only by Go To events.
                    ' A row therefore gets the "Go To a->b" label only when that event's par(0) is
                    ' non-zero.
                    If goto_startStep = 0 Then
                        ' The two leading spaces indent the text inside the grid cells.
                        SectionInfoList.Add(New DataGridItem(sectioncount.ToString, desUnit.desc.Insert(0, "  "), desUnit.period.Insert(0, "  ")))
                    Else
                        gotoString = "Go To " + goto_startStep.ToString + "->" + goto_endStep.ToString
                        SectionInfoList.Add(New DataGridItem(sectioncount.ToString, gotoString.Insert(0, "  "), desUnit.period.Insert(0, "  ")))
                    End If

                Next

                '---------------------------
                TimeDisplayDaysValue.Content = ActualElapsedTime.Days
                TimeDisplayHrsValue.Content = ActualElapsedTime.Hours
                TimeDisplayMinsValue.Content = ActualElapsedTime.Minutes

                ' The invariant culture keeps the AM/PM marker and the month name the same on
                ' every system.
                StartTimeValueDisplay.Text = RT_StartTime.ToString("HH:mm:ss tt MMM dd,yyyy", CultureInfo.InvariantCulture)

            End If

            ' successfulRead reflects whether the grid, which is bound to SectionInfoList, has any
            ' rows.
            If HistoryInfoTable.Items.Count > 0 Then
                successfulRead = True
            Else
                successfulRead = False
            End If

        Catch ex As Exception
            ' Any failure, such as running out of queued Go To steps or a step number beyond
            ' programFullList, shows the exception text. The lists keep what was built up to that
            ' point.
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Export is allowed only when the grid has rows. Only the styles change.
    ''' </summary>
    Sub ActivateExport()
        Dim itemcount As Integer = HistoryInfoTable.Items.Count()
        If itemcount <> 0 Then
            ExportButton.SetResourceReference(StyleProperty, "FunctionButtonEnable")
            ExportButtonBorder.SetResourceReference(StyleProperty, "BorderEnable")
        Else
            ExportButton.SetResourceReference(StyleProperty, "FunctionButtonDisable")
            ExportButtonBorder.SetResourceReference(StyleProperty, "BorderDisable")
        End If
    End Sub


    ''' <summary>
    ''' Draws SectionFullList on an x axis measured in whole minutes. Each section covers
    ''' TimeSpanConvertToMinutes of its duration, and a section's start x equals the previous
    ''' section's end x, so an intensity change is drawn as a vertical jump. Labels are added one
    ''' per integer x position, in order.
    ''' </summary>
    Public Sub PlotToChart()
        Try
            If SectionInfoList.Count = 0 Then
                myLineChart.Visibility = Visibility.Hidden
            Else
                myLineChart.Visibility = Visibility.Visible

                If HST_TimeFormat.SelectedValue.ToString Is String.Empty Then
                    y_labelformat = "Minutes"
                Else
                    ' Any label style other than the three texts matched below adds no time
                    ' labels.
                    y_labelformat = HST_TimeFormat.SelectedValue.ToString
                End If

                myLineChart.Series.Clear()
                myLineChart.AxisX.Clear()
                myLineChart.AxisY.Clear()
                ListPoints.Clear()
                pointTimelabel.Clear()

                Dim x_step As Integer = 0
                Dim y_offset As Integer = 0
                dur_upper = 0
                dur_lower = 0

                ' x_step is 0, so this loop runs once and adds only the label for x=0. x_step and
                ' y_offset shift nothing.
                For xl = 0 To x_step
                    If xl = x_step Then
                        Select Case y_labelformat
                            Case "Minutes"
                                pointTimelabel.Add("0".PadLeft(8, " "))
                            Case "Hours / Minutes / Seconds"
                                pointTimelabel.Add("0:00:00".PadLeft(16, " "))
                            Case "Date"
                                pointTimelabel.Add(RT_StartTime.ToString("MMM dd,yyyy / HH:mm:ss", CultureInfo.InvariantCulture).PadLeft(14, " "))

                        End Select
                    Else
                        pointTimelabel.Add("")
                    End If
                Next
                ' The line always starts at (0, 0).
                ListPoints.Add(New LiveCharts.Defaults.ObservablePoint With {.X = 0 + x_step, .Y = 0})

                Dim previousValue As Integer = 0
                CompleteNodeElapsedTime = TimeSpan.Zero
                CompleteNodeElapsedTimeInt = 0
                '---------------------------------------

                For ii = 0 To SectionFullList.Count - 1
                    dur_lower = dur_upper
                    ' Sections of 90 s and then 60 s span x 0..2 and 2..3, because 90 s rounds up
                    ' to 2 minutes.
                    dur_upper = dur_lower + TimeSpanConvertToMinutes(SectionFullList.Item(ii).duration)

                    ' history time add
                    CompleteNodeElapsedTime += SectionFullList.Item(ii).duration
                    CompleteNodeElapsedTimeInt = CompleteNodeElapsedTimeInt + (dur_upper - dur_lower)

                    ' The start x adds a point only, the end x adds a point and a label, and each
                    ' x in between adds a blank label. Together with the label for 0, there is
                    ' exactly one label for every integer x up to the last end. A zero-minute
                    ' section matches the start case only, so it adds no label.
                    For x_index = dur_lower To dur_upper
                        Select Case x_index
                            Case dur_lower
                                ' A point at the start is added only when the intensity changes,
                                ' so equal neighbours form one flat run.
                                If SectionFullList.Item(ii).intensity <> previousValue Then
                                    ListPoints.Add(New LiveCharts.Defaults.ObservablePoint With {.X = dur_lower + x_step, .Y = SectionFullList.Item(ii).intensity + y_offset})
                                End If
                            Case dur_upper
                                ListPoints.Add(New LiveCharts.Defaults.ObservablePoint With {.X = dur_upper + x_step, .Y = SectionFullList.Item(ii).intensity + y_offset})
                                Select Case y_labelformat
                                    Case "Minutes"
                                        ' The label shows the real elapsed minutes to one decimal,
                                        ' while the position uses rounded-up minutes. After 90 s,
                                        ' the point at x=2 is labelled "1.5".
                                        pointTimelabel.Add(Math.Round(CompleteNodeElapsedTime.TotalMinutes, 1).ToString.PadLeft(16, " "))
                                    Case "Hours / Minutes / Seconds"
                                        pointTimelabel.Add((Math.Floor(CompleteNodeElapsedTime.TotalHours).ToString + ":" + CompleteNodeElapsedTime.ToString("mm\:ss")).PadLeft(16, " "))
                                    Case "Date"
                                        ' Only the last label carries the full date. The others
                                        ' show only the clock time.
                                        If ii = SectionFullList.Count - 1 Then
                                            pointTimelabel.Add(RT_StartTime.Add(CompleteNodeElapsedTime).ToString("MMM dd,yyyy / HH:mm:ss", CultureInfo.InvariantCulture).PadLeft(16, " "))
                                        Else
                                            pointTimelabel.Add(RT_StartTime.Add(CompleteNodeElapsedTime).ToString("HH:mm:ss").PadLeft(16, " "))
                                        End If

                                End Select

                            Case Else
                                pointTimelabel.Add("")
                        End Select

                    Next

                    ' If the last section ends above zero, one more point at the same x brings the
                    ' line down to 0.
                    If ii = SectionFullList.Count - 1 Then
                        If SectionFullList.Item(ii).intensity <> 0 Then
                            ListPoints.Add(New LiveCharts.Defaults.ObservablePoint With {.X = dur_upper + x_step, .Y = 0})
                        End If
                    End If
                    previousValue = SectionFullList.Item(ii).intensity

                Next

                '-----------------------------------------------------------------------------------------------
                Dim myList As LiveCharts.Wpf.LineSeries = New LiveCharts.Wpf.LineSeries With {.Values = ListPoints, .StrokeThickness = 2, .LineSmoothness = 0}
                myList.Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 255, 255, 255))
                myList.Stroke = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 61, 39, 138))
                ' No point markers are drawn, only the line.
                myList.PointGeometry = DefaultGeometries.None

                myLineChart.Series.Add(myList)

                ' The y axis runs from 0 to 102, so a 100% line is not clipped. Labels get a "%"
                ' suffix.
                Dim yAxe As Wpf.Axis = New Wpf.Axis With {.MaxValue = 100 + y_offset + 2, .MinValue = 0,
                .Foreground = System.Windows.Media.Brushes.Black, .Title = "Intensity" & vbCrLf, .FontSize = labelfontsize}
                yAxe.Separator = New LiveCharts.Wpf.Separator With {
                .Step = Y_step
                }
                yAxe.LabelFormatter = Function(val) val & "%"
                yAxe.FontFamily = New System.Windows.Media.FontFamily("Arial")
                myLineChart.AxisY.Add(yAxe)

                ' The maximum equals the last dur_upper, because CompleteNodeElapsedTimeInt adds
                ' up each section's span in minutes. A step of 1 gives each integer x its label
                ' from pointTimelabel.
                Dim xAxe As Wpf.Axis = New Wpf.Axis With {.MaxValue = CompleteNodeElapsedTimeInt,
                .MinValue = 0,
                .Foreground = System.Windows.Media.Brushes.Black,
                .Title = xAxis_Title
                }
                xAxe.LabelsRotation = 120
                xAxe.Separator = New LiveCharts.Wpf.Separator With {
                .Step = 1
                }
                '###########################################
                xAxe.Labels = pointTimelabel
                myLineChart.AxisX.Add(xAxe)

                ' Hides the vertical separator lines.
                myLineChart.AxisX(0).Separator.StrokeThickness = 0

                '###########################################
                myLineChart.DisableAnimations = True
                myLineChart.Hoverable = False
                myLineChart.DataTooltip = Nothing
                '###########################################
                myLineChart.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            ' Any failure while building the chart shows the exception text.
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A partial minute counts as an extra minute: 61 s and 100 s give 2, and 120 s gives 2. Only
    ''' the seconds component is checked.
    ''' </summary>
    Private Function TimeSpanConvertToMinutes(ts As TimeSpan)
        Dim rst As Integer = 0
        If ts.Seconds = 0 Then
            rst = CInt(ts.TotalMinutes)
        Else
            ' Floor plus one rounds any partial minute up. ts.Seconds ignores milliseconds, and
            ' these durations are whole seconds.
            rst = CInt(Math.Floor(ts.TotalMinutes) + 1)
        End If
        Return rst
    End Function

    ''' <summary>
    ''' Builds one line per note as "Event:ee/hh/nn Par:" followed by each par value padded to three
    ''' digits and ending in "-". For example, eventID 3 is shown as "03".
    ''' </summary>
    Private Sub PrintHistoryFullList(ByRef hlist As List(Of HST_NOTE))
        Dim msg As String = ""
        Dim bytes As String = ""

        For Each hnote As HST_NOTE In hlist
            bytes = ""
            For Each pvalue As Integer In hnote.par
                bytes += pvalue.ToString.PadLeft(3, "0") + "-"
            Next
            msg = msg + "Event:" + hnote.eventID.ToString.PadLeft(2, "0") + "/" + hnote.h_id.ToString.PadLeft(2, "0") + "/" + hnote.n_id.ToString.PadLeft(2, "0") + " Par:" + bytes + vbCrLf
        Next
        MsgBox(msg)
    End Sub

    ''' <summary>
    ''' Writes two rows per section of SectionFullList, one at its start and one at its end, each
    ''' paired with its intensity. This gives the same stepped shape as the chart, without a header
    ''' row.
    ''' </summary>
    Private Sub ExportButtonClick(sender As Object, e As RoutedEventArgs) Handles ExportButton.Click
        Dim filter As String = Nothing
        Dim path As String = Nothing
        Dim defaultFilename As String = String.Empty

        ' The default file name is the selected history name plus the chosen extension.
        Select Case FormatList_Export.Text
            Case ".CSV"
                defaultFilename = HST_NameList.Text + ".csv"
                filter = "CSV File (*.csv)|*.csv"
            Case ".TXT"
                defaultFilename = HST_NameList.Text + ".txt"
                filter = "TXT File (*.txt)|*.txt"
        End Select

        Dim saveFileDialog1 As New SaveFileDialog()
        saveFileDialog1.FileName = defaultFilename

        saveFileDialog1.Filter = filter
        saveFileDialog1.FilterIndex = 1
        saveFileDialog1.RestoreDirectory = True

        ' ShowDialog returns a nullable Boolean, and only an explicit OK equals True. Cancel
        ' leaves without writing anything.
        If saveFileDialog1.ShowDialog() = True Then
            path = saveFileDialog1.FileName
        Else
            Exit Sub
        End If

        Dim split_Delimiter As String = Nothing
        ' The delimiter is chosen apart from the extension, so a .csv file can be tab-separated.
        Select Case DelimiterBox.Text
            Case "Comma"
                split_Delimiter = ","
            Case "Tab"
                split_Delimiter = vbTab
        End Select

        Dim output_TimeFormat As String = HST_TimeFormat.Text
        Dim output_IntensityTitle As String = "Intensity(%)"
        Dim output_TimeTitle As String = "Duration(" + output_TimeFormat + ")"
        '------------------------------
        Dim currentElapsedTime As TimeSpan = TimeSpan.Zero
        Dim accumElapsedTime As TimeSpan = TimeSpan.Zero

        Dim accumHistoryTime As DateTime = RT_StartTime
        Dim accumHistoryTimeMonthDate As DateTime = RT_StartTime
        Dim accumHistoryTimeSpan As TimeSpan = TimeSpan.Zero

        Dim flagDateFormat As Boolean = False
        Dim PointOutputList As New List(Of OutputPoint)

        ' Minutes example: sections of 10 min at 50 and then 5 min at 0 give the rows 0,50 then
        ' 10,50 then 10,0 then 15,0.
        For Each listitem As SectionInfo In SectionFullList
            currentElapsedTime = accumElapsedTime
            accumElapsedTime += listitem.duration

            accumHistoryTimeMonthDate = accumHistoryTime.Add(listitem.duration)

            Select Case output_TimeFormat
                Case "Minutes"
                    ' Math.Round rounds halves to the nearest even number, so 2.5 min becomes "2".
                    PointOutputList.Add(New OutputPoint With {.intensity = listitem.intensity, .marker = Math.Round(currentElapsedTime.TotalMinutes).ToString})
                    PointOutputList.Add(New OutputPoint With {.intensity = listitem.intensity, .marker = Math.Round(accumElapsedTime.TotalMinutes).ToString})

                Case "Hours / Minutes / Seconds"
                    ' Whole days are folded into the hours, so 1 day 2 h 3 min 4 s becomes
                    ' "26:03:04".
                    PointOutputList.Add(New OutputPoint With {.intensity = listitem.intensity, .marker = (currentElapsedTime.Days * 24 + currentElapsedTime.Hours).ToString + ":" + currentElapsedTime.ToString("mm\:ss")})
                    PointOutputList.Add(New OutputPoint With {.intensity = listitem.intensity, .marker = (accumElapsedTime.Days * 24 + accumElapsedTime.Hours).ToString + ":" + accumElapsedTime.ToString("mm\:ss")})

                Case "Date"
                    ' Absolute clock times, starting at RT_StartTime and moved forward by each
                    ' section's duration.
                    PointOutputList.Add(New OutputPoint With {.intensity = listitem.intensity, .marker = accumHistoryTime.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)})
                    PointOutputList.Add(New OutputPoint With {.intensity = listitem.intensity, .marker = accumHistoryTimeMonthDate.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)})

            End Select
            accumHistoryTime = accumHistoryTimeMonthDate

        Next

        Dim builder As New StringBuilder()
        For index As Integer = 0 To PointOutputList.Count - 1
            ' Each line is the marker, the delimiter and then the intensity.
            builder.AppendLine(PointOutputList(index).marker + split_Delimiter & PointOutputList(index).intensity)
        Next

        ' Overwrites any existing file at the chosen path.
        File.WriteAllText(path, builder.ToString)
        MessageBox.Show("The history details have been saved successfully.", "Lordavia PR Tool", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

End Class
