' Runs the adapter stand-in by hand: iPortAdapter LINK TYPE [SLAVE ...], slave addresses in hex.
' Each line typed on standard input is sent to the library as a frame; it runs until stopped.
Imports System.Runtime.InteropServices

Module Program

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: iPortAdapter LINK TYPE [SLAVE ...]   (TYPE 202, 203, 204, 207 or 0; SLAVE in hex, e.g. A0)")
            Environment.Exit(2)
        End If
        Dim slaves As Integer() = args.Skip(2).Select(Function(hex) Convert.ToInt32(hex, 16)).ToArray()
        Dim adapter As New Adapter(args(0), Integer.Parse(args(1)), slaves)
        ' Stopping the stand-in ends socat and removes the links.
        Dim stopping As Action(Of PosixSignalContext) = Sub(context) adapter.Dispose()
        Using onInterrupt = PosixSignalRegistration.Create(PosixSignal.SIGINT, stopping),
              onTerminate = PosixSignalRegistration.Create(PosixSignal.SIGTERM, stopping)
            Console.WriteLine("adapter " & args(1) & " answering on " & args(0))
            Dim line As String = Console.ReadLine()
            While line IsNot Nothing
                adapter.Send(line)
                line = Console.ReadLine()
            End While
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub

End Module
