' Writes three bytes to the slave at A0 through an adapter on the port named on the command line,
' reads them back and prints them.
Imports System.Threading
Imports GALSAREN.iPort

Module Program

    ''' <summary>
    ''' WithEvents lets the Handles clauses on Completed and Failed bind to this adapter's events.
    ''' </summary>
    Private WithEvents Adapter As New iPortAFM
    ''' <summary>
    ''' Each Set releases exactly one WaitOne and then resets, so every WaitFor consumes the one
    ''' completion or failure of the operation just started.
    ''' </summary>
    Private ReadOnly Done As New AutoResetEvent(False)
    Private Failure As String

    Sub Main(args As String())
        Dim portName As String = If(args.Length > 0, args(0), "COM1")
        Adapter.Open(1, portName, 2000)
        WaitFor("Open")
        Console.WriteLine("Opened adapter type " & Adapter.DeviceType & ", firmware " & Adapter.FirmwareVersion)

        Dim written() As Byte = {&H12, &H34, &H56}
        ' &HA0S is a Short literal for the slave address, and the Boolean asks for a stop
        ' condition after the write.
        Adapter.MasterTx(2, &HA0S, written, written.Length, True, 2000)
        WaitFor("MasterTx")
        Adapter.MasterRx(3, &HA0S, written.Length, True, 2000)
        WaitFor("MasterRx")

        Dim read(written.Length - 1) As Byte
        Dim count As Long = Adapter.GetMasterRxData(read, read.Length)
        Console.WriteLine("Read back " & count & " bytes: " & BitConverter.ToString(read, 0, CInt(count)))

        Adapter.Close(4, 2000)
        WaitFor("Close")
        Console.WriteLine("Closed")
    End Sub

    Private Sub WaitFor(operation As String)
        ' Waiting 5000 ms, longer than the 2000 ms given to each operation, lets the adapter's own
        ' TimedOut normally arrive before "no answer" is reported.
        If Not Done.WaitOne(5000) Then Failure = "no answer"
        If Failure IsNot Nothing Then
            Console.Error.WriteLine(operation & " failed: " & Failure)
            Environment.Exit(1)
        End If
    End Sub

    Private Sub Completed(sender As Object, CmdID As Object, EventCode As Object) Handles Adapter.OpenComplete, Adapter.MTxComplete, Adapter.MRxComplete, Adapter.CloseComplete
        Done.Set()
    End Sub

    Private Sub Failed(sender As Object, CmdID As Object, EventCode As Object) Handles Adapter.TimedOut, Adapter.SlaveNotAcknowledging, Adapter.ErrorDetect
        Failure = CType(EventCode, iPortAI.AdapterEventCodes).ToString()
        Done.Set()
    End Sub

End Module
