Imports System.Text
Imports LorleTro
Imports Xunit

Public Class HID_DeviceTests

    ' The firmware update checks the image from StartAddress (16 KiB) on, and the picture from 0,
    ' against the controller's CRC-16 (polynomial 0x1021, start 0), whose check value is 0x31c3.
    <Fact>
    Public Sub GetCRC16_SkipsTheFirmwarePrefixAndStoresEachTypeApart()
        Dim device As New HID_Device()
        Dim check As Byte() = Encoding.ASCII.GetBytes("123456789")
        Dim image As Byte() = Enumerable.Repeat(CByte(&HFF), 16 * 1024).Concat(check).ToArray()

        Assert.True(device.GetCRC16(image, 16 * 1024, "FW"))
        Assert.Equal("31c3", device.READ_CRC_FW_byPC)
        Assert.Null(device.READ_CRC_IMG_byPC)

        Assert.True(device.GetCRC16(check, 0, "PICTURE"))
        Assert.Equal("31c3", device.READ_CRC_IMG_byPC)
    End Sub

    <Fact>
    Public Sub GetCRC16_WithoutDataFails()
        Dim device As New HID_Device()
        Assert.False(device.GetCRC16(Nothing, 0, "FW"))
        Assert.Null(device.READ_CRC_FW_byPC)
    End Sub

    ' Program and history names are read byte by byte through ConvertChar.
    <Theory>
    <InlineData(65, "A")>
    <InlineData(255, ChrW(8734))>
    <InlineData(32, "")>
    <InlineData(200, "")>
    <InlineData(0, " ")>
    Public Sub ConvertChar_KeepsPrintableBytesOnly(value As Byte, expected As String)
        Assert.Equal(expected, New HID_Device().ConvertChar(value))
    End Sub
End Class
