' The iPortAI base class's jobs, each through the library against the adapter stand-in.
Imports System.IO
Imports GALSAREN.iPort
Imports Xunit
Imports Codes = GALSAREN.iPort.iPortAI.AdapterEventCodes

Public Class iPortAITests

    ''' <summary>
    ''' Matches the slave registered in Opened, so writes to it are answered /MTC while other
    ''' addresses get /SNA.
    ''' </summary>
    Private Const Slave As Short = &HA0S

    Private Shared Function Opened(Optional adapterType As Integer = 202) As Bench(Of iPortAI)
        Dim bench As New Bench(Of iPortAI)(adapterType, Slave)
        bench.Open()
        Return bench
    End Function

    Private Shared Function ReadMaster(port As iPortAI, length As Integer) As Byte()
        Dim data(length - 1) As Byte
        ' GetMasterRxData returns how many bytes it copied, so the unfilled trailing bytes are
        ' dropped.
        Return data.Take(CInt(port.GetMasterRxData(data, length))).ToArray()
    End Function

    <Fact>
    Public Sub Open_identifies_the_adapter_and_sets_it_up()
        Using bench = Opened()
            ' AdapterEvent is raised with the same code as the specific event.
            Assert.Equal(Codes.OpenComplete, bench.WaitFor("AdapterEvent"))
            ' Commands keeps the three empty reset lines that Sent drops.
            Assert.Equal({"", "", "", "//", "/I6E", "/G0", "/O"}, bench.Adapter.Commands)
            Assert.Equal(202S, bench.Port.DeviceType)
            ' The version comes from the 202 adapter's information answer, which ends "V01.03".
            Assert.Equal("01.03", bench.Port.FirmwareVersion)
            Assert.Equal(bench.PortName, bench.Port.PortName)
            Assert.True(bench.Port.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub Close_releases_the_port_and_a_second_Close_throws()
        Using bench = Opened()
            bench.Port.Close(2, 2000)
            Assert.Equal(Codes.CloseComplete, bench.WaitFor("CloseComplete"))
            Assert.Equal("/C", bench.Sent().Last())
            Assert.False(bench.Port.IsOpen)
            ' PortName turns "Unknown" once the CloseComplete handlers have run.
            Assert.True(bench.Until(Function() bench.Port.PortName = "Unknown"))
            Assert.Throws(Of InvalidOperationException)(Sub() bench.Port.Close(3, 2000))
        End Using
    End Sub

    <Fact>
    Public Sub MasterTx_writes_with_and_without_stop()
        Using bench = Opened()
            bench.Port.MasterTx(2, Slave, {&H1, &HAB}, 2, True, 2000)
            Assert.Equal(Codes.MTxComplete, bench.WaitFor("MTxComplete"))
            bench.Port.MasterTx(3, Slave, {&H7}, 1, False, 2000)
            bench.WaitFor("MTxComplete", 2)
            Assert.Equal({"/DA0", "/T~01~AB", "/DA0", "/*T~07"}, bench.Sent().Skip(4))
        End Using
    End Sub

    <Fact>
    Public Sub MasterRx_reads_the_slave_back()
        Using bench = Opened()
            bench.Port.MasterTx(2, Slave, {&H12, &H34}, 2, True, 2000)
            bench.WaitFor("MTxComplete")
            bench.Port.MasterRx(3, Slave, 3, False, 2000)
            Assert.Equal(Codes.MRxComplete, bench.WaitFor("MRxComplete"))
            ' Only two bytes were written, so the third byte read is the FF the bus reads past
            ' their end.
            Assert.Equal({&H12, &H34, &HFF}, ReadMaster(bench.Port, 3))
            bench.Port.MasterRx(4, Slave, 1, True, 2000)
            bench.WaitFor("MRxComplete", 2)
            Assert.Equal({&H12}, ReadMaster(bench.Port, 1))
            Assert.Equal({"/DA0", "/*R3", "/DA0", "/R1"}, bench.Sent().Skip(6))
        End Using
    End Sub

    <Fact>
    Public Sub MasterTxRx_writes_then_reads_on_the_transmit_answer()
        Using bench = Opened()
            bench.Port.MasterTxRx(2, Slave, {&H10}, 1, 2, True, 2000)
            Assert.Equal(Codes.MTxRxComplete, bench.WaitFor("MTxRxComplete"))
            Assert.Equal(0, bench.Count("MTxComplete"))
            ' The read /R2 is sent after the write is answered, and only MTxRxComplete is raised
            ' for the pair.
            Assert.Equal({"/DA0", "/*T~10", "/R2"}, bench.Sent().Skip(4))
            Assert.Equal({&H10, &HFF}, ReadMaster(bench.Port, 2))
        End Using
    End Sub

    <Fact>
    Public Sub Slave_receive_decodes_hex_and_plain_characters()
        Using bench = Opened()
            Dim data(3) As Byte
            ' "~01" is a hex byte while A and B are plain characters, giving 01 41 42; the fourth
            ' buffer byte stays zero.
            bench.Adapter.Send("/SRC~01AB")
            Assert.Equal(Codes.SlaveRxComplete, bench.WaitFor("SRxComplete"))
            Assert.Equal(3, bench.Port.GetSlaveRxData(data, 4))
            Assert.Equal({&H1, &H41, &H42, &H0}, data)
            bench.Adapter.Send("/GRC~05")
            Assert.Equal(Codes.GenCallRxComplete, bench.WaitFor("GRxComplete"))
            ' Only one byte came this time, and the rest of data is not checked.
            Assert.Equal(1, bench.Port.GetSlaveRxData(data, 4))
            Assert.Equal(&H5, data(0))
            ' A lower-case i among the data, or a prefixed frame after a whole one, costs no frame.
            bench.Adapter.Send("/SRC~02hi")
            bench.WaitFor("SRxComplete", 2)
            Assert.Equal(3, bench.Port.GetSlaveRxData(data, 4))
            Assert.Equal({&H2, &H68, &H69, &H0}, data)
            ' Two frames in one write, the second led by "iPort", must each raise their own event.
            bench.Adapter.Send("/GRC~06" & vbCr & "iPort/SRC~07")
            bench.WaitFor("GRxComplete", 2)
            bench.WaitFor("SRxComplete", 3)
        End Using
    End Sub

    <Fact>
    Public Sub SlaveTx_answers_a_transmit_request()
        Using bench = Opened()
            bench.Adapter.Send("/STR")
            Assert.Equal(Codes.SlaveTxRequest, bench.WaitFor("STxRequest"))
            ' The port stays busy from the request until SlaveTx answers it.
            Assert.True(bench.Port.IsBusy)
            bench.Port.SlaveTx(2, {&H55, &H66}, 2, 2000)
            Assert.Equal(Codes.SlaveTxComplete, bench.WaitFor("STxComplete"))
            Assert.Equal("/S~55~66", bench.Sent().Last())
            Assert.False(bench.Port.IsBusy)
        End Using
    End Sub

    <Fact>
    Public Sub Adapter_conditions_raise_their_events_and_end_the_operation()
        Using bench = Opened()
            ' B0 has no slave, so the adapter answers /SNA and the write ends with NoSlaveAck.
            bench.Port.MasterTx(2, &HB0S, {&H1}, 1, True, 2000)
            Assert.Equal(Codes.NoSlaveAck, bench.WaitFor("SlaveNotAcknowledging"))
            Assert.False(bench.Port.IsBusy)
            ' /I81, /I83 and /I84 arrive unasked, each raising the event of its code.
            bench.Adapter.Send("/I81")
            Assert.Equal(Codes.AdapterBusy, bench.WaitFor("AdapterBusy"))
            bench.Adapter.Send("/I83")
            Assert.Equal(Codes.BusAbritrationLoss, bench.WaitFor("ArbitrationLoss"))
            bench.Adapter.Send("/STR")
            bench.WaitFor("STxRequest")
            ' A bus error ends even a pending slave transmit request, leaving the port idle.
            bench.Adapter.Send("/I84")
            Assert.Equal(Codes.BusError, bench.WaitFor("ErrorDetect"))
            Assert.Equal(Codes.BusError, CType(bench.Port.AdapterEventCode, Codes))
            Assert.False(bench.Port.IsBusy)
        End Using
    End Sub

    <Fact>
    Public Sub An_unanswered_open_times_out_and_closes_the_port()
        ' Adapter type 0 answers nothing, and the 300 ms time-out keeps the test short.
        Using bench As New Bench(Of iPortAI)(0)
            bench.Port.Open(1, bench.PortName, 300)
            Assert.Equal(Codes.NoResponse, bench.WaitFor("TimedOut"))
            Assert.Equal(Codes.NoResponse, bench.WaitFor("AdapterEvent"))
            Assert.Equal(Codes.NoResponse, CType(bench.Port.AdapterEventCode, Codes))
            Assert.False(bench.Port.IsOpen)
            ' The open stops after the identification request that got no answer.
            Assert.Equal("//", bench.Sent().Last())
        End Using
    End Sub

    <Fact>
    Public Sub Address_and_general_call_go_to_the_adapter_at_open_and_while_open()
        Using bench As New Bench(Of iPortAI)(202)
            ' Set before Open, they replace the defaults /I6E and /G0 in the open's setup.
            bench.Port.MyAddress = &H22S
            bench.Port.GeneralCallEnable = True
            bench.Open()
            Assert.Equal({"//", "/I22", "/G1", "/O"}, bench.Sent())
            bench.Port.MyAddress = &H70S
            bench.Port.GeneralCallEnable = False
            ' While open, each change is sent at once.
            Assert.Equal({"/I70", "/G0"}, bench.Sent("/G0").Skip(4))
            ' The test expects an odd address such as 71, and zero, to be refused, leaving 70 in
            ' place.
            Assert.Throws(Of ArgumentException)(Sub() bench.Port.MyAddress = &H71S)
            Assert.Throws(Of ArgumentException)(Sub() bench.Port.MyAddress = &H0S)
            Assert.Equal(&H70S, bench.Port.MyAddress)
        End Using
    End Sub

    <Fact>
    Public Sub DebugMode_traces_commands_responses_and_threads()
        Dim console As TextWriter = System.Console.Out
        Dim trace As New StringWriter()
        ' Synchronized so writes from different threads into the StringWriter do not corrupt it.
        System.Console.SetOut(TextWriter.Synchronized(trace))
        Try
            Using bench As New Bench(Of iPortAI)(202)
                bench.Port.DebugMode = iPortAI.DebugModeValue.Command_Response
                bench.Open()
                Dim lines As String = trace.ToString()
                Assert.Contains("]Command: ""/O""", lines)
                Assert.Contains("]Response: ""/OCC""", lines)
                ' Command_Response traces commands and responses but not the thread lines that the
                ' Threads level adds.
                Assert.DoesNotContain("CLASS:Issuing", lines)
                bench.Port.DebugMode = iPortAI.DebugModeValue.Command_Response_Threads
                bench.Port.Close(2, 2000)
                bench.WaitFor("CloseComplete")
                Assert.Contains("]Close(2).", trace.ToString())
            End Using
        Finally
            ' Restored even when an assertion fails, so later tests write to the real console.
            System.Console.SetOut(console)
        End Try
    End Sub

    <Fact>
    Public Sub Operations_are_refused_when_not_open_busy_or_addressed_wrongly()
        Using bench As New Bench(Of iPortAI)(202, Slave)
            ' Before Open, every operation is refused.
            Assert.Throws(Of InvalidOperationException)(Sub() bench.Port.MasterTx(1, Slave, {&H1}, 1, True, 2000))
            Assert.Throws(Of InvalidOperationException)(Sub() bench.Port.MasterRx(1, Slave, 1, True, 2000))
            bench.Open()
            Assert.Throws(Of InvalidOperationException)(Sub() bench.Port.Open(2, bench.PortName, 2000))
            ' SlaveTx is refused until the adapter has requested data.
            Assert.Throws(Of InvalidOperationException)(Sub() bench.Port.SlaveTx(2, {&H1}, 1, 2000))
            ' A1 is odd and 0 is zero, so the addresses themselves are refused.
            Assert.Throws(Of ArgumentException)(Sub() bench.Port.MasterTx(2, &HA1S, {&H1}, 1, True, 2000))
            Assert.Throws(Of ArgumentException)(Sub() bench.Port.MasterRx(2, &H0S, 1, True, 2000))
            bench.Adapter.Send("/STR")
            bench.WaitFor("STxRequest")
            ' With a slave transmit request pending, master operations and Close are refused until
            ' SlaveTx answers.
            Assert.Throws(Of InvalidOperationException)(Sub() bench.Port.MasterTx(3, Slave, {&H1}, 1, True, 2000))
            Assert.Throws(Of InvalidOperationException)(Sub() bench.Port.MasterRx(3, Slave, 1, True, 2000))
            Assert.Throws(Of InvalidOperationException)(Sub() bench.Port.Close(3, 2000))
            bench.Port.SlaveTx(4, {&H1}, 1, 2000)
            bench.WaitFor("STxComplete")
            ' The refused calls sent nothing; only the open and the slave answer reach the
            ' adapter.
            Assert.Equal({"//", "/I6E", "/G0", "/O", "/S~01"}, bench.Sent("/S~01"))
        End Using
    End Sub

End Class
