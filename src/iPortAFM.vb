Imports Microsoft.VisualBasic
Imports Microsoft.Win32

''' <summary>
''' Adds baud rate, I2C clock, bus time-out and /INT line handling to iPortAI. Clock and time-out
''' commands go only to adapter types 203, 204 and 207, and /INT commands only to 203 and 204.
''' </summary>
<CLSCompliant(True)> Public Class iPortAFM
    Inherits iPortAI

#Region "iPort AFM Public: Types"

    ' Asynchronous Interrupt (Notification and Receive) State Values Enumeration.
    Public Enum IntSignalValue As Integer
        ''' <summary>
        ''' Unknown means no reply has set the state yet. The IntSignalState setter rejects it.
        ''' </summary>
        Unknown
        Release
        Assert
    End Enum

    ' Builtin Baud Rate Values Enumeration.
    Public Enum BaudRateValue As Integer
        ''' <summary>
        ''' ResetClassVars restores this value, and OpenPartII sends no baud command for it.
        ''' </summary>
        B19200 = 19200         ' Default
        B57600 = 57600
        B115200 = 115200
    End Enum

    ' Builtin I2C Bus Clock Values Enumeration.
    Public Enum ClockRateValue As Integer
        ''' <summary>
        ''' Order matters: ClockRate and OpenPartII send /K0, /K1, /K2 and /K3 for C23, C86, C100
        ''' and C400.
        ''' </summary>
        C23       ' Firmware internal, adapter toolset provided only :-)
        C86       ' Firmware internal, adapter toolset provided only :-)
        C100      ' I2C Standard Default (Synchronous I2C READ/WRITE Master)
        C400      ' I2C Extended for Fast/SPI/DeviceNet (Synchronous I2C READ/WRITE Master)
    End Enum

#End Region

#Region "iPort AFM Public: Class Events"

    ' Asynchronous Interrupt Signal State Changed 
    Public Event InterruptSignalChanged(ByVal sender As Object, ByVal CmdID As Object, ByVal SignalState As Object)

#End Region

#Region "iPort AFM Private: Class Variables"

    ''' <summary>
    ''' These initial values must match the ones ResetClassVars restores.
    ''' </summary>
    Private cvBaudRate As BaudRateValue = BaudRateValue.B19200
    Private cvClockRate As ClockRateValue = ClockRateValue.C100
    Private cvIntMonitorEnabled As Boolean = False
    Private cvIntInputState As IntSignalValue = IntSignalValue.Unknown
    Private cvIntOutputState As IntSignalValue = IntSignalValue.Release
    Private cvI2CTimeOut As UInt16 = 10000        ' msec, valid range (0...32767)
    ''' <summary>
    ''' OnResponseFrame sets this when a baud change reply arrives; OpenPartII polls it.
    ''' </summary>
    Private cvBaudChangeComplete As Boolean = False

#End Region

