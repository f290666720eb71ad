Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Finds the controller among HID interfaces by its hardware ID, opens it, and runs one request and
''' reply exchange per command through the shared OUTBuffer and INBuffer. Any Integer stored into a
''' buffer byte (id, mode, seq, DayOfWork) must lie in 0..255, otherwise the conversion throws
''' OverflowException.
''' </summary>
Public Class HID_Device
    Public DeviceID_PRController As String = "Vid_c251&Pid_2201"
    ''' <summary>
    ''' These are combined so that only devices present now, listed by interface class, are
    ''' enumerated.
    ''' </summary>
    Public Const DIGCF_PRESENT As UInt32 = &H2
    Public Const DIGCF_DEVICEINTERFACE As UInt32 = &H10
    Public Const FILE_ATTRIBUTE_NORMAL As Int16 = &H80
    Public Const INVALID_HANDLE_VALUE As Int16 = -1
    ''' <summary>
    ''' The UI suffix is required. &amp;H80000000 on its own is a negative Integer literal and
    ''' cannot initialise a UInt32 constant.
    ''' </summary>
    Public Const GENERIC_READ As UInt32 = &H80000000UI
    Public Const GENERIC_WRITE As UInt32 = &H40000000
    Public Const CREATE_NEW As UInt32 = 1
    Public Const CREATE_ALWAYS As UInt32 = 2
    Public Const OPEN_EXISTING As UInt32 = 3
    ' Share Mode
    Public Const FILE_SHARE_READ As UInt32 = &H1
    Public Const FILE_SHARE_WRITE As UInt32 = &H2
    ' WM_DEVICECHANGE builds
    Public Const WM_DEVICECHANGE As UInt32 = &H219
    Public Const DBT_DEVICEARRIVAL As UInt32 = &H8000
    Public Const DBT_DEVICEREMOVEPENDING As UInt32 = &H8003
    Public Const DBT_DEVICEREMOVECOMPLETE As UInt32 = &H8004
    Public Const DBT_CONFIGCHANGED As UInt32 = &H18
    Public Const DBT_DEVTYP_DEVICEINTERFACE As UInt32 = &H5
    Public Const DEVICE_NOTIFY_WINDOW_HANDLE As UInt32 = &H0
    Public Const ERROR_SUCCESS As UInt32 = &H0
    Public Const ERROR_NO_MORE_ITEMS As UInt32 = &H103
    Public Const SPDRP_HARDWAREID As UInt32 = &H1             ' Registry Property

    ' USB structures
    Public Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As UInt32
        Public InterfaceClassGuid As Guid
        Public Flags As UInt32
        Public Reserved As IntPtr
    End Structure
    Public Structure DEV_BROADCAST_DEVICEINTERFACE
        Public dbcc_size As UInt32
        Public dbcc_devicetype As UInt32
        Public dbcc_reserved As UInt32
        Public dbcc_classguid As Guid
        Public dbcc_name As Char()
    End Structure
    Public Structure SP_DEVINFO_DATA
        Public cbSize As UInt32
        Public ClassGuid As Guid
        Public DevInst As UInt32
        Public Reserved As IntPtr
    End Structure
    Public Structure SP_DEVICE_INTERFACE_DETAIL_DATA
        Public cbSize As UInt32
        Public DevicePath As Char()
    End Structure

    ''' <summary>
    ''' This is the HID device interface class GUID, so only HID interfaces are enumerated.
    ''' </summary>
    Private InterfaceClassGuid As Guid = New Guid("4D1E55B2-F16F-11CF-88CB-001111000030")
    Private AttachedState As Boolean = False
    Private AttachedButBroken As Boolean = False
    Private OpenState As Boolean = False
    Private DetailedInterfaceDataStructure As New SP_DEVICE_INTERFACE_DETAIL_DATA
    Public ReadHandleToUSBDevice As SafeFileHandle
    Public WriteHandleToUSBDevice As SafeFileHandle
    Private DevicePath As String
    Public ErrorStatusWrite As Int32
    Public ErrorStatusRead As Int32
    ''' <summary>
    ''' Indexes 0..64 give 65 bytes: the report-ID byte, always 0 here, plus a 64-byte report. Every
    ''' frame has the start code 0xA9 at 1, the length at 2, the controller id at 3, 0 at 4 and the
    ''' command at 5. The payload starts at 6, the checksum sits at length + 2, the end code 0x5C at
    ''' length + 3, and 0xFF pads the rest to 64.
    ''' </summary>
    Public OUTBuffer(64) As Byte
    ''' <summary>
    ''' Replies use the same layout, with a status at index 3 where 0 means success. Both buffers
    ''' are shared by every command, so commands must not run concurrently.
    ''' </summary>
    Public INBuffer(64) As Byte
    Private CRC_FW_byMCU As String
    Private CRC_FW_byPC As String
    Private CRC_PICTURE_byMCU As String
    Private CRC_PICTURE_byPC As String

    Public Enum Command
        READ_MODEL_NAME = &H20
        READ_FW_VERSION = &H8
        WRITE_FW_IMAGE_INFORMATION = &HE0
        READ_FW_IMAGE_INFORMATION = &HE1
        ERASE_FW_IMAGE = &HE2
        PROGRAM_FW_IMAGE = &HE3
        GET_FW_IMAGE_CRC = &HE4
        SIGN_FLASH = &HE5
        WRITE_PICTURE_INFORMATION = &HEA
        READ_PICTURE_INFORMATION = &HEB
        ERASE_PICTURE_IMAGE = &HEC
        PROGRAM_PICTURE = &HED
        GET_PICTURE_CRC = &HEE
        ENTER_UPGRADE_MODE = &HEF
        READ_PG_TOTAL = &HD0
        READ_PG_INFO = &HD1
        READ_PG_STEP = &HD2
        READ_HST_TOTAL = &HD8
        READ_HST_INFO = &HD9
        READ_HST_NOTE = &HDA
        WRITE_RTC = &H6E
        READ_RTC = &H6D
    End Enum


#Region "DeviceManagement"

    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetClassDevs", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function SetupDiGetClassDevs(ByRef ClassGuid As System.Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As UInt32) As IntPtr
    End Function
    <DllImport("setupapi.dll", EntryPoint:="SetupDiEnumDeviceInterfaces", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As System.Guid, ByVal MemberIndex As UInt32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function
    <DllImport("setupapi.dll", EntryPoint:="SetupDiDestroyDeviceInfoList", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function
    <DllImport("setupapi.dll", EntryPoint:="SetupDiEnumDeviceInfo", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function SetupDiEnumDeviceInfo(ByVal DeviceInfoSet As IntPtr, ByVal MemberIndex As UInt32, ByRef DeviceInterfaceData As SP_DEVINFO_DATA) As Boolean
    End Function
    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetDeviceRegistryProperty", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function SetupDiGetDeviceRegistryProperty(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInfoData As SP_DEVINFO_DATA, ByVal dwProperty As UInt32, ByRef PropertyRegDataType As UInt32, ByVal PropertyBuffer As IntPtr, ByVal PropertyBufferSize As UInt32, ByRef RequiredSize As UInt32) As Boolean
    End Function

    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetDeviceInterfaceDetail", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As UInt32, ByRef RequiredSize As UInt32, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' This is a second declaration of the same entry point, taking RequiredSize as an IntPtr so
    ''' IntPtr.Zero can be passed once the size is known.
    ''' </summary>
    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetDeviceInterfaceDetail", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As UInt32, ByVal RequiredSize As IntPtr, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="RegisterDeviceNotification", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As UInt32) As IntPtr
    End Function
    <DllImport("kernel32.dll", EntryPoint:="CreateFile", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function CreateFile(ByVal FileName As String, ByVal dwDesiredAccess As UInt32, ByVal dwShareMode As UInt32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As UInt32, ByVal dwFlagsAndAttributes As UInt32, ByVal hTemplateFile As IntPtr) As SafeFileHandle
    End Function
    <DllImport("kernel32.dll", EntryPoint:="WriteFile", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function WriteFile(ByVal hFile As SafeFileHandle, ByVal Buffer() As Byte, ByVal nNumberOfBytesToWrite As UInt32, ByRef lpNumberOfBytesWritten As UInt32, ByVal lpOverlapped As IntPtr) As Boolean
    End Function
    <DllImport("kernel32.dll", EntryPoint:="ReadFile", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function ReadFile(ByVal hFile As SafeFileHandle, ByVal lpBuffer As IntPtr, ByVal nNumberOfBytesToWrite As UInt32, ByRef lpNumberOfBytesRead As UInt32, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Walks the present HID interfaces in order and stores the path of the first one whose
    ''' hardware ID contains DeviceID_PRController. Returns False when the enumeration call fails at
    ''' the end of the list, when fetching the path fails, or on any exception. OpenDevice relies on
    ''' the DevicePath set here.
    ''' </summary>
    Public Function CheckIfPresentAndGetUSBDevicePath() As Boolean
        Try
            ' Value to receive the result of SetupDiGetClassDevs.
            Dim DeviceInfoSet As IntPtr = IntPtr.Zero
            ' The following structure holds information about the device. 
            Dim DeviceInterfaceData As New SP_DEVICE_INTERFACE_DATA
            ' Make a new structure for use with SetupDiGetDeviceInterfaceDetail. 
            Dim detailedInterfaceData As New SP_DEVICE_INTERFACE_DETAIL_DATA
            ' Device information returned from SetupDiGetDeviceInterfaceDetail. 
            Dim DeviceInfoData As New SP_DEVINFO_DATA
            ' Sets the required size of the buffer for SetupDiGetDeviceInterfaceDetail.
            Dim RequiredSize As UInt32 = 0
            ' Index (not needed for this class? but supplied).
            Dim MemberIndex As UInt32 = 0
            '   Temp value
            Dim ErrorCode As UInt32 = 0
            ' Used in getting the HardwareID string.
            Dim RegType As UInt32 = 0
            Dim RequiredSizeHardwareID As UInt32 = 0
            Dim ReturnedSizeHardwareID As UInt32 = 0
            Dim HardwareID_Buffer As IntPtr = IntPtr.Zero
            Dim HardwareKeywordFound As Boolean = False
            ' Looping counter for the emergency escape
            Dim LoopingCounter As UInt32 = 0
            Dim SearchString As String = String.Empty
            SearchString = Me.DeviceID_PRController

            ' 1st step is to get information for all the devices.
            DeviceInfoSet = SetupDiGetClassDevs(Me.InterfaceClassGuid, IntPtr.Zero, IntPtr.Zero, (DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE))
            ' Make sure call was successful.
            If (DeviceInfoSet <> IntPtr.Zero) Then
                'Start to search for the device we want. Loop for each device.
                Do
                    ' The cbSize element is the size of the structure--not the size of the buffer. The size is 28 bytes for 32-bit code and 32 bits for 64-bit code. 
                    DeviceInterfaceData.cbSize = CType(Marshal.SizeOf(DeviceInterfaceData), UInt32)

                    'Gets information about a device in the list identified by DeviceInfoSet.
                    If SetupDiEnumDeviceInterfaces(DeviceInfoSet, IntPtr.Zero, InterfaceClassGuid, MemberIndex, DeviceInterfaceData) Then

                        'Get last error for logging purposes
                        ErrorCode = CType(Marshal.GetLastWin32Error, UInt32)
                        'Continue if call was successful.
                        If (ErrorCode = ERROR_NO_MORE_ITEMS) Then
                            SetupDiDestroyDeviceInfoList(DeviceInfoSet)
                            Return False
                        Else
                            ' Call was successful so continue. The 1st SetupDiGetDeviceInterfaceDetail call gets the required buffer size. Call SetupDiGetDeviceInterfaceDetail the 1st time to     
                            ' get the size of the structure. Details aren't needed. We get the HardwareID for the device to know if this is the device we want.
                            DeviceInfoData.cbSize = CType(Marshal.SizeOf(DeviceInfoData), UInt32)

                            ' Get information about the device.
                            SetupDiEnumDeviceInfo(DeviceInfoSet, MemberIndex, DeviceInfoData)

                            ' Get the RequiredSize and RegType for the next call.
                            SetupDiGetDeviceRegistryProperty(DeviceInfoSet, DeviceInfoData, SPDRP_HARDWAREID, _
                              RegType, IntPtr.Zero, 0, RequiredSizeHardwareID)

                            ' Allocate a buffer for the HardwareID.
                            HardwareID_Buffer = Marshal.AllocHGlobal(CType(RequiredSizeHardwareID, IntPtr))

                            ' Retrieve the Hardware ID.
                            SetupDiGetDeviceRegistryProperty(DeviceInfoSet, DeviceInfoData, SPDRP_HARDWAREID, _
                              RegType, HardwareID_Buffer, RequiredSizeHardwareID, ReturnedSizeHardwareID)

                            ' Check the API result. If false, get the error code and display it.
                            ErrorCode = CType(Marshal.GetLastWin32Error(), UInt32)

                            'Decode the HardwareID to a string and make all characters lower case.
                            Dim HardwareID_String As String = Marshal.PtrToStringUni(HardwareID_Buffer)

                            ' deallocate unmanaged buffer for HardwareID.
                            Marshal.FreeHGlobal(HardwareID_Buffer)

                            'Check for keyword in the Hardware ID string. If found get the Device Path.
                            HardwareID_String = HardwareID_String.ToLowerInvariant
                            SearchString = SearchString.ToLowerInvariant()

                            ' Only the first entry of the multi-string hardware ID list is
                            ' compared, because PtrToStringUni stops at the first zero. The test
                            ' is a case-insensitive substring match, so any ID that contains the
                            ' search text matches.
                            HardwareKeywordFound = HardwareID_String.Contains(SearchString)
                            ' If the device matches the keyword then it's the one wanted, so get it's device path.
                            If (HardwareKeywordFound) Then
                                ' The cbSize set here is replaced by 6, or by 8 in a 64-bit
                                ' process, before use. The next call passes no buffer and only
                                ' reports RequiredSize, so its failure result is ignored.
                                detailedInterfaceData.cbSize = CType(Marshal.SizeOf(detailedInterfaceData), UInt32)

                                'get length needed to read for 2nd GetinterfaceDetails
                                SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, DeviceInterfaceData, IntPtr.Zero, 0, RequiredSize, IntPtr.Zero)

                                'Now have length so get the device path.
                                'Allocate memory for the 2nd call...
                                Dim idd As IntPtr = IntPtr.Zero
                                ' RequiredSize covers the 4-byte cbSize field followed by the
                                ' zero-terminated Unicode path, and the path is read from 4 bytes
                                ' into this buffer. The later call passes IntPtr.Zero for its size
                                ' argument, which selects the overload declared with an IntPtr.
                                idd = Marshal.AllocHGlobal(CType(RequiredSize, IntPtr))

                                'Check your machine - cbSize may be 5 AKA 4 + sizeof(TCHAR).You may need to hardcode it to 6 for WinXP machines, or 8 for x64. Regardless of OS, (char *) pointers are aligned on 4-byte boundaries in x32 apps and 8-byte boundaries in x64 apps, so cbSize might need to be 6 or 8, even in WinXP.
                                detailedInterfaceData.cbSize = If(IntPtr.Size = 8, 8, 6)

                                ' Copy the detailedInterfaceData structure to unmanaged memory.( Includes the DevicePath)
                                Marshal.StructureToPtr(detailedInterfaceData, idd, False)

                                'Now call it for the DevicePath
                                If (SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, DeviceInterfaceData, idd, RequiredSize, IntPtr.Zero, IntPtr.Zero)) Then

                                    'Need to increment by 4 (size of a handle), skipping the casting to various string formats now.
                                    Dim pDevicePath As IntPtr = IntPtr.Add(idd, 4)
                                    'Now convert the buffer into a settable string we can use.
                                    DevicePath = Marshal.PtrToStringUni(pDevicePath)

                                    ' call completed so deallocate all allocated memory at the end of this method.
                                    SetupDiDestroyDeviceInfoList(DeviceInfoSet)
                                    Marshal.FreeHGlobal(idd)


                                    Return True
                                Else
                                    ErrorCode = CType(Marshal.GetLastWin32Error(), UInt32)
                                    ' call failed so deallocate all allocated memory.
                                    SetupDiDestroyDeviceInfoList(DeviceInfoSet)
                                    Marshal.FreeHGlobal(idd)
                                    Return False
                                End If '(SetupDiGetDeviceInterfaceDetail)
                            End If 'If (HardwareKeywordFound)

                            'increment Counters
                            MemberIndex = CType(MemberIndex + 1, UInt32)
                            ' Only non-matching devices advance the index, because a match always
                            ' leaves the method through one of the Return statements above.
                            LoopingCounter = CType(LoopingCounter + 1, UInt32)

                            ' This check is for an unforeseen error. If this loop loops 10 million times we'll assume we've hit an error situation and Exit with FALSE to prevent endless looping.
                            If (LoopingCounter = 10000000) Then
                                Return False

                            End If 'Emergency exit loop. To prevent infinite Looping.
                        End If 'ErrorCode = ERROR_NO_MORE_ITEMS
                    Else
                        ErrorCode = CType(Marshal.GetLastWin32Error, UInt32)
                        ' call failed so deallocate all allocated memory.
                        SetupDiDestroyDeviceInfoList(DeviceInfoSet)

                        Return False
                    End If 'SetupDiEnumDeviceInterfaces

                Loop
            End If 'if (DeviceInfoSet<> IntPtr.Zero)
            Return False

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Reads into unmanaged memory and copies only the bytes actually read into INBuffer, which
    ''' must hold at least nNumberOfBytesToRead bytes. The call blocks until a report arrives,
    ''' because the handles were opened without overlapped flags. On an exception the function ends
    ''' with its default value, False.
    ''' </summary>
    Private Function ReadFileManagedBuffer(ByVal hFile As SafeFileHandle, ByRef INBuffer() As Byte, ByVal nNumberOfBytesToRead As UInt32, ByRef lpNumberOfBytesRead As UInt32, ByVal lpOverlapped As IntPtr) As Boolean
        Dim tempBuffer As IntPtr = IntPtr.Zero
        Try
            ' Call the ReadFile function to read from the device.

            tempBuffer = Marshal.AllocHGlobal(CType(nNumberOfBytesToRead, Integer))
            If (ReadFile(hFile, tempBuffer, nNumberOfBytesToRead, lpNumberOfBytesRead, lpOverlapped)) Then
                Marshal.Copy(tempBuffer, INBuffer, 0, CType(lpNumberOfBytesRead, Integer))
                Marshal.FreeHGlobal(tempBuffer)
                Return True
            Else
                Marshal.FreeHGlobal(tempBuffer)
                Return False
            End If


        Catch ex As Exception
            'There was an error 
            If tempBuffer <> IntPtr.Zero Then
                Marshal.FreeHGlobal(tempBuffer)
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens separate write and read handles to DevicePath, so CheckIfPresentAndGetUSBDevicePath
    ''' must have succeeded first. The third CreateFile argument is the share mode. OPEN_EXISTING is
    ''' 3, the same value as FILE_SHARE_READ Or FILE_SHARE_WRITE, which lets the read handle open
    ''' the device while the write handle is still held.
    ''' </summary>
    Public Function OpenDevice() As Boolean
        'The CreateFile function creates or opens a file, a directory, disk drive, input/output (I/O) device, or device and returns a handle that can be used to access the object. 

        'Call the CreateFile function to get a Write handle.
        WriteHandleToUSBDevice = CreateFile(DevicePath, GENERIC_WRITE, OPEN_EXISTING, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        'Even if CreateFile returns a hFile (read handle) back to this program, it often returns a bogus and large number which seems to work anyway. GetLastError is definitive though and that reports Success.
        'Get the Write Error Status
        ErrorStatusWrite = Marshal.GetLastWin32Error()
        'Call the CreateFile function to get read handle.
        ReadHandleToUSBDevice = CreateFile(DevicePath, GENERIC_READ, OPEN_EXISTING, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        'Even if CreateFile returns a hFile (read handle) back to this program, it often returns a bogus and large number which seems to work anyway. GetLastError is definitive though and that reports Success.
        'Get the REad Error Status
        ErrorStatusRead = Marshal.GetLastWin32Error()

        'Failure to getting a good write handle also probably means failure overall. Look for:
        ' ERROR_FILE_NOT_FOUND    = 2L
        If ErrorStatusWrite = ERROR_SUCCESS AndAlso ErrorStatusRead = ERROR_SUCCESS Then
            ' OpenState is True only when the last-error codes captured right after both
            ' CreateFile calls are ERROR_SUCCESS.
            OpenState = True
        Else

            OpenState = False
        End If
        Return OpenState

    End Function

#End Region


#Region "set rtc, read RTC"
    ''' <summary>
    ''' This is Nothing until Update_FW_4_GET_FW_CRC succeeds.
    ''' </summary>
    Public ReadOnly Property READ_CRC_FW_byMCU As String
        Get
            Return (CRC_FW_byMCU)
        End Get
    End Property

    ''' <summary>
    ''' This is Nothing until GetCRC16 runs with type "FW".
    ''' </summary>
    Public ReadOnly Property READ_CRC_FW_byPC As String
        Get
            Return (CRC_FW_byPC)
        End Get
    End Property
    ''' <summary>
    ''' This is Nothing until Update_PICTURE_4_GET_PICTURE_CRC succeeds.
    ''' </summary>
    Public ReadOnly Property READ_CRC_IMG_byMCU As String
        Get
            Return (CRC_PICTURE_byMCU)
        End Get
    End Property
    ''' <summary>
    ''' This is Nothing until GetCRC16 runs with type "PICTURE".
    ''' </summary>
    Public ReadOnly Property READ_CRC_IMG_byPC As String
        Get
            Return (CRC_PICTURE_byPC)
        End Get
    End Property

    ''' <summary>
    ''' time() holds year, month, date, hour, minute and second at indexes 0..5, and each must parse
    ''' as 0..255 or Convert.ToByte throws. No reply is read, so nothing here confirms that the
    ''' clock was set.
    ''' </summary>
    Public Sub SET_RTC(ByVal time() As String, ByVal DayOfWork As Integer)
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &HB         '11 byte
        OUTBuffer(3) = &H0         'controller
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.WRITE_RTC
        OUTBuffer(6) = Convert.ToByte(time(5)) ' second
        OUTBuffer(7) = Convert.ToByte(time(4)) 'min
        OUTBuffer(8) = Convert.ToByte(time(3)) 'hour
        OUTBuffer(9) = DayOfWork
        OUTBuffer(10) = Convert.ToByte(time(2)) 'date
        OUTBuffer(11) = Convert.ToByte(time(1)) 'month
        OUTBuffer(12) = Convert.ToByte(time(0)) 'year
        OUTBuffer(13) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(14) = &H5C '\ 
        ' The padding lies after the end code and outside the checksum range, so its value never
        ' affects the checksum.
        For n As Integer = 15 To 64
            OUTBuffer(n) = &HFF
        Next
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)

    End Sub
    Public Function READ_RTC(ByVal id As Integer) As Int32()
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, OUTBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim rtc_time(7) As Int32

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &H4         'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.READ_RTC
        OUTBuffer(6) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(7) = &H5C '\ 

        For n As Integer = 8 To 64
            OUTBuffer(n) = &HFF
        Next
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.READ_RTC AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                ' Array.Copy widens each byte to Int32. Indexes 6..12 are the offsets SET_RTC
                ' fills with second, minute, hour, day of week, date, month and year. The eighth
                ' element stays 0, and a failed exchange returns all zeros.
                Array.Copy(INBuffer, 6, rtc_time, 0, 7)
            End If
        End If
        Return rtc_time
    End Function

    Public Function READ_FW_VERSION(ByVal id As Integer) As String
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, OUTBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim result As String = String.Empty

        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &H4         'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.READ_FW_VERSION
        OUTBuffer(6) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(7) = &H5C '\ 
        For n As Integer = 8 To 64
            OUTBuffer(n) = &HFF
        Next
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.READ_FW_VERSION AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                If INBuffer(3) = 0 Then
                    ' The text comes from index 6 through index INBuffer(2). Example: a length of
                    ' 10 gives the five characters at 6..10.
                    For n As Integer = 6 To INBuffer(2)
                        result += Chr(INBuffer(n))
                    Next
                End If
            Else
                ' "None" marks a reply that fails the frame check. A failed read or a nonzero
                ' status leaves the empty string.
                result = "None"
            End If
        End If
        Return result
    End Function

    Public Function Update_0_EnterUPG_Mode(ByVal mode As Integer) As Boolean
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0

        ' This request always addresses controller 0 and sends mode as one byte.
        Dim NoError As Boolean = False
        OUTBuffer(0) = &H0            'report Number
        OUTBuffer(1) = &HA9           'start code
        OUTBuffer(2) = &H5            'byte number
        OUTBuffer(3) = &H0            'id, controller
        OUTBuffer(4) = &H0            ' 0 report package
        OUTBuffer(5) = Command.ENTER_UPGRADE_MODE
        OUTBuffer(6) = mode
        OUTBuffer(7) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(8) = &H5C '\ 
        For n As Integer = 9 To 64
            OUTBuffer(n) = &HFF
        Next
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.ENTER_UPGRADE_MODE AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                If INBuffer(3) = 0 Then
                    NoError = True
                End If
            End If

        End If
        Return NoError
    End Function

    Public Function Update_FW_1_ERASE(ByVal id As Integer) As Boolean
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False


        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &H4         'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.ERASE_FW_IMAGE
        OUTBuffer(6) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(7) = &H5C '\ 
        For n As Integer = 8 To 64
            OUTBuffer(n) = &HFF
        Next
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.ERASE_FW_IMAGE AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                If INBuffer(3) = 0 Then
                    NoError = True
                End If
            End If
        End If
        Return NoError
    End Function

    Public Function Update_FW_2_WRITE_FW_INFO(ByVal id As Integer, ByVal size As Integer, ByVal name As String) As Boolean
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, OUTBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False

        Dim result As String = Nothing

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        ' The length counts index 2 through the zero terminator: 8 fixed bytes, plus the name,
        ' plus the terminator. Example: name "ABC" puts the size at 6..9, the name at 10..12, 0 at
        ' 13, the checksum at 14 and 0x5C at 15.
        OUTBuffer(2) = 8 + name.Length + 1         'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.WRITE_FW_IMAGE_INFORMATION
        ' BitConverter gives the size low byte first on Windows. Example: 70000 (0x00011170) is
        ' sent as 0x70, 0x11, 0x01, 0x00.
        Dim hexValue As Byte() = BitConverter.GetBytes(size)
        For n As Integer = 1 To 4
            OUTBuffer(5 + n) = hexValue(n - 1) 'size
        Next
        ' ASCII encoding gives one byte per character, turning characters outside ASCII into '?',
        ' so bytes.Length equals the name.Length used for the length byte. The end code sits at 12
        ' + name length, so names longer than 52 characters run past the 65-byte buffer and throw.
        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(name)
        For n As Integer = 1 To bytes.Length
            'modelname
            OUTBuffer(5 + hexValue.Length + n) = bytes(n - 1)
        Next
        OUTBuffer(5 + hexValue.Length + bytes.Length + 1) = &H0
        OUTBuffer(5 + hexValue.Length + bytes.Length + 2) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(5 + hexValue.Length + bytes.Length + 3) = &H5C '\ 
        For n As Integer = (5 + hexValue.Length + bytes.Length + 4) To 64
            OUTBuffer(n) = &HFF
        Next
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.WRITE_FW_IMAGE_INFORMATION AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                If INBuffer(3) = 0 Then
                    NoError = True
                End If
            End If
        End If
        Return NoError
    End Function


    Public Function Update_FW_3_PROGRAM(ByVal id As Integer, ByVal seq As Integer, ByVal DataBuf() As Byte) As Boolean
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        ' A length of 61 sums bytes 2..62, so the checksum lands at 63 and the end code at 64,
        ' filling the report with no padding.
        OUTBuffer(2) = 52 + 8 + 1       'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.PROGRAM_FW_IMAGE
        ' seq is sent as two bytes, low byte first. Example: seq 300 gives 44 and 1. A seq of
        ' 65536 or more makes seq \ 256 exceed a byte and throws OverflowException.
        OUTBuffer(6) = seq Mod 256
        OUTBuffer(7) = seq \ 256
        ' DataBuf is copied from index 8, but indexes 63 and 64 are overwritten by the checksum
        ' and end code afterwards. Only 55 bytes (8..62) reach the device intact, and more than 57
        ' bytes make Array.Copy throw.
        Array.Copy(DataBuf, 0, OUTBuffer, 8, DataBuf.Length)
        OUTBuffer(63) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(64) = &H5C '\ 
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.PROGRAM_FW_IMAGE AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                If INBuffer(3) = 0 Then
                    NoError = True
                End If
            End If
        End If

        Return NoError
    End Function


    Public Function Update_FW_4_GET_FW_CRC(ByVal id As Integer) As Boolean
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &H4        'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.GET_FW_IMAGE_CRC
        OUTBuffer(6) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(7) = &H5C '\ 
        For n As Integer = 8 To 64
            OUTBuffer(n) = &HFF
        Next
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.GET_FW_IMAGE_CRC AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                If INBuffer(3) = 0 Then
                    ' The device sends the CRC low byte at index 6 and the high byte at index 7,
                    ' and the high byte is written first. Example: 0x3A at 6 and 0x1F at 7 give
                    ' "1f3a". The same order is used for the picture CRC.
                    CRC_FW_byMCU = Convert.ToString(INBuffer(7), 16).PadLeft(2, "0"c) & Convert.ToString(INBuffer(6), 16).PadLeft(2, "0"c)
                    NoError = True
                End If
            End If
        End If
        Return NoError
    End Function

    Public Function Update_FW_5_SIGN_FLASH(ByVal id As Integer) As Boolean
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &H4         'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.SIGN_FLASH
        OUTBuffer(6) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(7) = &H5C '\ 
        For n As Integer = 8 To 64
            OUTBuffer(n) = &HFF
        Next
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.SIGN_FLASH AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                If INBuffer(3) = 0 Then
                    NoError = True
                End If
            End If
        End If
        Return NoError
    End Function

    Public Function Update_PICTURE_1_ERASE(ByVal id As Integer) As Boolean
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &H4         'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.ERASE_PICTURE_IMAGE
        OUTBuffer(6) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(7) = &H5C '\ 
        For n As Integer = 8 To 64
            OUTBuffer(n) = &HFF
        Next
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.ERASE_PICTURE_IMAGE AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                If INBuffer(3) = 0 Then
                    NoError = True
                End If
            End If
        End If
        Return NoError
    End Function

    Public Function Update_PICTURE_2_WRITE_PICTURE_INFO(ByVal id As Integer, ByVal size As Integer, ByVal name As String) As Boolean
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, OUTBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False

        Dim result As String = Nothing

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        ' This uses the same frame layout as Update_FW_2_WRITE_FW_INFO: the size at 6..9, the name
        ' from 10, then a zero terminator, checksum and end code. Names longer than 52 characters
        ' throw.
        OUTBuffer(2) = 8 + name.Length + 1         'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.WRITE_PICTURE_INFORMATION
        Dim hexValue As Byte() = BitConverter.GetBytes(size)
        For n As Integer = 1 To 4
            OUTBuffer(5 + n) = hexValue(n - 1) 'size
        Next
        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(name)
        For n As Integer = 1 To bytes.Length
            'modelname
            OUTBuffer(5 + hexValue.Length + n) = bytes(n - 1)
        Next
        OUTBuffer(5 + hexValue.Length + bytes.Length + 1) = &H0
        OUTBuffer(5 + hexValue.Length + bytes.Length + 2) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(5 + hexValue.Length + bytes.Length + 3) = &H5C '\ 
        For n As Integer = (5 + hexValue.Length + bytes.Length + 4) To 64
            OUTBuffer(n) = &HFF
        Next
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.WRITE_PICTURE_INFORMATION AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                If INBuffer(3) = 0 Then
                    NoError = True
                End If
            End If
        End If
        Return NoError
    End Function


    Public Function Update_PICTURE_3_PROGRAM_PICTURE(ByVal id As Integer, ByVal seq As Integer, ByVal DataBuf() As Byte) As Boolean
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = 52 + 8 + 1       'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.PROGRAM_PICTURE
        ' Here seq takes four bytes in BitConverter order, which is little-endian on Windows, so
        ' the data starts at 10 instead of 8.
        Dim hexValue As Byte() = BitConverter.GetBytes(seq)
        OUTBuffer(6) = hexValue(0)
        OUTBuffer(7) = hexValue(1)
        OUTBuffer(8) = hexValue(2)
        OUTBuffer(9) = hexValue(3)
        ' Data occupies 10..62, so 53 bytes reach the device intact. Indexes 63 and 64 are
        ' overwritten after the copy, and more than 55 bytes make Array.Copy throw.
        Array.Copy(DataBuf, 0, OUTBuffer, 10, DataBuf.Length)
        OUTBuffer(63) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(64) = &H5C '\ 
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.PROGRAM_PICTURE AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                If INBuffer(3) = 0 Then
                    NoError = True
                End If
            End If
        End If
        Return NoError
    End Function


    Public Function Update_PICTURE_4_GET_PICTURE_CRC(ByVal id As Integer) As Boolean
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &H4        'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = Command.GET_PICTURE_CRC
        OUTBuffer(6) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(7) = &H5C '\ 
        For n As Integer = 8 To 64
            OUTBuffer(n) = &HFF
        Next
        WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero)
        INBuffer(0) = &H0    'must be zero
        If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
            If INBuffer(1) = &HA9 AndAlso INBuffer(5) = Command.GET_PICTURE_CRC AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                If INBuffer(3) = 0 Then
                    CRC_PICTURE_byMCU = Convert.ToString(INBuffer(7), 16).PadLeft(2, "0"c) & Convert.ToString(INBuffer(6), 16).PadLeft(2, "0"c)
                    NoError = True
                End If
            End If
        End If
        Return NoError
    End Function
    Private Function GetCheckSum(ByVal OutputBuffer() As Byte, ByVal BufferLength As Int32) As Byte

        Dim idx As Int32
        Dim total As Int32 = 0
        Dim checkSum As Int32
        ' The summed range is index 2 up to index BufferLength + 1. The checksum therefore always
        ' belongs at index BufferLength + 2 and the end code at BufferLength + 3. Every builder
        ' places them there, and replies are checked for 0x5C at INBuffer(2) + 3.
        For idx = 2 To BufferLength + 1
            total = total + OutputBuffer(idx)
        Next

        checkSum = (256 - (total Mod 256)) Mod 256
        ' A two's-complement checksum, so the bytes from the length byte through the checksum add
        ' up to a multiple of 256. The outer Mod turns a total that is already a multiple of 256
        ' into 0 instead of 256. Example: READ_RTC for controller 0 sums 4 + 0 + 0 + 0x6D = 113,
        ' so the checksum is 143 (0x8F).
        Return checkSum
    End Function
    Public Function GetCRC16(ByRef DataBuf As Byte(), ByVal start As Integer, ByVal type As String) As Boolean
        'From Function in WINMCS.cpp 
        'Len of TYPE1200 =242+3=245, idx = 0->244 
        ' start = 3, end = idx = 244 
        Dim fTmp As Boolean
        Dim fC15 As Boolean
        Dim shCrc16 As Int32 = 0
        Dim shPoly16 As Int32 = &H1021
        Const BYTE_BIT_LEN = 7
        Const WORD_BIT_LEN = 15
        Try
            ' This is a bitwise CRC-16 with polynomial 0x1021 and initial value 0, with no
            ' reflection and no final XOR. If start is at or past the end of DataBuf, no byte is
            ' processed and the result is "0000".
            For idx As Integer = start To DataBuf.Length - 1
                For idj As Integer = 0 To 7
                    ' (7 - idj) And 7 walks each byte from bit 7 down to bit 0, so the CRC is fed
                    ' most significant bit first.
                    fTmp = (((DataBuf(idx) >> ((BYTE_BIT_LEN - idj) And BYTE_BIT_LEN)) And 1) <> 0)
                    fC15 = (((shCrc16 >> WORD_BIT_LEN) And 1) <> 0)
                    ' shCrc16 keeps growing past 16 bits. Only bit 15 is tested and the mask below
                    ' drops the upper bits, so the extra bits never change the result. Shifts do
                    ' not raise overflow in VB.
                    shCrc16 = (shCrc16 << 1)
                    ' multiplies the crc So far by 2.
                    If (fC15 Xor fTmp) Then
                        shCrc16 = shCrc16 Xor shPoly16
                    End If
                Next
            Next
            shCrc16 = shCrc16 And &HFFFF    'make sure it is a word.
            ' Any type other than "FW" or "PICTURE" computes the CRC but stores it nowhere, and
            ' the function still returns True.
            Select Case type
                Case "FW"
                    ' This gives four lowercase hex digits with leading zeros, the same form
                    ' Update_FW_4_GET_FW_CRC builds from the device reply. READ_CRC_FW_byPC and
                    ' READ_CRC_FW_byMCU can therefore be compared as strings.
                    CRC_FW_byPC = Convert.ToString(shCrc16, 16).PadLeft(4, "0"c)
                Case "PICTURE"
                    CRC_PICTURE_byPC = Convert.ToString(shCrc16, 16).PadLeft(4, "0"c)
            End Select
            Return True
        Catch ex As Exception
            ' A Nothing DataBuf or a negative start ends here with False, and the stored CRC
            ' strings are left unchanged.
            Return False
        End Try
    End Function

    Private Sub printBuf(buf As Byte())
        Dim printStr As String = Nothing
        For Each ch As Byte In buf
            printStr += ch.ToString + " "
        Next
        MsgBox(printStr)
    End Sub
