' Joins one of the library's classes to an adapter stand-in on a line of its own, and records the
' events that the library raises so that a test can wait on them with a bound.
Imports System.IO
Imports System.Threading
Imports GALSAREN.iPort
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' T must be iPortAI or a subclass with a parameterless constructor, so one bench serves each
''' adapter class and builds its Port itself.
''' </summary>
Public Class Bench(Of T As {iPortAI, New})
    Implements IDisposable

    Public ReadOnly Port As New T
    ''' <summary>
    ''' A fresh name per bench keeps each socat link pair apart, e.g. /tmp/iport-3f9a01c2 with its
    ''' partner /tmp/iport-3f9a01c2.adapter.
    ''' </summary>
    Public ReadOnly PortName As String = Path.Combine(Path.GetTempPath(), "iport-" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Public ReadOnly Adapter As iPortAdapter.Adapter
    ''' <summary>
    ''' Every raised event in order as (name, code); the list is both the lock and the monitor that
    ''' Record and WaitFor share.
    ''' </summary>
    Private ReadOnly raised As New List(Of KeyValuePair(Of String, Object))

    Public Sub New(adapterType As Integer, ParamArray slaves() As Integer)
        Adapter = New iPortAdapter.Adapter(PortName, adapterType, slaves)
        AddHandler Port.OpenComplete, Sub(s, id, code) Record("OpenComplete", code)
        AddHandler Port.CloseComplete, Sub(s, id, code) Record("CloseComplete", code)
        AddHandler Port.MTxComplete, Sub(s, id, code) Record("MTxComplete", code)
        AddHandler Port.MRxComplete, Sub(s, id, code) Record("MRxComplete", code)
        AddHandler Port.MTxRxComplete, Sub(s, id, code) Record("MTxRxComplete", code)
        AddHandler Port.STxRequest, Sub(s, id, code) Record("STxRequest", code)
        AddHandler Port.STxComplete, Sub(s, id, code) Record("STxComplete", code)
        AddHandler Port.SRxComplete, Sub(s, id, code) Record("SRxComplete", code)
        AddHandler Port.GRxComplete, Sub(s, id, code) Record("GRxComplete", code)
        AddHandler Port.SlaveNotAcknowledging, Sub(s, id, code) Record("SlaveNotAcknowledging", code)
        AddHandler Port.ArbitrationLoss, Sub(s, id, code) Record("ArbitrationLoss", code)
        AddHandler Port.AdapterBusy, Sub(s, id, code) Record("AdapterBusy", code)
        AddHandler Port.TimedOut, Sub(s, id, code) Record("TimedOut", code)
        AddHandler Port.ErrorDetect, Sub(s, id, code) Record("ErrorDetect", code)
        AddHandler Port.AdapterEvent, Sub(s, id, code) Record("AdapterEvent", code)
        ' Only iPortAFM and its subclasses have InterruptSignalChanged, and its third argument,
        ' the signal state, is recorded as the code.
        Dim enhanced = TryCast(Port, iPortAFM)
        If enhanced IsNot Nothing Then AddHandler enhanced.InterruptSignalChanged, Sub(s, id, state) Record("InterruptSignalChanged", state)
    End Sub

    Private Sub Record(name As String, code As Object)
        SyncLock raised
            raised.Add(New KeyValuePair(Of String, Object)(name, code))
            ' PulseAll wakes every waiting WaitFor, since each waits for its own event name and
            ' only it can tell whether this entry satisfies it.
            Monitor.PulseAll(raised)
        End SyncLock
    End Sub

    ' Waits up to five seconds, or the seconds given, for the event's given occurrence and returns its code.
    Public Function WaitFor(name As String, Optional occurrence As Integer = 1, Optional seconds As Integer = 5) As Object
        Dim deadline As Date = Date.UtcNow.AddSeconds(seconds)
        SyncLock raised
            Do
                ' Occurrences count over the bench's whole life, so occurrence 2 returns the
                ' second MTxComplete's code even when the first was already waited for.
                Dim found = raised.Where(Function(e) e.Key = name).ToList()
                If found.Count >= occurrence Then Return found(occurrence - 1).Value
                If Date.UtcNow >= deadline Then Throw New TimeoutException(name & " not raised; raised: " & String.Join(", ", raised.Select(Function(e) e.Key)))
                ' Monitor.Wait gives up the lock while sleeping, which Record needs in order to
                ' add the entry that will wake it.
                Monitor.Wait(raised, deadline - Date.UtcNow)
            Loop
        End SyncLock
    End Function

    Public Function Count(name As String) As Integer
        SyncLock raised
            Return raised.Where(Function(e) e.Key = name).Count()
        End SyncLock
    End Function

    ' Waits up to five seconds for the condition to hold, and returns whether it does.
    Public Function Until(condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Date.UtcNow.AddSeconds(5)
        While Not condition() AndAlso Date.UtcNow < deadline
            Thread.Sleep(5)
        End While
        ' Checked once more so a condition that turns true right at the deadline still counts.
        Return condition()
    End Function

    ' The commands the stand-in received, once it has read the last one expected.
    Public Function Sent(Optional last As String = Nothing) As String()
        Until(Function() last Is Nothing OrElse Adapter.Commands.Contains(last))
        ' The empty lines that the library sends are dropped, so tests compare only real commands.
        Return Adapter.Commands.Where(Function(c) c <> "").ToArray()
    End Function

    Public Sub Open()
        Port.Open(1, PortName, 2000)
        WaitFor("OpenComplete")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Port.IsOpen Then
            ' Close is refused while an operation is pending, so Dispose first waits for the port
            ' to go idle.
            Until(Function() Not Port.IsBusy)
            Port.Close(99, 2000)
            WaitFor("CloseComplete")
        End If
        Adapter.Dispose()
    End Sub

End Class