#Region "iPort AFM Public: Class Methods"

    ' Open A Serial Port for Communications and Initialize USB-I2C AFM Resources...
    Public Overloads Sub Open(ByVal CmdID As Long, ByVal PortName As String, ByVal BaudRate As BaudRateValue, ByVal TimeOut As Long)

        'Exercise the Open Port logic in the base class.
        If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Open(" & CmdID.ToString & "," & PortName & ", " & BaudRate.ToString & ", " & TimeOut.ToString & ").", Threading.Thread.CurrentThread.ManagedThreadId)
        OpenPortCommon(PortName)

        'Perform the Open Port logic specific to this class.
        Try
            Threading.Monitor.Enter(cvSerialPort)                   ' Gain thread synchronization lock...

            ' Open does not clear this flag. Adapter setup continues on a thread pool thread after
            ' Open returns.
            cvOpInProgress = True                                   ' Block other operations until this operation completes...
            cvCmdID = CmdID                                         ' Save this operations' command unique identifier token...
            cvPortName = PortName                                   ' Save the VCP port used to access the adapter...
            cvBaudRate = BaudRate                                   ' Save the BaudRate for use later...
            ' The same TimeOut later bounds the OpenPartII wait loops, which count one pass per
            ' millisecond.
            cvResponseTimer.Interval = TimeOut                      ' Save this operations' timeout interval...
            cvSerialPort.WriteTimeout = CInt(TimeOut)               ' Initialize serial port write timeout interval...

            ' Kickoff a thread to handle adapter initialization. 
            Threading.ThreadPool.QueueUserWorkItem(AddressOf OpenWorkerThread)

        Finally
            Threading.Monitor.Exit(cvSerialPort)                    ' Release thread synchronization lock...
        End Try
    End Sub

    'Define the version of the Open method that will be inherited.
    Public Overrides Sub Open(ByVal CmdID As Long, ByVal PortName As String, ByVal TimeOut As Long)

        ' Exercise the alternate version the Open method.
        If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Open(" & CmdID.ToString & "," & PortName & ").", Threading.Thread.CurrentThread.ManagedThreadId)
        ' The inherited three-argument Open selects 115200 rather than the 19200 field default, so
        ' OpenPartII sends /B2.
        Me.Open(CmdID, PortName, BaudRateValue.B115200, TimeOut)
    End Sub

    ' Close An Open Serial Port from Communications and Free USB-I2C AFM Resources...
    Public Shadows Sub Close(ByVal CmdID As Long, ByVal TimeOut As Long)

        Try
            Threading.Monitor.Enter(cvSerialPort)                   ' Gain thread synchronization lock...

            If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine("[T#{0}] CLASS:[" & cvPortName & "]Close(" & CmdID.ToString & ").", Threading.Thread.CurrentThread.ManagedThreadId)
            If cvSerialPort Is Nothing Then Throw New InvalidOperationException("Close failed, Serial Port does NOT exist.")
            If cvSerialPort.IsOpen = False Then Throw New InvalidOperationException("Close failed, Serial Port NOT Open.")
            ' Close throws rather than waiting when either cvOpInProgress or cvSlaveTxOIP is set.
            If cvOpInProgress = True Then Throw New InvalidOperationException("Close failed, Adapter Operation In Progress.")
            If cvSlaveTxOIP = True Then Throw New InvalidOperationException("Close failed, Adapter Operation In Progress.")

            ' Deactivate, reset, the adapters' interrupt line /INT (signal) state...
            If (cvAdapterType = 203) OrElse (cvAdapterType = 204) Then WriteCmd("/NR", False)

            ' The /NR release is written before this operation's command ID and flags are set.
            cvCmdID = CmdID                                         ' Save this operations' command unique identifier token...
            cvOpInProgress = True                                   ' Block other operations until this operation completes...
            cvAdapterEventCode = AdapterEventCodes.None             ' Clear the last time out or I2C Bus error code...
            cvResponseTimer.Interval = TimeOut                      ' Save this operations' timeout interval...
            cvSerialPort.WriteTimeout = CInt(TimeOut)               ' Initialize serial port write timeout interval...

            WriteCmd("/C", True)

        Finally
            Threading.Monitor.Exit(cvSerialPort)                    ' Release thread synchronization lock...
        End Try
    End Sub

    Public Overrides ReadOnly Property ClassName() As String
        Get
            Try
                Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...
                Return "GALSAREN.iPort.iPortAFM"

            Finally
                Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
            End Try
        End Get
    End Property

    Public Property ClockRate() As ClockRateValue
        Get
            Try
                Threading.Monitor.Enter(cvSerialPort)           ' Gain thread synchronization lock...
                Return cvClockRate

            Finally
                Threading.Monitor.Exit(cvSerialPort)            ' Release thread synchronization lock...
            End Try
        End Get
        'Validate and save a new I2C bus clock value.
        Set(ByVal Value As ClockRateValue)
            Try
                Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...
                ' The value is stored even when the port is closed or the adapter type gets no
                ' command; OpenPartII sends the stored value on the next open.
                cvClockRate = Value

                ' Save port state (post) changes...
                If cvSerialPort.IsOpen Then
                    ' Transfer the I2C bus clock rate to the adapter (firmware)...
                    If (cvAdapterType = 203) OrElse (cvAdapterType = 204) OrElse (cvAdapterType = 207) Then
                        ' The order of ClockRateValue maps to /K0 through /K3; OpenPartII uses the
                        ' same mapping.
                        Select Case Value
                            Case ClockRateValue.C23 : WriteCmd("/K0", False)
                            Case ClockRateValue.C86 : WriteCmd("/K1", False)
                            Case ClockRateValue.C100 : WriteCmd("/K2", False)
                            Case ClockRateValue.C400 : WriteCmd("/K3", False)
                        End Select
                    End If
                End If
            Finally
                Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
            End Try
        End Set
    End Property

    Public Property I2CBusTimeOut() As Integer
        Get
            Try
                Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...
                Return cvI2CTimeOut

            Finally
                Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
            End Try
        End Get
        ' Validate and save a new operation time-out value.
        Set(ByVal Value As Integer)
            ' Checked before the lock is taken, so a rejected value leaves both the stored value
            ' and the adapter unchanged. The range also keeps the CUShort conversion from
            ' overflowing.
            If (Value < 0) Or (Value > &H7FFF) Then Throw New ArgumentException("Invalid I2CBusTimeOut property value [" & Value.ToString & "], expected 0...32767 msec.")
            Try
                Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...
                cvI2CTimeOut = CUShort(Value)

                ' Save port state (post) changes...
                If cvSerialPort.IsOpen Then
                    ' Transfer the I2C bus time-out rate to the adapter (firmware)...
                    If (cvAdapterType = 203) OrElse (cvAdapterType = 204) OrElse (cvAdapterType = 207) Then
                        ' Sent as decimal milliseconds; 250 gives "/U250".
                        WriteCmd("/U" & Value.ToString, False)
                    End If
                End If
            Finally
                Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
            End Try
        End Set
    End Property

    Public Property IntMonitorEnabled() As Boolean
        Get
            Try
                Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...
                Return cvIntMonitorEnabled

            Finally
                Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
            End Try
        End Get
        'Validate and save a new interrupt monitoring value.
        Set(ByVal Value As Boolean)
            Try
                Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...
                cvIntMonitorEnabled = Value

                ' Save port state (post) changes...
                If cvSerialPort.IsOpen Then
                    ' Transfer the interrupt monitoring state to the adapter (firmware)...
                    If (cvAdapterType = 203) OrElse (cvAdapterType = 204) Then
                        If Value Then
                            WriteCmd("/N1", False)
                            ' /N1 goes first and cvIntMonitorEnabled is already True. The reply to
                            ' the /N query therefore overwrites this Release value and also raises
                            ' InterruptSignalChanged.
                            cvIntInputState = IntSignalValue.Release
                            WriteCmd("/N", False)
                        Else
                            ' Disabling leaves cvIntInputState as it was. From then on, each
                            ' IntSignalState read queries the adapter again.
                            WriteCmd("/N0", False)
                        End If
                    End If
                End If
            Finally
                Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
            End Try
        End Set
    End Property

    Public Property IntSignalState() As IntSignalValue
        Get
            Try
                Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...
                If cvSerialPort.IsOpen Then
                    If (cvAdapterType = 203) OrElse (cvAdapterType = 204) Then
                        ' With monitoring on, the cached state set by OnResponseFrame is returned
                        ' as is. With it off, /N is sent and the loop gives up after 100 passes of
                        ' a 1 ms sleep, taken outside the lock so that OnResponseFrame can store
                        ' the reply. Unknown is returned if no reply has set the state by then.
                        If cvIntMonitorEnabled = False Then
                            cvIntInputState = IntSignalValue.Unknown
                            WriteCmd("/N", False)

                            Dim idx As UInt16
                            While (cvIntInputState = IntSignalValue.Unknown) AndAlso (idx < 100)
                                idx = idx + 1US
                                Threading.Monitor.Exit(cvSerialPort)        ' Release thread synchronization lock...
                                Threading.Thread.Sleep(1)
                                Threading.Monitor.Enter(cvSerialPort)       ' Gain thread synchronization lock...
                            End While

                            If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:/INT Signal Status Response Time " & idx.ToString & " msec.", Threading.Thread.CurrentThread.ManagedThreadId)
                        End If
                        Return cvIntInputState
                    End If
                End If
                ' A closed port, or an adapter type other than 203 or 204, always gives Unknown.
                Return IntSignalValue.Unknown
            Finally
                Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
            End Try
        End Get
        Set(ByVal Value As IntSignalValue)
            ' Rejected before the lock is taken, so only Assert or Release is ever stored as the
            ' output state.
            If Value = IntSignalValue.Unknown Then Throw New ArgumentException("Invalid IntSignalState property value [" & Value.ToString() & "], expected Assert or Release.")
            Try
                Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...
                ' Stored even when the port is closed; OpenPartII drives /NA or /NR from this
                ' value on the next open.
                cvIntOutputState = Value

                ' Save port state (post) changes...
                If cvSerialPort.IsOpen Then
                    If (cvAdapterType = 203) OrElse (cvAdapterType = 204) Then
                        If Value = IntSignalValue.Assert Then
                            WriteCmd("/NA", False)
                        Else
                            WriteCmd("/NR", False)
                        End If
                    End If
                End If
            Finally
                Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
            End Try
        End Set
    End Property