#End Region

#Region "history and program reading"
    Function ReadHistory_Note(ByVal history_id As Integer, ByVal note_id As Integer) As HST_NOTE
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim info As New HST_NOTE With {.h_id = 0, .n_id = 0, .eventID = 0, .par = New Integer(10) {}}
        Dim thisCommand As Integer = Command.READ_HST_NOTE
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False

        OUTBuffer(0) = &H0                  'report Number
        OUTBuffer(1) = &HA9                 'start code
        ' A length of 6 covers indexes 2..7, so both ids are inside the checksum.
        OUTBuffer(2) = &H6                  'byte number
        OUTBuffer(3) = &H0                  'id, controller
        OUTBuffer(4) = &H0
        OUTBuffer(5) = thisCommand          'now is for read history note
        OUTBuffer(6) = history_id           ' to read which history
        OUTBuffer(7) = note_id              '              which note
        OUTBuffer(8) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(9) = &H5C '\              'end code 0x5c  = backslash for end of data from PC to MCU 
        For n As Integer = 10 To 64
            OUTBuffer(n) = &HFF
        Next
        'note: need return value of WriteFile
        If WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero) = True Then
            INBuffer(0) = &H0    'must be zero
            If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
                If INBuffer(1) = &HA9 AndAlso INBuffer(5) = thisCommand AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                    If INBuffer(3) = 0 Then
                        info.h_id = INBuffer(6)
                        info.n_id = INBuffer(7)
                        info.eventID = INBuffer(8)
                        ' Copies the 11 bytes at 9..19, widening each to Integer, into par, which
                        ' New Integer(10) sized to 11 elements.
                        Array.Copy(INBuffer, 9, info.par, 0, 11)
                    End If
                End If
            End If
        End If
        Return info
    End Function

    Public Function ReadHistory_TotalNumber(ByVal id As Integer) As Integer
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim totalNumer As Integer = 0
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim thisCommand As Integer = Command.READ_HST_TOTAL
        Dim NoError As Boolean = False

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &H4         'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = thisCommand
        OUTBuffer(6) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(7) = &H5C '\ 
        For n As Integer = 8 To 64
            OUTBuffer(n) = &HFF
        Next
        If WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero) = True Then
            INBuffer(0) = &H0    'must be zero
            If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
                If INBuffer(1) = &HA9 AndAlso INBuffer(5) = thisCommand AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                    If INBuffer(3) = 0 Then
                        ' The count is a single byte, so it ranges over 0..255. 0 is also returned
                        ' when the write, read or frame check fails, so an empty list and a failed
                        ' exchange look the same.
                        totalNumer = INBuffer(6)
                    End If
                End If
            End If

        End If

        Return totalNumer
    End Function
    Function ReadHistory_Info(ByVal h_id As Integer) As HST_INFO
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim info As New HST_INFO With {.hid = 0, .name = "", .startTime = Nothing, .endTime = Nothing, .noteNumber = 0}

        Dim thisCommand As Integer = Command.READ_HST_INFO
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim index As Integer = 38
        Dim NoError As Boolean = False

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &H5        'byte number     start from command
        OUTBuffer(3) = &H0         'id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = thisCommand
        OUTBuffer(6) = h_id            'query history id
        OUTBuffer(7) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(8) = &H5C '\ 
        For n As Integer = 9 To 64
            OUTBuffer(n) = &HFF
        Next
        Try
            If WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero) = True Then
                INBuffer(0) = &H0    'must be zero
                If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
                    If INBuffer(1) = &HA9 AndAlso INBuffer(5) = thisCommand AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                        If INBuffer(3) = 0 Then
                            info.hid = INBuffer(6)
                            ' The name field is indexes 7..40, at most 34 bytes, and ends early at
                            ' the first zero byte.
                            For n As Integer = 7 To 40
                                If INBuffer(n) = 0 Then Exit For
                                info.name += ConvertChar(INBuffer(n))
                            Next
                            index = 42
                            ' Bytes 42..47 are year, month, day, hour, minute and second, built
                            ' into month/day/year text with the century fixed as 20. Example: 24,
                            ' 5, 17, 9, 30, 0 gives "05/17/2024 09:30:00". Date.Parse reads this
                            ' text month first under the invariant culture, whatever the system's
                            ' culture. Bytes that make no valid date throw and land in the Catch
                            ' below.
                            Dim starTimeStr As String = INBuffer(index + 1).ToString.PadLeft(2, "0"c) + "/" + INBuffer(index + 2).ToString.PadLeft(2, "0"c) + "/" +
                                        "20" + INBuffer(index + 0).ToString.PadLeft(2, "0"c) + " " + INBuffer(index + 3).ToString.PadLeft(2, "0"c) + ":" +
                                        INBuffer(index + 4).ToString.PadLeft(2, "0"c) + ":" + INBuffer(index + 5).ToString.PadLeft(2, "0"c)
                            info.startTime = Date.Parse(starTimeStr, Globalization.CultureInfo.InvariantCulture)
                            Dim endTimeStr As String = INBuffer(index + 7).ToString.PadLeft(2, "0"c) + "/" + INBuffer(index + 8).ToString.PadLeft(2, "0"c) + "/" +
                                        "20" + INBuffer(index + 6).ToString.PadLeft(2, "0"c) + " " + INBuffer(index + 9).ToString.PadLeft(2, "0"c) + ":" +
                                        INBuffer(index + 10).ToString.PadLeft(2, "0"c) + ":" + INBuffer(index + 11).ToString.PadLeft(2, "0"c)
                            info.endTime = Date.Parse(endTimeStr, Globalization.CultureInfo.InvariantCulture)
                            ' This is four bytes at 54..57, low byte first. Example: 0x10, 0x27,
                            ' 0, 0 gives 16 + 39 * 256 = 10000.
                            info.totalMinutes = INBuffer(index + 12) + INBuffer(index + 13) * 256.0 + INBuffer(index + 14) * 65536.0 + INBuffer(index + 15) * 16777216.0
                            info.noteNumber = INBuffer(index + 16)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            info.name += " (Error)"
            ' Day and month are both 1 here, so this text parses the same under either day/month
            ' order.
            info.startTime = Date.Parse("01/01/2020 08:00")
            info.endTime = Date.Parse("01/01/2020 08:00")
            info.totalMinutes = 0
            info.noteNumber = 0
        End Try
        ' A failed write, read or frame check without an exception returns the defaults set at
        ' creation: id 0, an empty name, default dates and 0 notes.
        Return info
    End Function

    Function ReadProgram_Step(ByVal program_id As Integer, ByVal step_id As Integer) As PG_STEP
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim info As New PG_STEP With {.pg_id = 0, .stepID = 0, .eventID = 0, .par = New Integer(4) {}}
        Dim thisCommand As Integer = Command.READ_PG_STEP
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim NoError As Boolean = False

        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0                  'report Number
        OUTBuffer(1) = &HA9                 'start code
        OUTBuffer(2) = &H6                  'byte number
        OUTBuffer(3) = &H0                  'id, controller
        OUTBuffer(4) = &H0
        OUTBuffer(5) = thisCommand          'now is for read program step
        OUTBuffer(6) = program_id           ' to read which program
        OUTBuffer(7) = step_id              '              which step
        OUTBuffer(8) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(9) = &H5C '\              'end code 0x5c  = backslash for end of data from PC to MCU 
        For n As Integer = 10 To 64
            OUTBuffer(n) = &HFF
        Next
        If WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero) = True Then
            INBuffer(0) = &H0    'must be zero
            If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
                If INBuffer(1) = &HA9 AndAlso INBuffer(5) = thisCommand AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                    If INBuffer(3) = 0 Then
                        info.pg_id = INBuffer(6)
                        info.stepID = INBuffer(7)
                        info.eventID = INBuffer(8)
                        ' Copies the 5 bytes at 9..13 into par, which has five elements.
                        Array.Copy(INBuffer, 9, info.par, 0, 5)
                    End If
                End If
            End If
        End If
        Return info
    End Function

    Public Function ReadProgram_TotalNumber(ByVal id As Integer) As Integer
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim totalNumer As Integer = 0
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim thisCommand As Integer = Command.READ_PG_TOTAL
        Dim NoError As Boolean = False

        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &H4         'byte number
        OUTBuffer(3) = id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = thisCommand
        OUTBuffer(6) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(7) = &H5C '\ 
        For n As Integer = 8 To 64
            OUTBuffer(n) = &HFF
        Next
        If WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero) = True Then
            INBuffer(0) = &H0    'must be zero
            If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
                If INBuffer(1) = &HA9 AndAlso INBuffer(5) = thisCommand AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                    If INBuffer(3) = 0 Then
                        totalNumer = INBuffer(6)
                    End If
                End If
            End If

        End If

        Return totalNumer
    End Function
    Function ReadProgram_Info(ByVal h_id As Integer) As PG_INFO
        Array.Clear(OUTBuffer, 0, OUTBuffer.Length)
        Array.Clear(INBuffer, 0, INBuffer.Length)
        Dim info As New PG_INFO With {.pid = 0, .name = "", .stepNumber = 0}
        Dim thisCommand As Integer = Command.READ_PG_INFO
        Dim Writed_Count As UInteger = 0
        Dim Readed_Count As UInteger = 0
        Dim index As Integer = 38
        Dim NoError As Boolean = False


        '*** ReadFile never returns if the InputReport is larger (by 1 or more bytes) than what the USB device is reporting. ***
        OUTBuffer(0) = &H0         'report Number
        OUTBuffer(1) = &HA9        'start code
        OUTBuffer(2) = &H5        'byte number     start from command
        OUTBuffer(3) = &H0         'id
        OUTBuffer(4) = &H0
        OUTBuffer(5) = thisCommand
        OUTBuffer(6) = h_id            'query program id
        OUTBuffer(7) = GetCheckSum(OUTBuffer, OUTBuffer(2))
        OUTBuffer(8) = &H5C '\ 
        For n As Integer = 9 To 64
            OUTBuffer(n) = &HFF
        Next
        Try
            If WriteFile(WriteHandleToUSBDevice, OUTBuffer, 65, Writed_Count, IntPtr.Zero) = True Then
                INBuffer(0) = &H0    'must be zero
                If ReadFileManagedBuffer(ReadHandleToUSBDevice, INBuffer, 65, Readed_Count, IntPtr.Zero) = True Then
                    If INBuffer(1) = &HA9 AndAlso INBuffer(5) = thisCommand AndAlso INBuffer(INBuffer(2) + 3) = &H5C Then
                        If INBuffer(3) = 0 Then
                            info.pid = INBuffer(6)
                            For n As Integer = 7 To 40
                                If INBuffer(n) = 0 Then Exit For
                                info.name += ConvertChar(INBuffer(n))
                            Next
                            index = 42
                            ' The step count is the single byte at 42, the same offset where
                            ' history records begin their time fields.
                            info.stepNumber = INBuffer(index)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return info
    End Function

#End Region

    Public Function ConvertChar(ByVal int As Integer) As String
        Dim result As String = String.Empty
        Select Case int
            ' Only printable bytes 33..127 become their character. Space (32), other control bytes
            ' and 128..254 return an empty string and vanish from the name. 0 gives a space,
            ' though the name loops stop at the first 0 before calling this.
            Case 33 To 127 'char
                result = Chr(int)
            Case 255
                ' Byte 255 is mapped to one fixed non-ASCII character, code 8734, instead of being
                ' dropped.
                result = Convert.ToChar(8734)
            Case 0
                result = " "
        End Select
        Return result
    End Function
End Class
