' Drives an I2C bus adapter over a serial port by sending short ASCII command lines and turning
' the adapter's reply lines into state changes and events. Callers start an operation with Open,
' Close, MasterTx, MasterRx, MasterTxRx or SlaveTx. Each of these sets the busy flag, arms a
' response timer and writes its command through WriteCmd. Replies arrive on the serial port's
' event thread in OnDataReceived, which splits them into lines, packs each line's first four
' characters into a code and hands it to OnResponseFrame; the matching case there clears the busy
' flag and raises AdapterEvent plus a specific event. If no reply arrives before the timer
' elapses, OnTimeOut closes the port, resets state and raises TimedOut, while received data is
' read back afterward with GetMasterRxData or GetSlaveRxData.
Option Explicit On 

Imports System.IO.Ports
Imports System.Text
Imports System.Threading
Imports System.Timers

''' <summary>
''' Every public member and response handler takes Monitor on cvSerialPort before touching shared
''' fields, so that object is the lock as well as the port. It is assigned only in the constructor
''' and must stay the same object for the locks to match. Monitor is reentrant, so a locked member
''' may call WriteCmd or another locked member on the same thread.
''' </summary>
<CLSCompliant(True)> Public Class iPortAI

    'iPortAIbase Version Value
    Private Const Version As String = "02.1"

    'Response String Type Identifier Codes
    Private Const rcOCC As Integer = &H2F4F4343                                     'Open Complete
    ''' <summary>
    ''' OnDataReceived builds cvResponseCode from a reply's first four characters with the first
    ''' character in the highest byte. Each constant here must equal those four character codes
    ''' packed in the same order for its case in OnResponseFrame to match.
    ''' </summary>
    Private Const rcCCC As Integer = &H2F434343                                     'Close Complete
    Private Const rcMTC As Integer = &H2F4D5443                                     'Master Transmit Complete 
    Private Const rcMRC As Integer = &H2F4D5243                                     'Master Receive Complete 
    Private Const rcAI As Integer = &H2F414920                                      'Adapter Information Response (Type 202, w/Firmware Version)
    Private Const rcAFM As Integer = &H2F41464D                                     'Adapter Information Response (Type 203, Firmware "AFM-16Ax ")        
    Private Const rcUSB As Integer = &H2F555342                                     'Adapter Information Response (Type 204, Firmware "Artemis")        
    Private Const rcSTK As Integer = &H69326353                                     'Adapter Information Response (Type 207, Firmware "StickIt USB")        
    Private Const rcSTC As Integer = &H2F535443                                     'Slave Transmit Complete 
    Private Const rcSNA As Integer = &H2F534E41                                     'Slave Not Acknowledging 
    Private Const rcI81 As Integer = &H2F493831                                     'Adapter Busy 
    Private Const rcI83 As Integer = &H2F493833                                     'Bus Abritration Loss 
    Private Const rcSRC As Integer = &H2F535243                                     'Slave Receive Complete 
    Private Const rcGRC As Integer = &H2F475243                                     'General Call Slave Receive Complete 
    Private Const rcSTR As Integer = &H2F535452                                     'Slave Transmit Request 
    '                   Error                                                       'Response Codes
    Private Const rcI84 As Integer = &H2F493834                                     'Bus Error 
    ''' <summary>
    ''' The codes in this error group, starting with rcI84, all take the shared block at the end of
    ''' OnResponseFrame, which stops the timer, clears both busy flags and raises ErrorDetect.
    ''' </summary>
    Private Const rcI85 As Integer = &H2F493835                                     'Bus Timeout 
    Private Const rcI88 As Integer = &H2F493838                                     'Connection Closed 
    Private Const rcI89 As Integer = &H2F493839                                     'Invalid Command Argument 
    Private Const rcI8A As Integer = &H2F493841                                     'Slave Transmit Not Requested 
    Private Const rcI8F As Integer = &H2F493846                                     'Invalid Command 
    Private Const rcI90 As Integer = &H2F493930                                     'Receive Buffer Overflow

    'Access to Class Variables is Thread-Safe (CV prefix)
    Protected Friend cvSerialPort As SerialPort                                     'Physical I2C Bus Adapter Interface
    ''' <summary>
    ''' Armed by WriteCmd whenever a reply is expected and stopped by each solicited reply case in
    ''' OnResponseFrame; if it elapses, OnTimeOut ends the session. Its Interval is also the pass
    ''' limit for the adapter-type wait in OpenCommon.
    ''' </summary>
    Protected Friend cvResponseTimer As System.Timers.Timer                         'Auto Response Timeout Monitor
    ''' <summary>
    ''' Holds the reply line currently being dispatched, without its terminator; the receive-data
    ''' cases read everything after the first four characters from here.
    ''' </summary>
    Protected Friend cvResponseStr As String = ""                                   'Most Recent Adapter Response String
    ''' <summary>
    ''' Zero until an adapter information reply identifies the hardware; OpenCommon and Open both
    ''' treat zero as no adapter found.
    ''' </summary>
    Protected Friend cvAdapterType As Short = 0                                             'Most Recent Adapter Information Type
    Protected Friend cvPortName As String = "Unknown"                               'Most Recent Adapter Port Name
    Protected Friend cvFirmwareVersion As String = "Unknown"                        'Most Recent Firmware Version
    ''' <summary>
    ''' Kept across ResetClassVars, so a value set while closed is sent to the adapter by OpenCommon
    ''' on the next Open.
    ''' </summary>
    Private cvMyAddress As Short = 110                                              'I2C Slave Adapter Address
    Private cvGeneralCallEnable As Boolean = False                                  'Enable (true)/Disable Adapter's Receipt of General Call
    ''' <summary>
    ''' Accumulates raw received text between DataReceived events until a full line is present; only
    ''' OnDataReceived and ResetClassVars touch it, and it is not locked.
    ''' </summary>
    Private cvDataRxStr As String = ""                                              'String(s) Received So Far
    ''' <summary>
    ''' Packed four-character identifier of the latest reply, compared against the rc constants in
    ''' OnResponseFrame.
    ''' </summary>
    Protected Friend cvResponseCode As Long = 0                                             'Most Recent Response Code

    ''' <summary>
    ''' Set when a command is issued and cleared by the reply, error or timeout that ends it; while
    ''' set, Open, Close and the three master operations refuse to start.
    ''' </summary>
    Protected Friend cvOpInProgress As Boolean = False                                      'An Adapter Operation is In Progress
    Protected Friend cvCmdID As Long = 0                                                    'Most Recent Command ID
    ''' <summary>
    ''' Set when the adapter reports a slave transmit request, and cleared by slave transmit
    ''' completion, an error reply, an open-complete reply or a reset. While set, SlaveTx is the
    ''' only transfer that can start.
    ''' </summary>
    Protected Friend cvSlaveTxOIP As Boolean = False                                        'I2C Slave Transmit Operation In Progress
    ''' <summary>
    ''' Tells the master transmit reply to chain into a receive instead of finishing; cvMTxRxCount
    ''' and cvMTxRxDoStop hold that receive's byte count and stop choice until then.
    ''' </summary>
    Protected Friend cvMTxRxInProgress As Boolean = False                                   'MTxRx - Master Tx followed by Rx.
    Private cvMTxRxCount As UShort = 0                                             'MTxRx - Count to Rx.
    Private cvMTxRxDoStop As Boolean = False                                        'MTxRx - Stop after Master Rx.

    ''' <summary>
    ''' Every specific event below is raised immediately after AdapterEvent with the same three
    ''' arguments, so a consumer can handle AdapterEvent alone and switch on EventCode. Unsolicited
    ''' slave and general call events carry a CmdID of 0. Events raised by reply handling and
    ''' timeouts run on the serial port's or the timer's worker thread, not the caller's.
    ''' </summary>
    Public Event OpenComplete(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)      'All Classes
    Public Event CloseComplete(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)     'All Classes
    Public Event MTxComplete(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)      'iPortAI and MCCBOOT Classes
    Public Event MRxComplete(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)      'iPortAI and MCCBOOT Classes
    Public Event MTxRxComplete(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)    'iPortAI and MCCBOOT Classes
    Public Event STxRequest(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)       'iPortAI Class and MCCBOOT (termination only)
    Public Event STxComplete(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)      'iPortAI Class
    Public Event SRxComplete(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)      'iPortAI Class
    Public Event GRxComplete(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)      'iPortAI Class and MCCBOOT (termination only)
    Public Event SlaveNotAcknowledging(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object) 'All Classes (except MCCUSB Class)
    Public Event ArbitrationLoss(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)      'All Classes (except MCCUSB Class)
    Public Event AdapterBusy(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)       'All Classes (except MCCUSB Class)
    Public Event TimedOut(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)         'All Classes
    Public Event ErrorDetect(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)      'All Classes
    Public Event AdapterEvent(ByVal sender As Object, ByVal CmdID As Object, ByVal EventCode As Object)     'All Classes
    ''' <summary>
    ''' Command_Response prints only the command and reply lines from WriteCmd and OnDataReceived;
    ''' Command_Response_Threads adds call tracing from the other methods.
    ''' </summary>
    Public Enum DebugModeValue
        None = 0                                                                            'No Debug Output
        Command_Response = 1                                                                'Command/Response Output Only
        Command_Response_Threads = 2                                                        'Command/Response Output and Thread ID
    End Enum
    Protected Friend cvDebugMode As DebugModeValue = DebugModeValue.None            'Debug Mode
    ''' <summary>
    ''' Members take consecutive values from zero in declaration order, and the AdapterEventCode
    ''' property exposes them as plain integers, so inserting or reordering members changes the
    ''' numbers callers see.
    ''' </summary>
    Public Enum AdapterEventCodes
        None
        OpenComplete
        NoResponse
        CloseComplete
        AdapterBusy
        NoSlaveAck
        BusAbritrationLoss
        MTxComplete
        MRxComplete
        MTxRxComplete
        SlaveRxComplete
        GenCallRxComplete
        SlaveTxRequest
        SlaveTxComplete
        Assert
        Release
        BusError
        BusTimeout
        ConnectionClosed
        InvalidCmdArg
        STxNotRequested
        InvalidCmd
        RxBufferOverflow
    End Enum
    ''' <summary>
    ''' Cleared to None when a command starts and set by the reply that ends it, so it reflects the
    ''' last completed or failed operation.
    ''' </summary>
    Protected Friend cvAdapterEventCode As AdapterEventCodes = AdapterEventCodes.None      'Most Recent Adapter Event Code
    ''' <summary>
    ''' Set only when the open-complete reply arrives, which is later than the serial port opening;
    ''' the master, slave and data-read members all require it.
    ''' </summary>
    Protected Friend cvOpenConnectionComplete As Boolean = False            'Open (true)/Closed (false).
    ''' <summary>
    ''' Raw reply text after the four-character code, with bytes written either as a tilde and two
    ''' hex digits or as literal characters. It is cleared when a new master receive starts and
    ''' decoded on demand by GetMasterRxData.
    ''' </summary>
    Protected Friend cvMasterRxData As String = ""                          'Master Receive Data String
    ''' <summary>
    ''' Raw slave or general call receive text in the same format, overwritten by each slave receive
    ''' reply and decoded by GetSlaveRxData.
    ''' </summary>
    Protected Friend cvSlaveRxData As String = ""                           'Slave Receive Data String

    '*  Class Constructor
    Public Sub New()

        MyBase.New()

        ' The port name given here is replaced in OpenPortCommon before the port is opened.
        ' Setting NewLine to a carriage return makes every WriteLine in WriteCmd end its command
        ' with CR, and an empty command sends a bare CR.
        cvSerialPort = New SerialPort("xxx0", 19200, Parity.None, 8, StopBits.One)
        cvSerialPort.NewLine = vbCr
        cvSerialPort.WriteTimeout = 10000
        cvSerialPort.Handshake = Handshake.XOnXOff

        cvResponseTimer = New System.Timers.Timer
        ' Default ten-second interval; Open, Close and each transfer overwrite it with their own
        ' TimeOut argument.
        cvResponseTimer.Interval = 10000

        ' Brings every state field to its closed, idle value before first use.
        ResetClassVars()

    End Sub

    '*  Class Name Property
    Public Overridable ReadOnly Property ClassName() As String
        Get
            ' Overridable so an inheriting class can report its own name.
            Return "GALSAREN.iPort.iPortAI"
        End Get
    End Property
    '*  Class Version Property
    Public ReadOnly Property ClassVersion() As String
        Get
            Return Version
        End Get
    End Property
    '*  Adapter DeviceType Property
    Public Overridable ReadOnly Property DeviceType() As Short
        Get

            Try

                Monitor.Enter(cvSerialPort)

                ' Zero before identification; after OpenCommon sees an adapter information reply
                ' it holds one of the four type values assigned in OnResponseFrame.
                Return cvAdapterType

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Get
    End Property
    '*  Firmware Version Property
    Public ReadOnly Property FirmwareVersion() As String
        Get

            Try

                Monitor.Enter(cvSerialPort)

                ' Stays Unknown unless the Host Adapter form of the information reply supplied a
                ' version, and returns to Unknown on every reset.
                Return cvFirmwareVersion

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Get
    End Property
    '*  Port Name Property
    Public ReadOnly Property PortName() As String
        Get

            Try

                Monitor.Enter(cvSerialPort)

                ' Set by Open once the port has opened, before the adapter answers, and set back
                ' to Unknown after a close or timeout if the port is still closed once the events
                ' have run.
                Return cvPortName

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Get
    End Property
    '*  Adapter Open Status Property
    Public ReadOnly Property IsOpen() As Boolean
        Get

            Try

                Monitor.Enter(cvSerialPort)

                ' True only between the open-complete reply and the next close-complete reply,
                ' timeout or reset.
                Return cvOpenConnectionComplete

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Get
    End Property
    '*  Adapter Operation in Progress Property
    Public ReadOnly Property IsBusy() As Boolean
        Get

            Try

                Monitor.Enter(cvSerialPort)

                ' True while any command awaits its reply, and also while the adapter has
                ' requested slave transmit data that SlaveTx has not yet supplied.
                Return cvOpInProgress Or cvSlaveTxOIP

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Get
    End Property
    '*  Adapter Event Condition Property
    Public ReadOnly Property AdapterEventCode() As Integer
        Get

            Try

                Monitor.Enter(cvSerialPort)

                ' Returns the enum as its integer value, so the numbering rule on
                ' AdapterEventCodes applies to callers.
                Return cvAdapterEventCode

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Get
    End Property
    '*  Adapter's Assigned I2C Slave Address Property
    Public Property MyAddress() As Short
        Get

            Try

                Monitor.Enter(cvSerialPort)

                Return cvMyAddress

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Get
        Set(ByVal Value As Short)

            ' The checks run before the lock is taken. The odd-bit test yields a Short that Or
            ' converts to True when nonzero, so any odd value is rejected; for example 0x71 throws
            ' while 0x70 passes.
            If ((Value < &H2S) Or (Value > &HFES)) Or (Value And &H1S) Then

                Throw New System.ArgumentException("Invalid MyAddress property value [" & Value.ToString("X2") & "], 0x02...0xFE even expected.")

            End If

            Try

                Monitor.Enter(cvSerialPort)

                cvMyAddress = Value

                ' Sent only while the adapter session is open; otherwise the stored value goes out
                ' during the next OpenCommon. With the default of 110 the command is /I6E.
                If cvOpenConnectionComplete Then WriteCmd("/I" & Value.ToString("X2"), False)

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Set
    End Property
    '*  Adapter General Call Enable Property
    Public Property GeneralCallEnable() As Boolean
        Get

            Try

                Monitor.Enter(cvSerialPort)

                Return cvGeneralCallEnable

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Get
        Set(ByVal Value As Boolean)

            Try

                Monitor.Enter(cvSerialPort)

                cvGeneralCallEnable = Value

                ' When the session is closed the value is only stored, and OpenCommon sends /G1 or
                ' /G0 during the next Open.
                If cvOpenConnectionComplete Then
                
                    If Value Then
                        
                        WriteCmd("/G1", False)

                    Else
                        
                        WriteCmd("/G0", False)

                    End If

                End If

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Set
    End Property
    '*  Debugging Mode Control Property
    Public Property DebugMode() As DebugModeValue
        Get

            Try

                Monitor.Enter(cvSerialPort)

                Return cvDebugMode

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Get
        Set(ByVal Value As DebugModeValue)

            Try

                Monitor.Enter(cvSerialPort)

                ' Takes effect at the next trace point; OnDataReceived and OnTimeOut read the mode
                ' without taking the lock.
                cvDebugMode = Value

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

        End Set
    End Property


    ''' <summary>
    ''' Opens the port, resets and identifies the adapter, then asks it to open a session; the
    ''' outcome arrives later as OpenComplete, or as TimedOut if the adapter gives no reply. The
    ''' port-level steps can throw InvalidOperationException straight to the caller. TimeOut is in
    ''' milliseconds and serves as the write timeout, the reply timeout and the pass limit of the
    ''' identification wait inside OpenCommon.
    ''' </summary>
    Public Overridable Sub Open(ByVal CmdID As Long, ByVal PortName As String, _
                                 ByVal TimeOut As Long)

        If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                "[T#{0}] CLASS:Open(" & _
                CmdID.ToString & "," & _
                PortName & ", " & _
                TimeOut.ToString & ").", _
                Thread.CurrentThread.ManagedThreadId)

        ' Must come before the lock block below, because it throws if the port is open or an
        ' operation is in progress, and the busy flag is set only after it succeeds.
        OpenPortCommon(PortName)

        Try

            Monitor.Enter(cvSerialPort)

            ' Stays set through identification and is cleared by the open-complete reply or by
            ' OnTimeOut.
            cvOpInProgress = True                                               'Operation Started - Port Open.

            cvCmdID = CmdID                                                     'Save Command ID.
            ' Recorded before the adapter answers, so PortName shows it during the open attempt.
            cvPortName = PortName                                               'Save Port Name.
            ' Set before OpenCommon so its spin-wait uses this value as its iteration limit.
            cvResponseTimer.Interval = TimeOut                                  'Set Response Timer Interval.
            cvSerialPort.WriteTimeout = CInt(TimeOut)                           'Set Command Write Timeout.

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

        ' Called outside the lock because it spins waiting for the receive thread, which needs the
        ' lock to record the adapter type.
        OpenCommon()                                                            'Activate base class functionality, reset adapter

        ' Nonzero only if an adapter information reply arrived during OpenCommon's wait.
        Dim ClassType As Short

        Try

            Monitor.Enter(cvSerialPort)

            ' Read under the lock because the receive thread writes this field.
            ClassType = cvAdapterType                                           'Acquire base class type..

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

        'Send Adapter Open request.
        If ClassType Then

            If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                    "[T#{0}] CLASS:Issuing Adapter Open Command.", _
                    Thread.CurrentThread.ManagedThreadId)

            ' Sent with a reply expected, so the response timer starts and either the
            ' open-complete reply or OnTimeOut ends the operation.
            WriteCmd("/O", True)

        Else

            ' No adapter was identified: the 5 ms timer makes OnTimeOut run almost at once,
            ' closing the port, resetting state and raising TimedOut with NoResponse, so this
            ' failure is reported through events like any other failed open.
            cvResponseTimer.Interval = 5
            cvResponseTimer.Start()

        End If

    End Sub

    ''' <summary>
    ''' Asks the adapter to end the session; the port itself is closed later, in the close-complete
    ''' reply handler, which then raises CloseComplete. If no reply arrives, OnTimeOut closes the
    ''' port instead.
    ''' </summary>
    Public Overridable Sub Close(ByVal CmdID As Long, ByVal TimeOut As Long)

        Try

            Monitor.Enter(cvSerialPort)

            If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                    "[T#{0}] CLASS:[" & cvPortName & _
                    "]Close(" & CmdID.ToString & ").", _
                    Thread.CurrentThread.ManagedThreadId)

            ' These checks look at the serial port rather than cvOpenConnectionComplete, so Close
            ' is accepted whenever the port is open and idle, even if the adapter session never
            ' reached open-complete.
            If cvSerialPort Is Nothing Then Throw New System.InvalidOperationException( _
                "Close failed, Serial Port does NOT exist.")
            If Not cvSerialPort.IsOpen Then Throw New System.InvalidOperationException( _
                "Close failed, Serial Port NOT Open.")
            If (cvOpInProgress Or cvSlaveTxOIP) Then Throw New System.InvalidOperationException( _
                "Close failed, Adapter Operation In Progress.")

            ' Close reuses the busy flag, so IsBusy stays true until the close-complete reply or a
            ' timeout.
            cvCmdID = CmdID                                                         'Save Command ID.
            cvOpInProgress = True                                                   'Operation Started - Port Open.
            cvAdapterEventCode = AdapterEventCodes.None                             'Clear the adapter event code (finally).
            cvResponseTimer.Interval = TimeOut                                      'Set Response Timer Interval.
            cvSerialPort.WriteTimeout = CInt(TimeOut)                               'Set Command Write Timeout.

            'Send Adapter Close request.
            WriteCmd("/C", True)

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

    End Sub

    'DataArray() Content Empty (no data), doStop (data and no Stop, no data and with Stop)
    Public Sub MasterTx(ByVal CmdID As Long, ByVal address As Short, ByRef DataArray() As Byte, _
                            ByVal Length As Long, ByVal doStop As Boolean, ByVal TimeOut As Long)

        ' Selects the slave with /D, then writes a transmit command whose payload is each byte as
        ' a tilde and two uppercase hex digits; only that second command arms the timer. The
        ' result arrives as MTxComplete, SlaveNotAcknowledging or another reply event. Length
        ' bytes are read from DataArray starting at index 0, and DataArray(0) is read for tracing
        ' when Length is nonzero.
        Dim TxString As String, Cntr As Long

        Try

            Monitor.Enter(cvSerialPort)

            If cvDebugMode = DebugModeValue.Command_Response_Threads Then

                If Length Then

                    Console.WriteLine( _
                        "[T#{0}] CLASS:[" & cvPortName & _
                        "]MasterTx(" & CmdID.ToString & ", " & address.ToString & _
                        ", " & DataArray(0).ToString & "..., " & doStop.ToString & ").", _
                        Thread.CurrentThread.ManagedThreadId)

                Else

                    Console.WriteLine( _
                        "[T#{0}] CLASS:[" & cvPortName & _
                        "]MasterTx(" & CmdID.ToString & ", " & address.ToString & _
                        ", [no data]..., " & doStop.ToString & ").", _
                        Thread.CurrentThread.ManagedThreadId)

                End If

            End If

            ' Requires the adapter session to be open, not merely the serial port.
            If Not cvOpenConnectionComplete Then Throw New System.InvalidOperationException( _
                "MasterTx failed, Adapter Connection NOT Open.")
            If (cvOpInProgress Or cvSlaveTxOIP) Then Throw New System.InvalidOperationException( _
                "MasterTx failed, Adapter Operation In Progress.")

            ' Unlike MasterRx and MasterTxRx, the even address 0x00 is accepted here. Address 0x50
            ' passes and selects with /D50, while 0x51 is rejected as odd.
            If ((address < &H0S) Or (address > &HFES)) Or _
                (address And &H1S) Then Throw New System.ArgumentException("MasterTx failed, " & _
                        "Invalid Destination Slave Address [" & address.ToString("X2") & "], 0x00...0xFE even expected.")

            'Save Command ID.
            cvCmdID = CmdID
            'Operation Started - Port Open.
            cvOpInProgress = True
            ' Cleared so the master transmit reply is treated as the end of this operation rather
            ' than the first half of a MasterTxRx.
            cvMTxRxInProgress = False
            'Clear the adapter event code (finally).
            cvAdapterEventCode = AdapterEventCodes.None

            'Set Response Timer Interval.
            cvResponseTimer.Interval = TimeOut
            'Set Command Write Timeout.
            cvSerialPort.WriteTimeout = CInt(TimeOut)

            'Select Destination Slave Device.
            WriteCmd("/D" & address.ToString("X2"), False)

            'Buffer Data Bytes
            TxString = ""
            For Cntr = 0 To Length - 1
                TxString = TxString & "~" & DataArray(CInt(Cntr)).ToString("X2")
            Next

            If doStop Then
                'Issue Master Transmit Command with Stop
                WriteCmd("/T" & TxString, True)
            Else
                'Issue Master Transmit Command without Stop
                WriteCmd("/*T" & TxString, True)
            End If

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

    End Sub
    ''' <summary>
    ''' Selects the slave and asks the adapter to read count bytes. The data comes back in the
    ''' master receive reply and is stored in cvMasterRxData, and MRxComplete signals that
    ''' GetMasterRxData can decode it.
    ''' </summary>
    Public Sub MasterRx(ByVal CmdID As Long, ByVal address As Short, ByVal count As Long, _
                        ByVal doStop As Boolean, ByVal TimeOut As Long)

        Try

            Monitor.Enter(cvSerialPort)

            If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                    "[T#{0}] CLASS:[" & cvPortName & _
                    "]MasterRx(" & CmdID.ToString & ", " & address.ToString & _
                    ", " & count.ToString & ", " & doStop.ToString & ").", _
                    Thread.CurrentThread.ManagedThreadId)

            If Not cvOpenConnectionComplete Then Throw New System.InvalidOperationException( _
                "MasterRx failed, Adapter Connection NOT Open.")
            If (cvOpInProgress Or cvSlaveTxOIP) Then Throw New System.InvalidOperationException( _
                "MasterRx failed, Adapter Operation In Progress.")

            ' The address must be even and lie between 0x02 and 0xFE.
            If ((address < &H2S) Or (address > &HFES)) Or _
                (address And &H1S) Then Throw New System.ArgumentException("MasterRx failed, " & _
                        "Invalid Destination Slave Address [" & _
                        address.ToString("X2") & "], 0x02...0xFE even expected.")

            'Save Command ID.
            cvCmdID = CmdID
            'Operation Started - Port Open.
            cvOpInProgress = True
            cvMTxRxInProgress = False
            ' Cleared so data from an earlier receive is not returned if this one fails.
            cvMasterRxData = ""
            'Clear the adapter event code (finally).
            cvAdapterEventCode = AdapterEventCodes.None
            'Set Response Timer Interval.
            cvResponseTimer.Interval = TimeOut
            'Set Command Write Timeout.
            cvSerialPort.WriteTimeout = CInt(TimeOut)

            'Select Destination Slave Device.
            WriteCmd("/D" & address.ToString("X2"), False)

            If doStop Then

                'Issue Master Receive Command.
                WriteCmd("/R" & count.ToString, True)

            Else

                'Issue Master Receive Command.
                WriteCmd("/*R" & count.ToString, True)

            End If

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

    End Sub
    Public Sub MasterTxRx(ByVal CmdID As Long, ByVal address As Short, ByRef DataArray() As Byte, _
                        ByVal Length As Long, ByVal count As Long, ByVal doStop As Boolean, ByVal TimeOut As Long)

        Dim TxString As String, Cntr As Long

        Try

            Monitor.Enter(cvSerialPort)

            If cvDebugMode = DebugModeValue.Command_Response_Threads Then

                If Length Then

                    Console.WriteLine( _
                        "[T#{0}] CLASS:[" & cvPortName & _
                        "]MTxRx(" & CmdID.ToString & ", " & address.ToString & _
                        ", " & DataArray.ToString & ", " & count.ToString & ", " & _
                        doStop.ToString & ").", _
                        Thread.CurrentThread.ManagedThreadId)

                Else

                    Console.WriteLine( _
                        "[T#{0}] CLASS:[" & cvPortName & _
                        "]MTxRx(" & CmdID.ToString & ", " & address.ToString & _
                        ", [no data]..., , " & count.ToString & ", " & _
                        doStop.ToString & ").", _
                        Thread.CurrentThread.ManagedThreadId)

                End If

            End If

            If Not cvOpenConnectionComplete Then Throw New System.InvalidOperationException( _
                "MasterTxRx failed, Adapter Connection NOT Open.")

            If (cvOpInProgress Or cvSlaveTxOIP) Then Throw New System.InvalidOperationException( _
                "MasterTxRx failed, Adapter Operation In Progress.")

            If ((address < &H2S) Or (address > &HFES)) Or _
                (address And &H1S) Then Throw New System.ArgumentException("MasterTxRx failed, " & _
                        "Invalid Destination Slave Address [" & address.ToString("X2") & _
                        "], 0x02...0xFE even expected.")

            cvCmdID = CmdID                                                     'Save Command ID.
            cvOpInProgress = True                                               'Operation Started - Port Open.
            cvMTxRxInProgress = True                                            'Directly Transition to Rx.
            ' CUShort raises OverflowException for a count outside 0 to 65535.
            cvMTxRxCount = CUShort(count)                                       'Save Rx Count 
            cvMTxRxDoStop = doStop                                              'Save Stop Decision
            cvMasterRxData = ""                                                 'Clear any previous data
            cvAdapterEventCode = AdapterEventCodes.None                             'Clear the adapter event code (finally)
            cvResponseTimer.Interval = TimeOut                                  'Set Response Timer Interval.
            cvSerialPort.WriteTimeout = CInt(TimeOut)                           'Set Command Write Timeout.

            'Select Destination Slave Device.
            WriteCmd("/D" & address.ToString("X2"), False)

            'Buffer Data Bytes
            TxString = ""
            ' Same tilde-and-hex byte format as MasterTx, sent before the receive half begins.
            For Cntr = 0 To Length - 1
                TxString = TxString & "~" & DataArray(CInt(Cntr)).ToString("X2")
            Next

            'Issue a Master Transmit/Receive - No Stop
            WriteCmd("/*T" & TxString, True)

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

    End Sub
    ''' <summary>
    ''' Answers a slave transmit request from the adapter by sending data with /S. It is accepted
    ''' only after STxRequest has set cvSlaveTxOIP, and it does not check cvOpInProgress.
    ''' STxComplete follows when the adapter replies.
    ''' </summary>
    Public Sub SlaveTx(ByVal CmdID As Long, ByRef DataArray() As Byte, ByVal Length As Long, ByVal TimeOut As Long)

        Dim TxString As String, Cntr As Long

        Try

            Monitor.Enter(cvSerialPort)

            If cvDebugMode = DebugModeValue.Command_Response_Threads Then

                If Length Then

                    Console.WriteLine( _
                        "[T#{0}] CLASS:[" & cvPortName & _
                        "]SlaveTx(" & CmdID.ToString & ", " & DataArray(0).ToString & _
                        "...).", _
                        Thread.CurrentThread.ManagedThreadId)

                Else

                    Console.WriteLine( _
                        "[T#{0}] CLASS:[" & cvPortName & _
                        "]SlaveTx(" & CmdID.ToString & ", [no data],...).", _
                        Thread.CurrentThread.ManagedThreadId)

                End If

            End If

            If Not cvOpenConnectionComplete Then Throw New System.InvalidOperationException( _
                "SlaveTx failed, Adapter Connection NOT Open.")

            If Not cvSlaveTxOIP Then Throw New System.InvalidOperationException( _
                "SlaveTx failed, Slave Tx NOT In Progress.")

            ' Unlike the master operations, this leaves cvSlaveTxOIP set; the slave transmit reply
            ' clears both flags together.
            cvCmdID = CmdID                                                     'Save Command ID.
            cvOpInProgress = True                                               'Operation Started - Port Open.
            cvAdapterEventCode = AdapterEventCodes.None                             'Clear the adapter event code (finally).
            cvResponseTimer.Interval = TimeOut                                  'Set Response Timer Interval.
            cvSerialPort.WriteTimeout = CInt(TimeOut)                           'Set Command Write Timeout.

            'Buffer Data Bytes
            TxString = ""
            ' Same byte format as MasterTx: bytes 0x0F and 0x10 give /S~0F~10.
            For Cntr = 0 To Length - 1
                TxString = TxString & "~" & DataArray(CInt(Cntr)).ToString("X2")
            Next

            'Issue Slave Transmit Data Command.
            WriteCmd("/S" & TxString, True)

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

    End Sub

    ''' <summary>
    ''' Decodes cvMasterRxData into DataArray without consuming it, so repeated calls return the
    ''' same bytes until the next master receive. Returns how many bytes were written, at most
    ''' Length, and DataArray must hold at least that many.
    ''' </summary>
    Public Function GetMasterRxData(ByRef DataArray() As Byte, ByVal Length As Long) As Long

        Try

            Monitor.Enter(cvSerialPort)

            If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                    "[T#{0}] CLASS:[" & cvPortName & _
                    "]GetMRxData(DataArray, " & Length.ToString & ").", _
                    Thread.CurrentThread.ManagedThreadId)

            If Not cvOpenConnectionComplete Then Throw New System.InvalidOperationException( _
                "GetMasterRxData failed, Adapter Connection NOT Open.")

            If DataArray Is Nothing Then Throw New System.ArgumentException( _
                    "GetMasterRxData failed, Invalid DataArray() Argument.")

            Dim Idx As Integer, Temp As String

            Temp = cvMasterRxData : Idx = 0
            ' Temp.Length is an Integer and the comparison a Boolean that converts to -1 or 0, so
            ' the bitwise And is nonzero exactly when text remains and Idx is below Length.
            While Temp.Length And (Idx < Length)

                ' A tilde introduces a byte written as two hex digits, while any other character
                ' stands for its own character code. For example the text ~1FA decodes to 0x1F
                ' then 65, the code of A, and the function returns 2.
                If Temp.Chars(0) = "~" Then

                    'Data byte - decode 2 character hex value.
                    DataArray(Idx) = Convert.ToInt16(Mid(Temp, 2, 2), 16)
                    ' Skips the tilde and both hex digits.
                    Temp = Temp.Substring(3)

                Else

                    DataArray(Idx) = CByte(Asc(Temp.Chars(0)))
                    Temp = Temp.Substring(1)

                End If
                Idx = Idx + 1

            End While

            Return Idx

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

    End Function
    ''' <summary>
    ''' Decodes cvSlaveRxData the same way as GetMasterRxData; the text is replaced by each slave or
    ''' general call receive reply, never by reading it.
    ''' </summary>
    Public Function GetSlaveRxData(ByRef DataArray() As Byte, ByVal Length As Long) As Long

        Try

            Monitor.Enter(cvSerialPort)

            If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                    "[T#{0}] CLASS:[" & cvPortName & _
                    "]GetMRxData(DataArray, " & Length.ToString & ").", _
                    Thread.CurrentThread.ManagedThreadId)

            If Not cvOpenConnectionComplete Then Throw New System.InvalidOperationException( _
                "GetSlaveRxData failed, Adapter Connection NOT Open.")

            If DataArray Is Nothing Then Throw New System.ArgumentException( _
                    "GetSlaveRxData failed, Invalid DataArray() Argument.")

            Dim Idx As Integer, Temp As String

            Temp = cvSlaveRxData : Idx = 0
            ' Stops when the text runs out or Length bytes have been written, whichever comes
            ' first.
            While Temp.Length And (Idx < Length)

                If Temp.Chars(0) = "~" Then

                    'Data byte - decode 2 character hex value.
                    DataArray(Idx) = Convert.ToInt16(Mid(Temp, 2, 2), 16)
                    Temp = Temp.Substring(3)

                Else

                    DataArray(Idx) = CByte(Asc(Temp.Chars(0)))
                    Temp = Temp.Substring(1)

                End If
                Idx = Idx + 1

            End While

            Return Idx

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

    End Function

    ''' <summary>
    ''' Runs on the serial port's event thread each time bytes arrive. It appends them to
    ''' cvDataRxStr, then repeatedly cuts out one complete reply line, packs its first four
    ''' characters into cvResponseCode and calls OnResponseFrame, leaving any partial line for the
    ''' next event.
    ''' </summary>
    Private Sub OnDataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)

        Dim Cntr As Integer = -1

        Try

            ' If the port is closed under this handler the exception is ignored and Cntr stays -1,
            ' so nothing is read.
            Cntr = cvSerialPort.BytesToRead

        Catch
        End Try

        'Any Data to read?
        If Cntr > 0 Then

            ' VB array bounds are inclusive, so this allocates Cntr plus one bytes; only the first
            ' Cntr are filled and decoded.
            Dim RxData(Cntr) As Byte

            'Read It..
            cvSerialPort.Read(RxData, 0, Cntr)

            'Store Bytes in Array.
            cvDataRxStr = _
              cvDataRxStr & System.Text.Encoding.ASCII.GetString(RxData, 0, Cntr)

            'Parse Responses from the string.
            'While instantly deals with any syncronization problems (unexpected noise).
            While (cvDataRxStr.Length <> 0)

                Dim TermIdx As Integer

                'Find Start Character after string scan.
                Cntr = cvDataRxStr.IndexOfAny(New Char() {"i"c, "/"c})
                ' No start character anywhere means the whole buffer is noise and is dropped.
                ' Nothing is harmless for the next append, since VB string concatenation treats
                ' Nothing as empty.
                If (Cntr = -1) Then cvDataRxStr = Nothing : Return
                ' Discards anything before the first start character, such as a leftover line feed
                ' from a CR LF pair.
                cvDataRxStr = cvDataRxStr.Substring(Cntr)

                'Yup, message received.
                TermIdx = cvDataRxStr.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
                ' An incomplete line stays buffered until a later event brings its terminator.
                If (TermIdx = -1) Then Return

                'Peek at a prefix before this response's term. 
                Cntr = cvDataRxStr.IndexOf("iPort/")
                ' Only a prefix that lies within the current line is removed; one belonging to a
                ' later line is left for its own pass.
                If Cntr > -1 AndAlso Cntr < TermIdx Then

                    ' Skipping five characters removes the text before the slash and keeps the
                    ' slash, so the reply that follows starts with its own identifier. The
                    ' terminator index is recomputed because the string has shifted.
                    cvDataRxStr = cvDataRxStr.Substring(Cntr + 5)
                    TermIdx = cvDataRxStr.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})

                End If

                'Otherwise, extract message string.
                cvResponseStr = cvDataRxStr.Substring(0, TermIdx)
                ' Drops the line and one terminator character; a second terminator character is
                ' skipped by the start-character search on the next pass.
                cvDataRxStr = cvDataRxStr.Substring(TermIdx + 1)

                ' Lines shorter than four characters have no complete identifier and are discarded
                ' without dispatch.
                If cvResponseStr.Length >= 4 Then

                    If cvDebugMode <> DebugModeValue.None Then Console.WriteLine( _
                        "[T#{0}] CLASS:[" & cvPortName & _
                        "]Response: """ & cvResponseStr & """", _
                        Thread.CurrentThread.ManagedThreadId)

                    Dim Idx As Integer
                    Dim Identifier As String

                    '* Get response type information.
                    cvResponseCode = 0
                    Identifier = cvResponseStr.Substring(0, 4)
                    For Idx = 0 To Identifier.Length - 1
                        ' Shifts by 256 per character, so the first of the four ends up in the top
                        ' byte of the code.
                        cvResponseCode = cvResponseCode * 256 + Asc(Identifier.Chars(Idx))
                    Next

                    ' Notify Base Class(es) of response and invoke event handler.
                    OnResponseFrame(sender)

                End If

            End While

        End If

    End Sub
    ''' <summary>
    ''' Raises only AdapterEvent, with CmdID 0 and the given code; the sender argument is not used.
    ''' </summary>
    Protected Sub SignalIntEvent(ByVal sender As Object, ByVal IntEventCode As Short)

        RaiseEvent AdapterEvent(Me, CLng(0), IntEventCode)

    End Sub
    ''' <summary>
    ''' Dispatches the reply in cvResponseCode. Solicited replies stop the response timer and update
    ''' state under the lock, then release the lock before raising AdapterEvent and the specific
    ''' event, so handlers see IsBusy false and may start the next operation at once. Returns False
    ''' only for an unrecognised code, letting an overriding method handle codes this class does not
    ''' know.
    ''' </summary>
    Protected Overridable Function OnResponseFrame(ByVal sender As Object) As Boolean

        Dim IntEvent As Boolean = False                         'Base Class Interpted Response

        '* Determine the response type (primary identifier).
        Select Case cvResponseCode
            Case rcOCC

                cvResponseTimer.Stop()              'Clear Pending Response Timeout.

                Try

                    Monitor.Enter(cvSerialPort)

                    ' An open-complete reply also cancels any pending slave transmit request.
                    cvSlaveTxOIP = False
                    cvOpenConnectionComplete = True
                    cvAdapterEventCode = AdapterEventCodes.OpenComplete
                    cvOpInProgress = False

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                RaiseEvent AdapterEvent(Me, cvCmdID, cvAdapterEventCode)
                RaiseEvent OpenComplete(Me, cvCmdID, cvAdapterEventCode)

                '----------------------------
            Case rcCCC

                cvResponseTimer.Stop()              'Clear Pending Response Timeout.

                Try

                    Monitor.Enter(cvSerialPort)

                    ' Both handlers are removed before the port closes so no further receive or
                    ' timer callback runs against the closed port.
                    RemoveHandler cvSerialPort.DataReceived, AddressOf OnDataReceived
                    RemoveHandler cvResponseTimer.Elapsed, AddressOf OnTimeOut

                    Try

                        WriteCmd("", False)
                        Thread.Sleep(25)                                    'Let IO subsystem complete write
                        cvSerialPort.Close()                                'We're optional until now.

                    Catch ex As Exception

                    End Try

                    ' ResetClassVars also empties cvDataRxStr, which ends the parse loop in
                    ' OnDataReceived once this call returns. It clears the event code, so
                    ' CloseComplete is assigned after it, and cvCmdID survives so the events carry
                    ' the Close command's ID.
                    ResetClassVars()                        'Restart
                    cvAdapterEventCode = AdapterEventCodes.CloseComplete

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                RaiseEvent AdapterEvent(Me, cvCmdID, cvAdapterEventCode)
                RaiseEvent CloseComplete(Me, cvCmdID, cvAdapterEventCode)

                Try

                    Monitor.Enter(cvSerialPort)

                    ' Checked after the events run: if a handler has already reopened the port,
                    ' its new name is kept.
                    If Not cvSerialPort.IsOpen Then cvPortName = "Unknown"

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                '----------------------------
            Case rcMTC

                cvResponseTimer.Stop()              'Clear Pending Response Timeout.

                ' In MasterTxRx this reply only ends the transmit half; the busy flag stays set
                ' and no event is raised until the receive finishes.
                If cvMTxRxInProgress Then

                    'Issue Master Receive Command - Macro Command. (* - no stop)
                    Try

                        'Last part of MTxRx
                        If cvMTxRxDoStop Then
                            ' WriteCmd starts the timer again for the receive reply, and if
                            ' issuing the receive throws, the catch restarts the timer so the
                            ' operation still ends through OnTimeOut instead of staying busy.
                            WriteCmd("/R" & cvMTxRxCount.ToString, True)
                        Else
                            WriteCmd("/*R" & cvMTxRxCount.ToString, True)
                        End If

                    Catch ex As Exception

                        ' This attempting a fix for an intermittant timeout fold
                        ' through the error into timeout.
                        cvResponseTimer.Start()

                    End Try

                Else

                    Try

                        Monitor.Enter(cvSerialPort)

                        cvAdapterEventCode = AdapterEventCodes.MTxComplete
                        cvOpInProgress = False

                    Finally

                        Monitor.Exit(cvSerialPort)

                    End Try

                    RaiseEvent AdapterEvent(Me, cvCmdID, cvAdapterEventCode)
                    RaiseEvent MTxComplete(Me, cvCmdID, cvAdapterEventCode)

                End If

                '----------------------------
            Case rcMRC

                'Response Data Contains Master Rx Data
                cvResponseTimer.Stop()              'Clear Pending Response Timeout.

                If cvMTxRxInProgress Then

                    Try

                        Monitor.Enter(cvSerialPort)

                        ' Everything after the four-character code is kept as raw receive text for
                        ' GetMasterRxData.
                        cvMasterRxData = cvResponseStr.Substring(4)
                        cvAdapterEventCode = AdapterEventCodes.MTxRxComplete
                        cvMTxRxInProgress = False
                        cvOpInProgress = False

                    Finally

                        Monitor.Exit(cvSerialPort)

                    End Try

                    RaiseEvent AdapterEvent(Me, cvCmdID, cvAdapterEventCode)
                    RaiseEvent MTxRxComplete(Me, cvCmdID, cvAdapterEventCode)

                Else

                    Try

                        Monitor.Enter(cvSerialPort)

                        cvMasterRxData = cvResponseStr.Substring(4)
                        cvAdapterEventCode = AdapterEventCodes.MRxComplete
                        cvOpInProgress = False

                    Finally

                        Monitor.Exit(cvSerialPort)

                    End Try

                    RaiseEvent AdapterEvent(Me, cvCmdID, cvAdapterEventCode)
                    RaiseEvent MRxComplete(Me, cvCmdID, cvAdapterEventCode)

                End If

                '----------------------------
            Case rcAI

                'Response Data Contains the Adapter Information String.
                Try

                    Monitor.Enter(cvSerialPort)

                    'Identify I2C Adapters. (Firmware "Host Adapter Vxxxxx)
                    If cvResponseStr.IndexOf("Host Adapter") > -1 Then

                        ' Only the Host Adapter form of this reply sets a type; any other text
                        ' leaves cvAdapterType at zero, and OpenCommon keeps waiting. This case
                        ' does not stop the timer, because the identification command is sent
                        ' without arming it.
                        cvAdapterType = &HCAS
                        ' The version is the five characters that follow the first space-V pair in
                        ' the line.
                        cvFirmwareVersion = cvResponseStr.Substring(cvResponseStr.IndexOf(" V", 0) + 2, 5)

                    End If

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                '----------------------------
            Case rcAFM

                ' This and the next two identification replies set a type but no firmware version,
                ' and like the Host Adapter case they raise no event; OpenCommon notices the new
                ' type by polling.
                cvResponseTimer.Stop()              'Clear Pending Response Timeout.

                'Response Data Contains the Adapter Information String.
                Try

                    Monitor.Enter(cvSerialPort)

                    'Identify USB I2C AFM-16A Adapters (AFM-16Axx)
                    cvAdapterType = &HCBS

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                '----------------------------
            Case rcUSB

                cvResponseTimer.Stop()              'Clear Pending Response Timeout.

                'Response Data Contains the Adapter Information String.
                Try

                    Monitor.Enter(cvSerialPort)

                    'Identify USB I2C Artemis Adapter (FW: Ver: 04Vx.xxx) -- Like OEM 
                    cvAdapterType = &HCCS

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                '----------------------------
            Case rcSTK

                cvResponseTimer.Stop()              'Clear Pending Response Timeout.

                'Response Data Contains the Adapter Information String.
                Try

                    Monitor.Enter(cvSerialPort)

                    'Identify USB I2C Stick-It.
                    cvAdapterType = &HCFS

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                '----------------------------
            Case rcSTC

                ' Ends the slave transmit begun by SlaveTx and lifts the block the request had put
                ' on other operations.
                cvResponseTimer.Stop()              'Clear Pending Response Timeout.

                Try

                    Monitor.Enter(cvSerialPort)

                    cvAdapterEventCode = AdapterEventCodes.SlaveTxComplete
                    cvSlaveTxOIP = False
                    cvOpInProgress = False

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                RaiseEvent AdapterEvent(Me, cvCmdID, cvAdapterEventCode)
                RaiseEvent STxComplete(Me, cvCmdID, cvAdapterEventCode)

                '----------------------------
            Case rcSNA

                ' A no-acknowledge ends the current operation, at whichever half of a MasterTxRx
                ' it arrives.
                cvResponseTimer.Stop()              'Clear Pending Response Timeout.

                Try

                    Monitor.Enter(cvSerialPort)

                    cvAdapterEventCode = AdapterEventCodes.NoSlaveAck
                    cvOpInProgress = False

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                RaiseEvent AdapterEvent(Me, cvCmdID, cvAdapterEventCode)
                RaiseEvent SlaveNotAcknowledging(Me, cvCmdID, cvAdapterEventCode)

                '----------------------------
            Case rcI81

                cvResponseTimer.Stop()              'Clear Pending Response Timeout.

                Try

                    Monitor.Enter(cvSerialPort)

                    cvAdapterEventCode = AdapterEventCodes.AdapterBusy
                    cvOpInProgress = False

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                RaiseEvent AdapterEvent(Me, cvCmdID, cvAdapterEventCode)
                RaiseEvent AdapterBusy(Me, cvCmdID, cvAdapterEventCode)

                '----------------------------
            Case rcI83

                cvResponseTimer.Stop()              'Clear Pending Response Timeout.

                Try

                    Monitor.Enter(cvSerialPort)

                    cvAdapterEventCode = AdapterEventCodes.BusAbritrationLoss
                    cvOpInProgress = False

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                RaiseEvent AdapterEvent(Me, cvCmdID, cvAdapterEventCode)
                RaiseEvent ArbitrationLoss(Me, cvCmdID, cvAdapterEventCode)

                '----------------------------
            Case rcSRC

                'Response Data Contains Slave Rx Data.
                Try

                    Monitor.Enter(cvSerialPort)

                    ' Unsolicited: the timer and busy flag are left alone because no command of
                    ' this class started it, and the events carry CmdID 0. Each such reply
                    ' replaces the previous slave data.
                    cvSlaveRxData = cvResponseStr.Substring(4)
                    cvAdapterEventCode = AdapterEventCodes.SlaveRxComplete

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                RaiseEvent AdapterEvent(Me, CLng(0), cvAdapterEventCode)
                RaiseEvent SRxComplete(Me, CLng(0), cvAdapterEventCode)

                '----------------------------
            Case rcGRC

                'Response Data Contains General Call Slave Rx Data.
                Try

                    Monitor.Enter(cvSerialPort)

                    cvSlaveRxData = cvResponseStr.Substring(4)
                    cvAdapterEventCode = AdapterEventCodes.GenCallRxComplete

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                RaiseEvent AdapterEvent(Me, CLng(0), cvAdapterEventCode)
                RaiseEvent GRxComplete(Me, CLng(0), cvAdapterEventCode)

            Case rcSTR

                Try

                    Monitor.Enter(cvSerialPort)

                    'Set Slave TX Operation IP.
                    cvSlaveTxOIP = True
                    ' While the slave transmit flag is set, IsBusy reports true and Open, Close
                    ' and master transfers refuse to start until SlaveTx answers the request or an
                    ' error reply clears it.
                    cvAdapterEventCode = AdapterEventCodes.SlaveTxRequest

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                RaiseEvent AdapterEvent(Me, CLng(0), cvAdapterEventCode)
                RaiseEvent STxRequest(Me, CLng(0), cvAdapterEventCode)

                '----------------------------
            Case rcI84

                Try

                    Monitor.Enter(cvSerialPort)

                    cvAdapterEventCode = AdapterEventCodes.BusError

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                ' Error codes only record their event code inside the Select; the shared block
                ' after it finishes them.
                IntEvent = True

            Case rcI85

                Try

                    Monitor.Enter(cvSerialPort)

                    cvAdapterEventCode = AdapterEventCodes.BusTimeout

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                IntEvent = True

            Case rcI88

                Try

                    Monitor.Enter(cvSerialPort)

                    cvAdapterEventCode = AdapterEventCodes.ConnectionClosed

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                IntEvent = True

            Case rcI89

                Try

                    Monitor.Enter(cvSerialPort)

                    cvAdapterEventCode = AdapterEventCodes.InvalidCmdArg

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                IntEvent = True

            Case rcI8A

                Try

                    Monitor.Enter(cvSerialPort)

                    cvAdapterEventCode = AdapterEventCodes.STxNotRequested

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                IntEvent = True

            Case rcI8F

                Try

                    Monitor.Enter(cvSerialPort)

                    cvAdapterEventCode = AdapterEventCodes.InvalidCmd

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try
                IntEvent = True

            Case rcI90

                Try

                    Monitor.Enter(cvSerialPort)

                    cvAdapterEventCode = AdapterEventCodes.RxBufferOverflow

                Finally

                    Monitor.Exit(cvSerialPort)

                End Try

                IntEvent = True

            ' Returning here skips the final block, so nothing is stopped or raised for an unknown
            ' code.
            Case Else

                'Unknown Response - Handled by Derived Classes.
                Return False

        End Select

        If IntEvent Then

            ' Also ends a pending slave transmit request, since cvSlaveTxOIP is cleared along with
            ' the busy flag.
            cvResponseTimer.Stop()              'Clear Pending Response Timeout.

            Try

                Monitor.Enter(cvSerialPort)

                cvSlaveTxOIP = False
                cvOpInProgress = False

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

            RaiseEvent AdapterEvent(Me, cvCmdID, cvAdapterEventCode)
            RaiseEvent ErrorDetect(Me, cvCmdID, cvAdapterEventCode)

        End If

        Return True

    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread when the response timer elapses and ends the session as if the
    ''' adapter had gone away: it stops the timer, detaches both handlers, closes the port, resets
    ''' state and raises TimedOut with NoResponse.
    ''' </summary>
    Private Sub OnTimeOut(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                "[T#{0}] CLASS:[" & cvPortName & "]OnTimeOut.", _
                Thread.CurrentThread.ManagedThreadId)

        ' System.Timers.Timer repeats by default, so stopping first keeps it from firing again
        ' while the session is torn down.
        cvResponseTimer.Stop()          'Clear Pending Response Timeout.

        Try

            Monitor.Enter(cvSerialPort)

            RemoveHandler cvSerialPort.DataReceived, AddressOf OnDataReceived
            RemoveHandler cvResponseTimer.Elapsed, AddressOf OnTimeOut

            Try

                cvSerialPort.Close()            'Discontinue Usage.

            Catch ex As Exception

            End Try

            ' The reset clears the event code, so NoResponse is set after it; cvCmdID is kept so
            ' the events name the command that went unanswered.
            ResetClassVars()                    'Reset Restart.
            cvAdapterEventCode = AdapterEventCodes.NoResponse

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

        RaiseEvent AdapterEvent(Me, cvCmdID, cvAdapterEventCode)        'Notify Caller
        RaiseEvent TimedOut(Me, cvCmdID, cvAdapterEventCode)

        Try

            Monitor.Enter(cvSerialPort)

            ' As in the close-complete case, a handler that has reopened the port keeps its port
            ' name.
            If Not cvSerialPort.IsOpen Then cvPortName = "Unknown"

        Finally

            Monitor.Exit(cvSerialPort)

        End Try


    End Sub

    ''' <summary>
    ''' Returns all session state to closed and idle while keeping the configured slave address,
    ''' general call choice, debug mode, port name and last command ID. It is called from the
    ''' constructor, the close-complete reply and OnTimeOut, the last two holding the lock. Being
    ''' Overridable, an inheriting class can reset its own fields as well.
    ''' </summary>
    Protected Overridable Sub ResetClassVars()

        'Clear Port Request Status.
        cvOpInProgress = False
        cvOpenConnectionComplete = False
        cvMTxRxInProgress = False

        'Reset Buffers
        cvSlaveTxOIP = False
        cvMTxRxCount = 0
        cvMTxRxDoStop = False
        cvAdapterEventCode = AdapterEventCodes.None
        cvResponseStr = ""
        cvDataRxStr = ""
        cvMasterRxData = ""
        cvSlaveRxData = ""
        cvFirmwareVersion = "Unknown"
        cvAdapterType = &H0S

    End Sub

    ''' <summary>
    ''' Opens the serial port at 19200 baud under the given name and waits 500 ms. It throws
    ''' InvalidOperationException if the port is already open, an operation is in progress, or the
    ''' open itself fails, wrapping the original message.
    ''' </summary>
    Protected Friend Sub OpenPortCommon(ByVal PortName As String)

        Try

            Monitor.Enter(cvSerialPort)

            'Reset Adapter Serial Pipeline
            If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                "[T#{0}] CLASS:[" & PortName & "]OpenPortCommon().", _
                Thread.CurrentThread.ManagedThreadId)

            '* Test pre-condition
            If cvSerialPort.IsOpen Then Throw New System.InvalidOperationException( _
                        "Open failed, Serial Port [" & cvSerialPort.PortName & "] ALREADY Open.")

            If (cvOpInProgress Or cvSlaveTxOIP) Then Throw New System.InvalidOperationException( _
                    "Open failed, Operation In Progress.")

            cvSerialPort.BaudRate = 19200
            cvSerialPort.PortName = PortName

            Try

                'Attempt to Open the Adapter.
                cvSerialPort.Open()
                Thread.Sleep(500)                  'Wait for Open to Complete

                '* Exit quietly, method complete the Open Operation.
            Catch ex As Exception

                '* Open Operation Failed
                Throw New System.InvalidOperationException("Open failed, " & ex.Message)

            End Try

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

    End Sub
    ''' <summary>
    ''' Attaches the receive and timeout handlers, sends the reset sequence, asks the adapter to
    ''' identify itself and waits for the reply, then configures the slave address and general call
    ''' setting if an adapter was found. Callers must have opened the port and set the timer
    ''' interval first, as Open does.
    ''' </summary>
    Protected Friend Sub OpenCommon()

        Try

            Monitor.Enter(cvSerialPort)

            If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                    "[T#{0}] CLASS:[" & cvPortName & "]Activating Adapter Base Features.", _
                    Thread.CurrentThread.ManagedThreadId)

            '* Define Event handler for Recived Data.
            AddHandler cvSerialPort.DataReceived, AddressOf OnDataReceived
            ' From here on OnTimeOut can fire, so both handlers must be attached before any
            ' command that expects a reply.
            AddHandler cvResponseTimer.Elapsed, AddressOf OnTimeOut

            '* Put the Adapter into a known state
            'Issue The Adapter Reset Sequence
            If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
            "[T#{0}] CLASS:Issuing Adapter Reset Sequence.", _
            Thread.CurrentThread.ManagedThreadId)

            ' An empty command line is sent at each of three rates with a 25 ms pause after each,
            ' ending at 19200, the rate used for the rest of the session.
            cvSerialPort.BaudRate = 115200
            WriteCmd("", False)
            Thread.Sleep(25)

            cvSerialPort.BaudRate = 57600
            WriteCmd("", False)
            Thread.Sleep(25)

            cvSerialPort.BaudRate = 19200
            WriteCmd("", False)
            Thread.Sleep(25)

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

        'Needs to be OUTSIDE critical section as data is captured asynchronously
        'in the critical section which could complete BEFORE this method executes the
        'next statement. If this statement is moved inside the critical section, the
        'data reception event processor will BLOCK until this statement completes, i.e.
        'there is a race condition on the order of the statements processing and, indeed,
        'the code may never complete if this statement is run last.

        If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                "[T#{0}] CLASS:Acquiring Adapter Type.", _
                Thread.CurrentThread.ManagedThreadId)

        ' Sent without a reply expectation, so the response timer does not run; the wait below
        ' bounds this step instead.
        WriteCmd("//", False)

        'Spin Wait for Adapter Type.
        Dim Idx As Integer, CT As Short

        ' Each pass takes the lock only briefly, so the receive thread can record the adapter type
        ' between passes. The limit is cvResponseTimer.Interval passes of a 1 ms sleep: with
        ' TimeOut 1000 it waits at least about a second, longer when Sleep overshoots, and Idx is
        ' the pass count printed as milliseconds.
        While Idx < cvResponseTimer.Interval
            Try

                Monitor.Enter(cvSerialPort)

                'Cached incase multiple events hit...
                If cvAdapterType Then Exit While

            Finally

                Monitor.Exit(cvSerialPort)

            End Try
            Idx = Idx + 1                           'Milliseconds
            Thread.Sleep(1)                'Release Calling Thread for async I/O interop
        End While

        If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                            "[T#{0}] CLASS:Device Type [" & cvAdapterType.ToString & _
                            "] Response Time " & Idx.ToString & " msec.", _
                            Thread.CurrentThread.ManagedThreadId)

        'Continue with full base class operations...
        Try

            Monitor.Enter(cvSerialPort)

            'Cached incase multiple events hit...
            CT = cvAdapterType

        Finally

            Monitor.Exit(cvSerialPort)

        End Try

        ' With no adapter found, the address and general call commands are skipped and Open then
        ' takes its short-timeout path.
        If CT <> 0 Then

            'Issue Initial I2C Address Command.
            If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                    "[T#{0}] CLASS:Initializing Adapter's Own I2C Slave Address.", _
                    Thread.CurrentThread.ManagedThreadId)

            ' Pushes the slave address stored while closed to the adapter in two hex digits.
            WriteCmd("/I" & cvMyAddress.ToString("X2"), False)

            'Issue Initial General Call Command.
            If cvDebugMode = DebugModeValue.Command_Response_Threads Then Console.WriteLine( _
                    "[T#{0}] CLASS:Initializing Adapter's General Call Enable.", _
                    Thread.CurrentThread.ManagedThreadId)

            Dim GC As Boolean
            Try

                Monitor.Enter(cvSerialPort)
                'Cached incase multiple events hit...
                GC = cvGeneralCallEnable

            Finally

                Monitor.Exit(cvSerialPort)

            End Try

            If GC Then
                WriteCmd("/G1", False)
            Else
                WriteCmd("/G0", False)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes one command line terminated by the port's NewLine and optionally arms the response
    ''' timer. Write failures are swallowed, so when a reply was expected the timer is what reports
    ''' the failure.
    ''' </summary>
    Protected Friend Sub WriteCmd(ByVal CmdStr As String, ByVal ResponseExpect As Boolean)

        If cvDebugMode <> DebugModeValue.None Then Console.WriteLine( _
            "[T#{0}] CLASS:[" & cvPortName & _
            "]Command: """ & CmdStr & """", _
            Thread.CurrentThread.ManagedThreadId)

        ' Starting the timer before the write means a reply that arrives immediately finds it
        ' running, so the handler's Stop takes effect; starting it afterwards would let that Stop
        ' come first and a false timeout follow.
        If ResponseExpect Then
            cvResponseTimer.Start()
        End If

        ' Exceptions such as a write timeout or a closed port are ignored; with no reply expected,
        ' nothing reports a failed write.
        Try

            'Issue Command String & Set Response Timer.
            cvSerialPort.WriteLine(CmdStr)

        Catch

        End Try

    End Sub

End Class