#End Region

#Region "iPort AFM Private: Class Methods"

    ' Restore Class Variables to Orginal Values.
    Protected Overrides Sub ResetClassVars()

        ' Call class variable reset for (inherited from) the base class.
        MyBase.ResetClassVars()

        ' Reset class variables of the class identified by the ClassName(function).
        cvBaudRate = BaudRateValue.B19200
        ' These values mirror the field initializers.
        cvClockRate = ClockRateValue.C100
        cvIntMonitorEnabled = False
        cvIntInputState = IntSignalValue.Unknown
        cvIntOutputState = IntSignalValue.Release
        cvI2CTimeOut = 10000           'msec, valid range (0...32767)

        cvBaudChangeComplete = False
    End Sub

    ' Open a Serial Port for Communications and Initialize USB-AFM Resources...
    Private Sub OpenWorkerThread(ByVal stateInfo As Object)

        If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine("[T#{0}] CLASS:[" & cvPortName & "]OpenWorkerThread() Started.", Threading.Thread.CurrentThread.ManagedThreadId)
        OpenPartII()
    End Sub

    ' Open a Serial Port for Communications and Initialize USB-AFM Resources...
    Private Sub OpenPartII()

        If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine("[T#{0}] CLASS:[" & cvPortName & "]OpenPartII() Started.", Threading.Thread.CurrentThread.ManagedThreadId)
        OpenCommon()

        ' Cache the adapter type.
        Dim adapterID As Short
        Try
            Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...

            ' Copied once under the lock, after OpenCommon returns; every later type check in this
            ' method uses the copy.
            adapterID = cvAdapterType
        Finally
            Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
        End Try

        ' Adapter types 203, 204 and 207 provide the enhanced features.
        If (adapterID = 203) OrElse (adapterID = 204) OrElse (adapterID = 207) Then
            If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Activating [" & adapterID.ToString & "] Enhanced Features.", Threading.Thread.CurrentThread.ManagedThreadId)

            ' Change the serial port baud rate from the adapters default, to the user selected or default iPort driver value.
            Dim idx As Integer
            ' Only a rate other than 19200 sends a /B command. At 19200, no baud command is sent
            ' and no wait takes place.
            If cvBaudRate <> BaudRateValue.B19200 Then
                If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Upgrading Serial Port Baud Rate.", Threading.Thread.CurrentThread.ManagedThreadId)
                ' Set True first. A BaudRateValue cast from any other integer sends no command,
                ' and the wait below then ends on its first pass.
                cvBaudChangeComplete = True
                If cvBaudRate = BaudRateValue.B57600 Then
                    cvBaudChangeComplete = False
                    WriteCmd("/B1", False)
                ElseIf cvBaudRate = BaudRateValue.B115200 Then
                    cvBaudChangeComplete = False
                    WriteCmd("/B2", False)
                End If

                idx = 0
                ' Waits about one millisecond per pass, for up to cvResponseTimer.Interval passes;
                ' a TimeOut of 2000 allows roughly 2 seconds. The lock is taken and released on
                ' each pass, before the Sleep, so OnResponseFrame can set cvBaudChangeComplete in
                ' between. Exit While inside the Try still runs the Finally, so the lock is
                ' released on success too. When no reply arrives, no exception is raised and setup
                ' goes on with the remaining commands.
                While idx < cvResponseTimer.Interval
                    Try
                        Threading.Monitor.Enter(cvSerialPort)   ' Gain thread synchronization lock...
                        If cvBaudChangeComplete Then Exit While

                    Finally
                        Threading.Monitor.Exit(cvSerialPort)    ' Release thread synchronization lock...
                    End Try
                    idx = idx + 1
                    Threading.Thread.Sleep(1)
                End While
                If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Baud Rate Change Response Time " & idx.ToString & " msec.", Threading.Thread.CurrentThread.ManagedThreadId)
            End If

            ' Initialize the I2C bus clock rate in the adapter.
            If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Initializing I2C Bus Clock Rate.", Threading.Thread.CurrentThread.ManagedThreadId)
            Try
                Threading.Monitor.Enter(cvSerialPort)           ' Gain thread synchronization lock...

                ' The clock and time-out commands follow the baud wait, so they go out at the rate
                ' the adapter switched to.
                Select Case cvClockRate
                    Case ClockRateValue.C23 : WriteCmd("/K0", False)
                    Case ClockRateValue.C86 : WriteCmd("/K1", False)
                    Case ClockRateValue.C100 : WriteCmd("/K2", False)
                    Case ClockRateValue.C400 : WriteCmd("/K3", False)
                End Select
            Finally
                Threading.Monitor.Exit(cvSerialPort)            ' Release thread synchronization lock...
            End Try

            ' Initialize the I2C bus time-out value in the adapter.
            If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Initializing I2C Bus Time-Out.", Threading.Thread.CurrentThread.ManagedThreadId)
            Try
                Threading.Monitor.Enter(cvSerialPort)           ' Gain thread synchronization lock...

                ' Sent as a decimal string; the default gives "/U10000".
                WriteCmd("/U" & cvI2CTimeOut.ToString, False)
            Finally
                Threading.Monitor.Exit(cvSerialPort)            ' Release thread synchronization lock...
            End Try

            ' Type 207 gets the clock and time-out commands, but not the /INT commands below.
            If (adapterID = 203) OrElse (adapterID = 204) Then
                ' Initialize the interrupt signal state in the adapter.
                If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Initializing /INT Signal State.", Threading.Thread.CurrentThread.ManagedThreadId)
                Try
                    Threading.Monitor.Enter(cvSerialPort)       ' Gain thread synchronization lock...

                    ' The output line is driven to the stored state before the input state is
                    ' read.
                    If cvIntOutputState = IntSignalValue.Assert Then
                        WriteCmd("/NA", False)
                    Else
                        WriteCmd("/NR", False)
                    End If
                Finally
                    Threading.Monitor.Exit(cvSerialPort)        ' Release thread synchronization lock...
                End Try

                ' Acquire the interrupt signal (state) in the adapter.
                If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Acquiring /INT Signal Status.", Threading.Thread.CurrentThread.ManagedThreadId)
                cvIntInputState = IntSignalValue.Unknown
                Dim intMonStatus As Boolean = cvIntMonitorEnabled
                ' Monitoring is switched off in the field only, so the /N reply updates
                ' cvIntInputState without raising InterruptSignalChanged or calling
                ' SignalIntEvent. The saved value is put back after the wait.
                cvIntMonitorEnabled = False
                WriteCmd("/N", False)

                idx = 0
                While idx < cvResponseTimer.Interval
                    Try
                        Threading.Monitor.Enter(cvSerialPort)   ' Gain thread synchronization lock...
                        If cvIntInputState <> IntSignalValue.Unknown Then Exit While
                    Finally
                        Threading.Monitor.Exit(cvSerialPort)    ' Release thread synchronization lock...
                    End Try
                    idx = idx + 1
                    Threading.Thread.Sleep(1)
                End While
                ' Restored whether or not a reply arrived. The adapter is told the monitoring
                ' state only after /O, further down.
                cvIntMonitorEnabled = intMonStatus

                If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:/INT Signal Status Response Time " & idx.ToString & " msec.", Threading.Thread.CurrentThread.ManagedThreadId)
            End If

            ' Acquire the adapters otherwise unknown firmware version.
            If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Acquiring Firmware Version.", Threading.Thread.CurrentThread.ManagedThreadId)
            ' Not waited for. OnResponseFrame stores the reply as cvFirmwareVersion whenever it
            ' arrives.
            WriteCmd("/V", False)
        End If

        ' An adapter type of 0 skips /O. The response timer is restarted with a 5 ms interval
        ' instead.
        If adapterID <> 0 Then
            ' Not all iPort code versions will return a response to an open command (S/B fixed in V1.3.3 and above).
            If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Issuing Adapter Open Command.", Threading.Thread.CurrentThread.ManagedThreadId)
            WriteCmd("/O", True)

            ' iPort Adapters with new calibration facility will NOT return a response to the open command until calibration is complete.
            If (adapterID = 203) OrElse (adapterID = 204) Then
                ' Initialize the interrupt signal state in the adapter.
                If (cvDebugMode = DebugModeValue.Command_Response_Threads) Then Console.WriteLine("[T#{0}] CLASS:Initializing /INT Signal Monitor Enable.", Threading.Thread.CurrentThread.ManagedThreadId)
                Try
                    Threading.Monitor.Enter(cvSerialPort)       ' Gain thread synchronization lock...

                    ' /N1 or /N0 is sent only after /O. Per the comment above, types 203 and 204
                    ' do not answer /O until calibration is complete.
                    If cvIntMonitorEnabled Then
                        WriteCmd("/N1", False)
                    Else
                        WriteCmd("/N0", False)
                    End If
                Finally
                    Threading.Monitor.Exit(cvSerialPort)        ' Release thread synchronization lock...
                End Try
            End If
        Else    ' AFM code responses to open command is unknown, do NOT expect a response, start a short timer instead.
            cvResponseTimer.Interval = 5
            cvResponseTimer.Start()
        End If
    End Sub

    ' USB-AFM Asynchronous Serial Port Response Receive Event Handler.
    Protected Overrides Function OnResponseFrame(ByVal sender As Object) As Boolean

        ' The base class sees every frame first. When it returns True, nothing here runs and True
        ' is passed on.
        If MyBase.OnResponseFrame(sender) = False Then
            Select Case cvResponseCode
                ' Response code = /INT (signal) is 'asserted'.
                Case &H2F4E5341&
                    ' The state is stored under the lock even when monitoring is off, because the
                    ' IntSignalState and OpenPartII queries rely on it. Events are raised only
                    ' after the lock is released.
                    Dim handleEvent As Boolean
                    Try
                        Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...

                        cvIntInputState = IntSignalValue.Assert
                        cvAdapterEventCode = AdapterEventCodes.Assert
                        handleEvent = cvIntMonitorEnabled                   ' Handle event when monitoring is enabled.
                    Finally
                        Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
                    End Try
                    If handleEvent Then
                        SignalIntEvent(sender, CShort(cvAdapterEventCode))              ' Send to any open file i* handles.
                        ' CmdID is always 0 for these notifications.
                        RaiseEvent InterruptSignalChanged(Me, 0&, cvIntInputState)      ' Send to all wait handles that are NOT opened.
                    End If
                ' Response = /INT (signal) is 'Released'.
                Case &H2F4E5352&
                    Dim handleEvent As Boolean
                    Try
                        Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...

                        cvIntInputState = IntSignalValue.Release
                        cvAdapterEventCode = AdapterEventCodes.Release
                        handleEvent = cvIntMonitorEnabled                   ' Handle event when monitoring is enabled.
                    Finally
                        Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
                    End Try
                    If handleEvent Then
                        SignalIntEvent(sender, CShort(cvAdapterEventCode))              ' Send to any open file i* handles.
                        RaiseEvent InterruptSignalChanged(Me, 0&, cvIntInputState)      ' Send to all wait handles that are NOT opened.
                    End If
                ' Baud Rate Changed 19200
                Case &H2F424330&
                    ' The timer is stopped and the port's BaudRate is switched before the
                    ' completion flag is set. OpenPartII therefore sees the flag only once the
                    ' port already runs at the adapter's new rate.
                    cvResponseTimer.Stop()
                    cvSerialPort.BaudRate = BaudRateValue.B19200
                    Try
                        Threading.Monitor.Enter(cvSerialPort)   ' Gain thread synchronization lock...
                        cvBaudChangeComplete = True
                    Finally
                        Threading.Monitor.Exit(cvSerialPort)    ' Release thread synchronization lock...
                    End Try
                ' Baud Rate Changed 57600
                Case &H2F424331&
                    cvResponseTimer.Stop()
                    cvSerialPort.BaudRate = BaudRateValue.B57600
                    Try
                        Threading.Monitor.Enter(cvSerialPort)   ' Gain thread synchronization lock...
                        cvBaudChangeComplete = True
                    Finally
                        Threading.Monitor.Exit(cvSerialPort)    ' Release thread synchronization lock...
                    End Try
                ' Baud Rate Changed 115200
                Case &H2F424332&
                    cvResponseTimer.Stop()
                    cvSerialPort.BaudRate = BaudRateValue.B115200
                    Try
                        Threading.Monitor.Enter(cvSerialPort)   ' Gain thread synchronization lock...
                        cvBaudChangeComplete = True
                    Finally
                        Threading.Monitor.Exit(cvSerialPort)    ' Release thread synchronization lock...
                    End Try
                ' Version Get command.
                Case &H2F564343&
                    cvResponseTimer.Stop()
                    Try
                        Threading.Monitor.Enter(cvSerialPort)   ' Gain thread synchronization lock...
                        ' Keeps the reply from its fifth character on; an 8 character reply yields
                        ' its last 4 characters.
                        cvFirmwareVersion = cvResponseStr.Substring(4)
                    Finally
                        Threading.Monitor.Exit(cvSerialPort)    ' Release thread synchronization lock...
                    End Try
                ' Unmatched codes return False so the caller knows the frame was not handled here.
                ' Matched codes fall through to Return True.
                Case Else   ' response not handled, AFM must handle this unhandled response...
                    Return False
            End Select
        End If
        Return True
    End Function

