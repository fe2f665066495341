' The serial number lookups, against the adapter stand-in and the registry stand-in in
' stubs/Registry, each test writing its own entries.
Imports System.IO
Imports GALSAREN.iPort
Imports Xunit

Public Class SerialNumberTests

    ''' <summary>
    ''' The product code is appended, e.g. "0204" gives ...\Vid_0e34&amp;Pid_0204.
    ''' </summary>
    Private Const Usb As String = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_"
    Private Shared ReadOnly Machine As String

    Shared Sub New()
        ' An existing REGISTRY_FOLDER is kept; otherwise a fresh temporary folder is set for this
        ' process, and the registry class reads the variable on every lookup.
        If Environment.GetEnvironmentVariable("REGISTRY_FOLDER") Is Nothing Then
            Environment.SetEnvironmentVariable("REGISTRY_FOLDER", Path.Combine(Path.GetTempPath(), "iport-registry-" & Guid.NewGuid().ToString("N")))
        End If
        Machine = Path.Combine(Environment.GetEnvironmentVariable("REGISTRY_FOLDER"), "HKEY_LOCAL_MACHINE")
    End Sub

    Private Shared Sub WriteValue(key As String, name As String, value As String)
        ' Each backslash-separated name becomes one folder level, and the value becomes a file
        ' named after it holding the text.
        Dim folder As String = Path.Combine({Machine}.Concat(key.Split("\"c)).ToArray())
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, name), value)
    End Sub

    ' An instance under the device's key, its PortName under the interface (&Mi_00) or the plain layout.
    Private Shared Sub WriteUsb(product As String, serial As String, portName As String, interfaceLayout As Boolean)
        ' The device's instance key is made even for the interface layout, so the serial shows as
        ' a subkey name under Pid_ plus the product.
        Directory.CreateDirectory(Path.Combine({Machine}.Concat((Usb & product & "\" & serial).Split("\"c)).ToArray()))
        ' For product "0204" and serial "USB0204A", the interface layout gives
        ' ...Pid_0204&Mi_00\USB0204A_00 and the plain one ...Pid_0204\USB0204A.
        Dim key As String = If(interfaceLayout, Usb & product & "&Mi_00\" & serial & "_00", Usb & product & "\" & serial)
        ' Upper-casing makes the stored name differ in case from the lower-case temporary path, so
        ' the tests expect the lookup to match across case.
        WriteValue(key & "\Device Parameters", "PortName", portName.ToUpper())
    End Sub

    Private Shared Function SerialOf(Of T As {iPortUSB, New})(adapterType As Integer, write As Action(Of String)) As String
        Using bench As New Bench(Of T)(adapterType)
            write(bench.PortName)
            bench.Open()
            Return bench.Port.SerialNumber
        End Using
    End Function

    <Fact>
    Public Sub Each_class_finds_the_serial_number_under_its_own_key()
        Assert.Equal("USB0204A", SerialOf(Of iPortUSB)(204, Sub(port) WriteUsb("0204", "USB0204A", port, True)))
        Assert.Equal("STK0207B", SerialOf(Of i2cStick)(207, Sub(port) WriteUsb("0207", "STK0207B", port, False)))
        Assert.Equal("USB0208C", SerialOf(Of iPortUSB2)(204, Sub(port) WriteUsb("0208", "USB0208C", port, True)))
        Assert.Equal("STK0209D", SerialOf(Of i2cStick2)(207, Sub(port) WriteUsb("0209", "STK0209D", port, False)))
        Assert.Equal("LAN12345", SerialOf(Of iPortLAN)(203,
            Sub(port)
                ' The LAN entry is keyed by the port's file name, and the expected serial is the
                ' text after "SN " in FriendlyName.
                Dim key As String = "SYSTEM\CurrentControlSet\Enum\DGRPPORT\Ports\" & Path.GetFileName(port)
                WriteValue(key, "FriendlyName", "iPort/LAN SN LAN12345")
                WriteValue(key & "\Device Parameters", "PortName", port)
            End Sub))
    End Sub

    <Fact>
    Public Sub Serial_number_is_Unknown_while_closed_or_unmatched_and_the_base_key_comes_first()
        Using bench As New Bench(Of i2cStick)(207)
            WriteUsb("0207", "OWN0207", bench.PortName, False)
            Assert.Equal("Unknown", bench.Port.SerialNumber)
            bench.Open()
            Assert.Equal("OWN0207", bench.Port.SerialNumber)
            ' Both keys now name this port; the test expects the base class's product 0204 to be
            ' searched before i2cStick's own 0207.
            WriteUsb("0204", "BASE0204", bench.PortName, False)
            Assert.Equal("BASE0204", bench.Port.SerialNumber)
            ' Rewriting the same instances with another port name leaves no entry matching, so the
            ' serial falls back to "Unknown" even while open.
            WriteUsb("0204", "BASE0204", "elsewhere", False)
            WriteUsb("0207", "OWN0207", "elsewhere", False)
            Assert.Equal("Unknown", bench.Port.SerialNumber)
        End Using
    End Sub

End Class
