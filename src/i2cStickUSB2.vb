' Finds the adapter's serial number by searching the Windows registry for the device entry whose
' PortName matches the open port in cvPortName. The three classes form a chain: i2cStick2 inherits
' iPortUSB2, which inherits iPortLAN, which inherits i2cStick. Each SerialNumber getter first asks
' its base class, and searches its own registry branch only when the base still answers "Unknown"
' after the connection has completed. So the base lookup is tried first and the most derived
' class's branch last. The result is cached in the shared field cvSerialNumber under a lock on
' cvSerialPort, and OnResponseFrame resets that cache to "Unknown" when a "/CCC" response arrives
' before the connection completes, which forces a fresh search on the next read.
Imports System
Imports System.ComponentModel
Imports System.IO.Ports
Imports Microsoft.Win32

''' <summary>
''' Adds a search of the DGRPPORT enumeration branch on top of the lookup inherited from i2cStick.
''' </summary>
<CLSCompliant(True)> _
Public Class iPortLAN
    Inherits i2cStick
    'Device Class Name
    'Overrides Class inheritance
    Overrides ReadOnly Property ClassName() As String
        Get
            Return ("GALSAREN.iPort.iPortLAN")
        End Get
    End Property

    'Serial Number
    'Overrides Class inheritance
    Public Overrides ReadOnly Property SerialNumber() As String
        Get
            ' Derived getters take this lock and then call this getter, so the same thread locks
            ' the same object again; SyncLock is re-entrant, so this does not block.
            SyncLock (cvSerialPort)
                'Serial Number is Unknown
                If (MyBase.SerialNumber = "Unknown" AndAlso cvOpenConnectionComplete = True) Then
                    'Open Registry - Local Machine
                    Dim rk As RegistryKey
                    ' Reached only when the base lookup gave "Unknown" and the connection is
                    ' complete; otherwise the cached cvSerialNumber is returned unchanged.
                    Dim sk1 As String = "SYSTEM\CurrentControlSet\Enum\DGRPPORT"
                    ' The key is opened read-only; a missing key gives Nothing, and the search is
                    ' skipped.
                    rk = Registry.LocalMachine.OpenSubKey(sk1, False)
                    If Not rk Is Nothing Then
                        Try
                            'Open Registry Key - Enum\DGRPPORT 
                            Dim SKN() As String = rk.GetSubKeyNames
                            ' The subkey names are copied out before the key is closed, so the
                            ' parent key is not held open during the nested loops.
                            rk.Close()
                            ' Walks two levels: each device entry under DGRPPORT, then each
                            ' instance under that entry.
                            For b = 0 To SKN.Length - 1
                                'Read Entry - FriendlyName
                                Dim strSerialNumber As String
                                Dim strSKN As String = SKN(b)
                                sk1 = "SYSTEM\CurrentControlSet\Enum\DGRPPORT\" + strSKN
                                rk = Registry.LocalMachine.OpenSubKey(sk1, False)
                                If Not rk Is Nothing Then
                                    Dim SKN2() As String = rk.GetSubKeyNames
                                    rk.Close()
                                    For c = 0 To SKN2.Length - 1
                                        Dim strSKN2 As String = SKN2(c)
                                        sk1 = "SYSTEM\CurrentControlSet\Enum\DGRPPORT\" + strSKN + "\" + strSKN2
                                        rk = Registry.LocalMachine.OpenSubKey(sk1, False)
                                        If Not rk Is Nothing Then
                                            Try
                                                ' A missing value comes back as Nothing, which VB's
                                                ' = treats as equal to "", so the next check
                                                ' replaces it with "Unknown".
                                                strSerialNumber = CStr(rk.GetValue("FriendlyName"))
                                                rk.Close()
                                                If (strSerialNumber = "") Then
                                                    strSerialNumber = "Unknown"
                                                End If
                                                ' When a friendly name contains this prefix, its
                                                ' first 13 characters are cut off, so "iPort/LAN SN
                                                ' 12345" becomes "12345"; any other text is kept
                                                ' whole.
                                                Dim prefix As String = "iPort/LAN SN "
                                                If (strSerialNumber.Contains(prefix)) Then
                                                    strSerialNumber = strSerialNumber.Substring(prefix.Length)
                                                End If
                                                ' The port that this instance is bound to is stored
                                                ' in its Device Parameters subkey.
                                                sk1 = "SYSTEM\CurrentControlSet\Enum\DGRPPORT\" + strSKN + "\" + strSKN2 + "\Device Parameters"
                                                rk = Registry.LocalMachine.OpenSubKey(sk1, False)
                                                If Not rk Is Nothing Then
                                                    Dim strPortName As String = CStr(rk.GetValue("PortName"))
                                                    rk.Close()
                                                    ' The match ignores case, so "com5" matches "COM5";
                                                    ' only a matching instance writes the cache.
                                                    If (strPortName.ToUpper = cvPortName.ToUpper) Then
                                                        cvSerialNumber = strSerialNumber
                                                        ' Leaves only the inner instance loop; the outer
                                                        ' loop over device entries keeps running, and a
                                                        ' later match would overwrite cvSerialNumber.
                                                        Exit For
                                                    End If
                                                End If
                                            Catch
                                            Finally
                                                ' The empty Catch swallows any read failure, such as
                                                ' ToUpper on a missing PortName, and the scan moves
                                                ' on to the next instance; the key is closed here
                                                ' either way.
                                                If Not rk Is Nothing Then
                                                    rk.Close()
                                                End If
                                            End Try
                                        End If
                                    Next
                                End If
                            Next
                        Catch
                        Finally
                            If Not rk Is Nothing Then
                                rk.Close()
                            End If
                        End Try
                    End If
                End If
                ' Returns the shared cache; when no instance matched, it keeps whatever value it
                ' held before.
                Return (cvSerialNumber)
            End SyncLock
        End Get
    End Property

    'Cmd Line Response Event Handler
    'Overrides Class inheritance
    Protected Overrides Function OnResponseFrame(ByVal sender As Object) As Boolean
        ' Read before the base handler runs, so the check below sees the response as it stood on
        ' entry.
        Dim strResponse As String = cvResponseStr
        If (MyBase.OnResponseFrame(sender) = False) Then
            Return False
        End If
        ' A "/CCC" response that arrives before the connection is complete clears the cache, so
        ' the first SerialNumber read after connecting repeats the registry search.
        If (strResponse = "/CCC" AndAlso cvOpenConnectionComplete = False) Then
            cvSerialNumber = "Unknown"
        End If
        Return True
    End Function
End Class

''' <summary>
''' Extends the lookup with USB devices listed under one vendor/product key; each instance subkey
''' name there is itself taken as the serial number.
''' </summary>
<CLSCompliant(True)> _
Public Class iPortUSB2
    Inherits iPortLAN

    'Device Class Name
    'Overrides Class inheritance
    Overrides ReadOnly Property ClassName() As String
        Get
            Return ("GALSAREN.iPort.iPortUSB2")
        End Get
    End Property

    'Serial Number
    'Overrides Class inheritance
    Public Overrides ReadOnly Property SerialNumber() As String
        Get
            SyncLock (cvSerialPort)
                'Serial Number is Unknown
                If (MyBase.SerialNumber = "Unknown" AndAlso cvOpenConnectionComplete = True) Then
                    'Open Registry - Local Machine
                    Dim rk As RegistryKey
                    ' Entered only when iPortLAN and its bases still report "Unknown" after
                    ' connecting.
                    Dim sk1 As String = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0208"
                    rk = Registry.LocalMachine.OpenSubKey(sk1, False)
                    If Not rk Is Nothing Then
                        Try
                            'Open Registry Key - Enum\USB 
                            Dim SKN() As String = rk.GetSubKeyNames
                            ' Each instance is tested at two registry locations, and the loop
                            ' stops at the first PortName match.
                            For a = 0 To SKN.Length - 1
                                Dim strSKN As String = SKN(a)
                                ' First location: the interface-0 entry of a composite device,
                                ' whose instance key is the subkey name with "_00" appended, so
                                ' "ABC123" becomes "ABC123_00".
                                sk1 = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0208&Mi_00\" + strSKN + "_00\Device Parameters"
                                Dim rk2 As RegistryKey
                                rk2 = Registry.LocalMachine.OpenSubKey(sk1, False)
                                If Not rk2 Is Nothing Then
                                    Try
                                        'Read Entry - PortName
                                        If (CStr(rk2.GetValue("PortName")).ToUpper = cvPortName.ToUpper) Then
                                            ' The subkey name becomes the serial number, not any
                                            ' registry value.
                                            cvSerialNumber = strSKN
                                            ' Exit For leaves the device loop, and the Finally
                                            ' still closes rk2 before it does.
                                            Exit For
                                        End If
                                    Catch
                                    Finally
                                        rk2.Close()
                                    End Try
                                End If
                                ' Second location: the plain device entry, tried when the
                                ' interface entry is absent, does not match, or fails to read.
                                sk1 = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0208\" + strSKN + "\Device Parameters"
                                rk2 = Registry.LocalMachine.OpenSubKey(sk1, False)
                                If Not rk2 Is Nothing Then
                                    Try
                                        'Read Entry - PortName
                                        If (CStr(rk2.GetValue("PortName")).ToUpper = cvPortName.ToUpper) Then
                                            cvSerialNumber = strSKN
                                            Exit For
                                        End If
                                    Catch
                                    Finally
                                        rk2.Close()
                                    End Try
                                End If
                            Next
                        Finally
                            ' The parent key stays open for the whole loop and is closed here even
                            ' if an exception escapes.
                            rk.Close()
                        End Try
                    End If
                End If
                Return (cvSerialNumber)
            End SyncLock
        End Get
    End Property

    'Cmd Line Response Event Handler
    'Overrides Class inheritance
    Protected Overrides Function OnResponseFrame(ByVal sender As Object) As Boolean
        Dim strResponse As String = cvResponseStr
        If (MyBase.OnResponseFrame(sender) = False) Then
            Return False
        End If
        ' Same reset as in iPortLAN; because it runs after MyBase, the cache ends up "Unknown"
        ' whatever the base handler left in it.
        If (strResponse = "/CCC" AndAlso cvOpenConnectionComplete = False) Then
            cvSerialNumber = "Unknown"
        End If
        Return True
    End Function

End Class

''' <summary>
''' The most derived class, tried last, only after i2cStick, iPortLAN and iPortUSB2 all report
''' "Unknown"; it searches the same two layouts as iPortUSB2 under a different product key.
''' </summary>
<CLSCompliant(True)> _
Public Class i2cStick2
    Inherits iPortUSB2

    'Device Class Name
    'Overrides Class inheritance
    Overrides ReadOnly Property ClassName() As String
        Get
            Return ("GALSAREN.iPort.i2cStick2")
        End Get
    End Property

    'Serial Number
    'Overrides Class inheritance
    Public Overrides ReadOnly Property SerialNumber() As String
        Get
            SyncLock (cvSerialPort)
                'Serial Number is Unknown
                If (MyBase.SerialNumber = "Unknown" AndAlso cvOpenConnectionComplete = True) Then
                    'Open Registry - Local Machine
                    Dim rk As RegistryKey
                    ' Differs from iPortUSB2 only in this key path and in the two paths built from
                    ' it below.
                    Dim sk1 As String = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0209"
                    rk = Registry.LocalMachine.OpenSubKey(sk1, False)
                    If Not rk Is Nothing Then
                        Try
                            'Open Registry Key - Enum\USB 
                            Dim SKN() As String = rk.GetSubKeyNames
                            For a = 0 To SKN.Length - 1
                                Dim strSKN As String = SKN(a)
                                ' Composite-interface layout, with "_00" appended to the instance
                                ' name as in iPortUSB2.
                                sk1 = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0209&Mi_00\" + strSKN + "_00\Device Parameters"
                                Dim rk2 As RegistryKey
                                rk2 = Registry.LocalMachine.OpenSubKey(sk1, False)
                                If Not rk2 Is Nothing Then
                                    Try
                                        'Read Entry - PortName
                                        If (CStr(rk2.GetValue("PortName")).ToUpper = cvPortName.ToUpper) Then
                                            cvSerialNumber = strSKN
                                            Exit For
                                        End If
                                    Catch
                                    Finally
                                        rk2.Close()
                                    End Try
                                End If
                                ' Plain device layout, tried after the interface entry for the
                                ' same instance.
                                sk1 = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0209\" + strSKN + "\Device Parameters"
                                rk2 = Registry.LocalMachine.OpenSubKey(sk1, False)
                                If Not rk2 Is Nothing Then
                                    Try
                                        'Read Entry - PortName
                                        If (CStr(rk2.GetValue("PortName")).ToUpper = cvPortName.ToUpper) Then
                                            cvSerialNumber = strSKN
                                            Exit For
                                        End If
                                    Catch
                                    Finally
                                        rk2.Close()
                                    End Try
                                End If
                            Next
                        Finally
                            rk.Close()
                        End Try
                    End If
                End If
                ' May still return "Unknown" when no level of the chain found a matching PortName.
                Return (cvSerialNumber)
            End SyncLock
        End Get
    End Property

    'Cmd Line Response Event Handler
    'Overrides Class inheritance
    Protected Overrides Function OnResponseFrame(ByVal sender As Object) As Boolean
        Dim strResponse As String = cvResponseStr
        If (MyBase.OnResponseFrame(sender) = False) Then
            Return False
        End If
        ' Repeats the reset after every base handler has run, so this class's cache is cleared on
        ' an early "/CCC" as well.
        If (strResponse = "/CCC" AndAlso cvOpenConnectionComplete = False) Then
            cvSerialNumber = "Unknown"
        End If
        Return True
    End Function

End Class