#End Region

End Class

''' <summary>
''' Adds a serial number lookup, found by matching this port name against the Windows Registry.
''' </summary>
<CLSCompliant(True)> Public Class iPortUSB
    Inherits iPortAFM

#Region "AFM Plus Functions Class Variables"

    ''' <summary>
    ''' "Unknown" marks a serial number that was not found; i2cStick compares against this exact
    ''' text.
    ''' </summary>
    Protected Friend cvSerialNumber As String = "Unknown"

#End Region

#Region "AFM Plus Functions Class Methods"

    Public Overrides ReadOnly Property ClassName() As String
        Get
            Return "GALSAREN.iPort.iPortUSB"
        End Get
    End Property

    Public Overridable ReadOnly Property SerialNumber() As String
        Get
            Try
                Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...
                ' Reset on every read, so a serial number is returned only if the registry search
                ' matches now and cvOpenConnectionComplete is set.
                cvSerialNumber = "Unknown"
                If cvOpenConnectionComplete Then
                    Dim regKey As String

                    ' Obtain 16 character USB device serial number corresponding to this port name from the Windows Registry...
                    regKey = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0204"
                    ' Opened read-only. Each subkey name is a candidate serial number. Two key
                    ' layouts are tried per candidate, the &Mi_00 path with an "_00" suffix and
                    ' then the plain path. The first PortName matching cvPortName, ignoring case,
                    ' wins.
                    Dim devices As RegistryKey = Registry.LocalMachine.OpenSubKey(regKey, False)
                    If devices IsNot Nothing Then
                        Try
                            ' Get the serial numbers for all open Adapters.
                            Dim id As String
                            Dim registryPortName As String
                            Dim instance As Integer
                            Dim serialNumberList() As String = devices.GetSubKeyNames

                            'Scan the devices list for the one with a matching port name.
                            For instance = 0 To serialNumberList.Length - 1
                                id = serialNumberList(instance)
                                regKey = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0204&Mi_00\" & id & "_00\Device Parameters"
                                Dim deviceKey As RegistryKey = Registry.LocalMachine.OpenSubKey(regKey, False)
                                If deviceKey IsNot Nothing Then
                                    Try
                                        ' A missing or non-string PortName makes this throw. The
                                        ' Catch swallows it and the scan moves on to the next key.
                                        registryPortName = CType(deviceKey.GetValue("PortName"), String)
                                        If registryPortName.ToUpper = cvPortName.ToUpper Then
                                            cvSerialNumber = id
                                            Exit For
                                        End If
                                    Catch
                                    Finally
                                        ' Runs on Exit For as well, so a matched key is still
                                        ' closed.
                                        deviceKey.Close()
                                    End Try
                                End If
                                regKey = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0204\" & id & "\Device Parameters"
                                deviceKey = Registry.LocalMachine.OpenSubKey(regKey, False)
                                If deviceKey IsNot Nothing Then
                                    Try
                                        registryPortName = CType(deviceKey.GetValue("PortName"), String)
                                        If registryPortName.ToUpper = cvPortName.ToUpper Then
                                            cvSerialNumber = id
                                            Exit For
                                        End If
                                    Catch
                                    Finally
                                        deviceKey.Close()
                                    End Try
                                End If
                            Next
                        Finally
                            devices.Close()
                        End Try
                    End If
                End If
                Return cvSerialNumber
            Finally
                Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
            End Try
        End Get
    End Property

    ' USB-AFM Asynchronous Serial Port Response Receive Event Handler.
    Protected Overrides Function OnResponseFrame(ByVal sender As Object) As Boolean

        ' Copied before the base handler runs, so the check below uses the frame as received.
        Dim strResponse As String = cvResponseStr

        ' Call the base (parent) class response frame handler to complete standard command processing logic.
        If MyBase.OnResponseFrame(sender) = False Then Return False

        ' Response = /CCC while not connected; forget the cached serial number.
        If (strResponse = "/CCC") AndAlso cvOpenConnectionComplete = False Then cvSerialNumber = "Unknown"

        Return True
    End Function

#End Region

End Class

<CLSCompliant(True)> Public Class i2cStick
    Inherits iPortUSB

    ''' <summary>
    ''' Returns a constant, so no lock is taken, unlike the iPortAFM version.
    ''' </summary>
    Public Overrides ReadOnly Property ClassName() As String
        Get
            Return "GALSAREN.iPort.i2cStick"
        End Get
    End Property

    Public Overrides ReadOnly Property SerialNumber() As String
        Get
            Try
                Threading.Monitor.Enter(cvSerialPort)               ' Gain thread synchronization lock...
                ' Monitor.Enter is re-entrant for the same thread, so the base property's own lock
                ' does not block here. The Pid_0207 keys are searched only when the Pid_0204
                ' search found nothing.
                If (MyBase.SerialNumber = "Unknown") AndAlso (cvOpenConnectionComplete = True) Then
                    Dim regKey As String

                    ' Obtain 16 character USB device serial number corresponding to this port name from the Windows Registry...
                    regKey = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0207"
                    Dim devices As RegistryKey = Registry.LocalMachine.OpenSubKey(regKey, False)
                    If devices IsNot Nothing Then
                        Try
                            ' Get the serial numbers for all open Adapters.
                            Dim id As String
                            Dim registryPortName As String
                            Dim instance As Integer
                            Dim serialNumberList() As String = devices.GetSubKeyNames

                            'Scan the devices list for the one with a matching port name.
                            For instance = 0 To serialNumberList.Length - 1
                                id = serialNumberList(instance)
                                regKey = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0207&Mi_00\" & id & "_00\Device Parameters"
                                Dim deviceKey As RegistryKey = Registry.LocalMachine.OpenSubKey(regKey, False)
                                If deviceKey IsNot Nothing Then
                                    Try
                                        registryPortName = CType(deviceKey.GetValue("PortName"), String)
                                        If registryPortName.ToUpper = cvPortName.ToUpper Then
                                            cvSerialNumber = id
                                            Exit For
                                        End If
                                    Catch
                                    Finally
                                        deviceKey.Close()
                                    End Try
                                End If
                                regKey = "SYSTEM\CurrentControlSet\Enum\USB\Vid_0e34&Pid_0207\" & id & "\Device Parameters"
                                deviceKey = Registry.LocalMachine.OpenSubKey(regKey, False)
                                If deviceKey IsNot Nothing Then
                                    Try
                                        registryPortName = CType(deviceKey.GetValue("PortName"), String)
                                        If registryPortName.ToUpper = cvPortName.ToUpper Then
                                            cvSerialNumber = id
                                            Exit For
                                        End If
                                    Catch
                                    Finally
                                        deviceKey.Close()
                                    End Try
                                End If
                            Next
                        Finally
                            devices.Close()
                        End Try
                    End If
                End If
                Return cvSerialNumber
            Finally
                Threading.Monitor.Exit(cvSerialPort)                ' Release thread synchronization lock...
            End Try
        End Get
    End Property

    ' USB-AFM Asynchronous Serial Port Response Receive Event Handler.
    Protected Overrides Function OnResponseFrame(ByVal sender As Object) As Boolean

        Dim strResponse As String = cvResponseStr

        ' Call the base (parent) class response frame handler to complete standard command processing logic.
        If MyBase.OnResponseFrame(sender) = False Then Return False

        ' Response = /CCC while not connected; forget the cached serial number.
        If (strResponse = "/CCC") AndAlso (cvOpenConnectionComplete = False) Then cvSerialNumber = "Unknown"

        Return True
    End Function
End Class

''' <summary>
''' Differs from i2cStick only in the name that ClassName returns.
''' </summary>
<CLSCompliant(True)> Public Class ASCII
    Inherits i2cStick

    ' i*Terminal class returns this string as The Product Name.
    Public Overrides ReadOnly Property ClassName() As String
        Get
            Return "GALSAREN.iPort.ASCII"
        End Get
    End Property

End Class
