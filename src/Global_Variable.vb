''' <summary>
''' Holds the program-wide shared state as public module fields. Other code reads and writes them
''' directly instead of passing values between forms or threads. For a firmware upgrade, the image
''' arrays, StartAddress and the block sizes are read by the update worker. That worker writes the
''' packet counts, the tick counters, ErrorRecord, IsUpdateSuccess and IsUpdateFinish, and these
''' stay readable after the worker ends. IsInternetAvailable is the only method and depends on none
''' of the fields.
''' </summary>
Module Global_Variable
    Public FW_Tool_Builtin_Version As Double = 1.0
    Public FW_Server As Double = 0.0
    Public FW_ServerDate As DateTime
    Public FW_Local As Double = 0.0
    Public FW_Tool As Double = 0.0

    ''' <summary>
    ''' The single HID_Device instance; the upgrade worker opens it and issues every upgrade command
    ''' through it.
    ''' </summary>
    Public hidController As New HID_Device()
    Public programInfoList As New List(Of PG_INFO)()
    Public programFullList As New List(Of PG_STEP)()
    Public historyInfoList As New List(Of HST_INFO)()
    Public historyFullList As New List(Of HST_NOTE)()
    Public SectionFullList As New List(Of SectionInfo)()
    Public pointTimelabel As New List(Of String)()

    Public dur_lower As Integer = 0
    Public dur_upper As Integer = 0
    Public labelfontsize As Integer = 12


    Public tableIndex As Integer = 0
    Public sectionNum As Integer = 0
    Public PresetNameList As New List(Of String)
    Public mod10record As Integer = 0
    Public steps_10_count As Integer = 0
    Public y_labelformat As String = String.Empty
    Public fontname As String = "Consolas"


    Public Y_step As Integer = 25
    Public X_step As Integer = 1
    Public formCloseFlag As Boolean = False
    Public clickLoadOnce As Boolean = False
    Public clickUpdateOnce As Boolean = False
    Public checkDeviceThreadPause As Boolean = False

    Public preset1_name As String = "100% 467nm 3days"
    ''
    '' Firmware Info Field
    ''
    Public percentDisplay As String = String.Empty
    Public Ver_Local As String = String.Empty
    Public Ver_Latest As String = String.Empty


    Public updateProcessText = String.Empty

    Public Version_WebLink As String = "http://fota-server.example/check_fota.php?action=new&production=controller&p_type=PR"
    Public File_imgPreLink As String = "http://fota-server.example/FOTA/firmware/Controller/Q/Img_V"
    Public File_imgWebLink As String = String.Empty
    Public File_imgWebLink_Uri As Uri
    Public File_FWPreLink As String = "http://fota-server.example/FOTA/firmware/Controller/Q/FW_V"
    Public File_FWWebLink As String = String.Empty
    Public File_FWWebLink_Uri As Uri
    Public LatestFilePackageLink As String = "https://www.lamp-maker.example/products/accessories_SpectralControllerX.php"

    Public online_FW_Version As String = String.Empty
    Public online_FW_Time As String = String.Empty
    Public local_FW_Version As String = String.Empty
    Public Release_Version As String = "V1.0"
    Public tempPath As String = System.IO.Path.GetTempPath()
    Public File_imgLocalPath = String.Empty
    Public File_fwLocalPath = String.Empty
    Public imgTotalByte As Long = 0
    Public FWTotalByte As Long = 0
    Public updateSuccessFlag As Boolean = False
    Public InternetConnectionFlag As Boolean = False

    Public StartTime As New DateTime(2022, 8, 8, 9, 9, 9)
    Public ShiftTime As DateTime

    ''
    '' Firmware Update Field
    ''
    Public StartAddress As Integer = (1024 * 16)
    ''' <summary>
    ''' Last byte of a 512 KiB space: 1024 * 512 - 1 = 524287.
    ''' </summary>
    Public EndAddress As Integer = (1024 * 512) - 1
    ''' <summary>
    ''' Written by the upgrade worker for each image: total = ceiling(bytes / block size), and the
    ''' mod field is the remainder, or 0 when the size divides exactly.
    ''' </summary>
    Public totalPacketNum_FW As Integer = 0
    Public modPacketNum_FW As Integer = 0
    Public totalPacketNum_PICTURE As Integer = 0
    Public modPacketNum_PICTURE As Integer = 0
    Public BinaryDataFW As Byte()
    Public BinaryDataPICTURE As Byte()
    ''' <summary>
    ''' Payload bytes per firmware packet (55) and per picture packet (53). A final short packet is
    ''' padded to this size with 0xFF.
    ''' </summary>
    Public Const FW_BLOCK_SIZE As Integer = 55
    Public Const PICTURE_BLOCK_SIZE As Integer = 53
    Public tempBuffer_IMG As Byte()
    Public tempBuffer_FW As Byte()

    ''' <summary>
    ''' Scratch state for the packet loops; the worker reassigns it before each image.
    ''' </summary>
    Public BLOCK_SIZE As Integer = 0
    Public remainBytesNum As Integer = 0
    Public seqNo As Integer = 0

    Public currentProgress As Integer = 0
    Public dl_PICTURE_flag As Boolean = False
    Public dl_FW_flag As Boolean = False

    Public UpgradeCompleteFlag As Boolean = False
    Public WaitingExitFlag As Boolean = False
    ''' <summary>
    ''' Progress counters: totaltick = firmware packets + picture packets, and currenttick rises by
    ''' one per packet the device accepts.
    ''' </summary>
    Public totaltick As Long = 0
    Public currenttick As Long = 0


    ''
    '' Runtime Field
    ''
    Public ProcessTick As Integer = 0
    Public ListPoints As New LiveCharts.ChartValues(Of LiveCharts.Defaults.ObservablePoint)
    Public TTE_days As Integer = 0
    Public TTE_hrs As Integer = 0
    Public TTE_mins As Integer = 0
    Public totalNo_DGV As Integer = 0

    Public HOLD_INT As Integer


    ''
    '' Form Switch Field
    ''
    Public FirmwareActionSet As Integer = 0
    ''
    '' Accessory Form Field
    ''
    Public OfficialWebsiteLink As String = "http://www.lamp-maker.example/science/resources.php"
    Public GuideCloseFlag As Boolean = False
    Public Btn_fwUpdate_Enable As Boolean = False
    Public Btn_Load_Enable As Boolean = False
    Public Btn_Export_Enable As Boolean = False

    ''
    '' Chart Field
    ''
    Public xAxis_Title As String = Nothing
    Public sw1 As Stopwatch = New Stopwatch()
    Public RT_StartTime As DateTime
    Public CurrentTimePoint As DateTime
    ''' <summary>
    ''' File names sent to the device together with each image's length in the info-write step.
    ''' </summary>
    Public tempFW_Name = "FW_V0.9.8.bin"
    Public tempPICTURE_Name = "Picture_V0.9.8.bin"
    Public IsFirmwareUpdateFinish As Boolean
    Public RT_NewTime As DateTime
    Public firstInitial As Boolean
    Public readVersionOnce As Boolean
    Public target_pid As Integer = 0
    Public CompleteNodeElapsedTime As TimeSpan
    Public CompleteNodeElapsedTimeInt As Integer
    Public Full_GoTo_Section As New List(Of PointInfo)
    Public hiddenCount As Integer = 0
    Public StateColorPurple = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(255, 61, 39, 138))
    Public StateColorRed = Windows.Media.Brushes.Red
    Public StateColorGray = Windows.Media.Brushes.LightGray
    Public _timer As Windows.Threading.DispatcherTimer
    Public _CountDownTimer As Windows.Threading.DispatcherTimer

    ''
    '' read csv file
    ''
    Public successReadHistoryList As Boolean = False

    Public formFullHeight As Integer
    Public formFullWidth As Integer
    Public FormWidthSmall As Integer
    Public FormWidthFull As Integer

    Public timeformatcounter As Integer = 0
    Public fakeseconds As Integer = 20
    Public successfulRead As Boolean = False
    Public gotoTotalTS As TimeSpan
    Public ActualElapsedTime As TimeSpan = TimeSpan.Zero

    ''' <summary>
    ''' Written by the upgrade worker: ErrorRecord names the step that failed, or holds the
    ''' exception text. The two flags hold the outcome after the worker ends.
    ''' </summary>
    Public ErrorRecord As String = ""
    Public IsUpdateSuccess As Boolean
    Public IsUpdateFinish As Boolean

    ''' <summary>
    ''' Sends an ICMP ping through My.Computer.Network.Ping and blocks the caller until it answers
    ''' or times out. Any exception, such as no network or failed name resolution, yields False.
    ''' </summary>
    Public Function IsInternetAvailable() As Boolean
        Try
            Return My.Computer.Network.Ping("www.google.com")
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
