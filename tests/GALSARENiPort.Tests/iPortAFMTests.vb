' The jobs that iPortAFM adds (i2cStick for adapter type 207), against the adapter stand-in.
Imports GALSAREN.iPort
Imports Xunit
Imports Signal = GALSAREN.iPort.iPortAFM.IntSignalValue

Public Class iPortAFMTests

    ' Opens at 57600 baud and waits for the last command that the open sends after /OCC.
    Private Shared Function Opened(Of T As {iPortAFM, New})(adapterType As Integer, lastCommand As String) As Bench(Of T)
        Dim bench As New Bench(Of T)(adapterType)
        ' Set before Open, so the /V answer carries 02.07 as the firmware version.
        bench.Adapter.Version = "02.07"
        ' B57600 shows up as /B1 among the setup commands sent after the adapter is identified.
        bench.Port.Open(1, bench.PortName, iPortAFM.BaudRateValue.B57600, 2000)
        bench.WaitFor("OpenComplete")
        bench.Sent(lastCommand)
        Return bench
    End Function

    <Fact>
    Public Sub Enhanced_open_sets_up_the_adapter_by_its_type()
        Using bench = Opened(Of iPortAFM)(203, "/N0")
            ' Type 203 adds /NR and /N before /V and /N0 after /O, eleven commands in all, which
            ' is why later tests skip 11.
            Assert.Equal({"//", "/I6E", "/G0", "/B1", "/K2", "/U10000", "/NR", "/N", "/V", "/O", "/N0"}, bench.Sent())
            Assert.Equal("02.07", bench.Port.FirmwareVersion)
            Assert.Equal(203S, bench.Port.DeviceType)
        End Using
        Using bench = Opened(Of i2cStick)(207, "/O")
            ' Type 207 gets none of the INT-line commands.
            Assert.Equal({"//", "/I6E", "/G0", "/B1", "/K2", "/U10000", "/V", "/O"}, bench.Sent())
            Assert.Equal(207S, bench.Port.DeviceType)
        End Using
        ' An unanswered /B waits out a time-out longer than 65535 ms, then goes on with the setup.
        Using bench As New Bench(Of i2cStick)(207)
            bench.Adapter.AnswersBaud = False
            ' 65600 ms exceeds the 16-bit millisecond range, and the wait below is bound at 120 s
            ' to outlast it.
            bench.Port.Open(1, bench.PortName, iPortAFM.BaudRateValue.B57600, 65600)
            bench.WaitFor("OpenComplete", 1, 120)
            Assert.Equal({"//", "/I6E", "/G0", "/B1", "/K2", "/U10000", "/V", "/O"}, bench.Sent())
        End Using
    End Sub

    <Fact>
    Public Sub Enhanced_close_releases_the_INT_line_first()
        Using bench = Opened(Of iPortAFM)(203, "/N0")
            bench.Port.Close(2, 2000)
            bench.WaitFor("CloseComplete")
            Assert.Equal({"/NR", "/C"}, bench.Sent().Skip(11))
            Assert.False(bench.Port.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub Bus_clock_and_time_out_go_to_the_adapter()
        Using bench = Opened(Of iPortAFM)(204, "/N0")
            bench.Port.ClockRate = iPortAFM.ClockRateValue.C400
            bench.Port.I2CBusTimeOut = 250
            ' 32768 and -1 are refused without sending anything, as the commands checked below
            ' show.
            Assert.Throws(Of ArgumentException)(Sub() bench.Port.I2CBusTimeOut = 32768)
            Assert.Throws(Of ArgumentException)(Sub() bench.Port.I2CBusTimeOut = -1)
            bench.Port.GeneralCallEnable = True
            ' C400 is sent as /K3, against the /K2 sent at open.
            Assert.Equal({"/K3", "/U250", "/G1"}, bench.Sent("/G1").Skip(11))
            Assert.Equal(250, bench.Port.I2CBusTimeOut)
        End Using
    End Sub

    <Fact>
    Public Sub INT_line_is_driven_queried_and_monitored()
        Using bench = Opened(Of iPortAFM)(203, "/N0")
            bench.Port.IntSignalState = Signal.Assert
            Assert.Equal(Signal.Assert, bench.Port.IntSignalState)
            bench.Port.IntSignalState = Signal.Release
            Assert.Equal(Signal.Release, bench.Port.IntSignalState)
            bench.Port.IntMonitorEnabled = True
            ' Enabling the monitor sends /N1 and then queries /N, and the first event reports the
            ' current state, Release.
            Assert.Equal(Signal.Release, bench.WaitFor("InterruptSignalChanged"))
            ' An unsolicited /NSA from the adapter raises the second event with no command sent.
            bench.Adapter.Send("/NSA")
            Assert.Equal(Signal.Assert, bench.WaitFor("InterruptSignalChanged", 2))
            Assert.Equal(Signal.Assert, bench.Port.IntSignalState)
            Assert.Throws(Of ArgumentException)(Sub() bench.Port.IntSignalState = Signal.Unknown)
            ' Each setter sends /NA or /NR and each read of the state queries /N, as the expected
            ' order shows.
            Assert.Equal({"/NA", "/N", "/NR", "/N", "/N1", "/N"}, bench.Sent().Skip(11))
        End Using
    End Sub

End Class
