' Stand-in for the I2C host adapter hardware, which is not on this machine: socat links two
' pseudo-terminals, the library opens one, and this class answers on the other as the adapter
' protocol does, from its own state. It is not the adapter's firmware.
Imports System.IO
Imports System.IO.Ports

Public Class Adapter
    Implements IDisposable

    Private ReadOnly socat As Process
    Private ReadOnly linkPath As String
    Private ReadOnly port As SerialPort
    Private ReadOnly adapterType As Integer
    Private ReadOnly slaves As New Dictionary(Of Integer, Byte())
    Private ReadOnly received As New List(Of String)
    Private selected As Integer
    Private intAsserted As Boolean

    ' Answered to /V.
    Public Property Version As String = "01.05"

    ' False leaves /B0../B2 unanswered, as an adapter that keeps its baud rate does.
    Public Property AnswersBaud As Boolean = True

    ' adapterType is 202, 203, 204 or 207; 0 makes a line on which nobody answers.
    Public Sub New(linkPath As String, adapterType As Integer, ParamArray slaveAddresses() As Integer)
        Me.linkPath = linkPath
        Me.adapterType = adapterType
        For Each address In slaveAddresses
            slaves(address) = New Byte() {}
        Next
        socat = Process.Start("socat", "pty,rawer,link=" & linkPath & " pty,rawer,link=" & linkPath & ".adapter")
        Dim waited As Integer = 0
        While Not (File.Exists(linkPath) AndAlso File.Exists(linkPath & ".adapter"))
            If waited > 5000 OrElse socat.HasExited Then Throw New IOException("socat made no pseudo-terminals at " & linkPath)
            Threading.Thread.Sleep(10)
            waited += 10
        End While
        port = New SerialPort(linkPath & ".adapter", 19200) With {.NewLine = vbCr}
        port.Open()
        Dim reader As New Threading.Thread(AddressOf ReadCommands) With {.IsBackground = True}
        reader.Start()
    End Sub

    ' Every line the library sent, in order, the empty reset lines included.
    Public ReadOnly Property Commands As String()
        Get
            SyncLock received
                Return received.ToArray()
            End SyncLock
        End Get
    End Property

    ' Sends a frame to the library unchanged, as the rest of the bus would through the adapter.
    Public Sub Send(frame As String)
        SyncLock port
            port.Write(frame & vbCr)
        End SyncLock
    End Sub

    Private Sub ReadCommands()
        Try
            While port.IsOpen
                Dim command As String = port.ReadLine()
                SyncLock received
                    received.Add(command)
                End SyncLock
                Dim answer As String = If(adapterType = 0, Nothing, AnswerTo(command))
                If answer IsNot Nothing Then Send(answer)
            End While
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is OperationCanceledException
            ' The port was closed: the stand-in is stopping.
        End Try
    End Sub

    Private Function AnswerTo(command As String) As String
        Dim body As String = If(command.StartsWith("/*"), "/" & command.Substring(2), command)
        If command = "//" Then Return Information()
        If body.StartsWith("/D") Then selected = Convert.ToInt32(body.Substring(2), 16) : Return Nothing
        If body.StartsWith("/T") Then Return MasterWrite(body.Substring(2))
        If body.StartsWith("/R") Then Return MasterRead(Integer.Parse(body.Substring(2)))
        If body.StartsWith("/S") Then Return "/STC"
        If body.StartsWith("/B") Then Return If(AnswersBaud, "/BC" & body.Substring(2), Nothing)
        Select Case body
            Case "/O" : Return "/OCC"
            Case "/C" : Return "/CCC"
            Case "/NA" : intAsserted = True
            Case "/NR" : intAsserted = False
            Case "/N" : Return If(intAsserted, "/NSA", "/NSR")
            Case "/V" : Return "/VCC" & Version
        End Select
        ' /I, /G, /K, /U, /N1 and /N0 only set the adapter up, and get no answer.
        Return Nothing
    End Function

    ' The adapter information answer; the reader takes its code from the first 4 characters.
    Private Function Information() As String
        Select Case adapterType
            Case 202 : Return "iPort/AI Host Adapter V01.03"
            Case 203 : Return "/AFM-16A Host Adapter"
            Case 204 : Return "/USB Host Adapter"
            Case 207 : Return "i2cStick Host Adapter"
        End Select
        Return Nothing
    End Function

    Private Function MasterWrite(data As String) As String
        If Not slaves.ContainsKey(selected) Then Return "/SNA"
        slaves(selected) = data.Split("~"c, StringSplitOptions.RemoveEmptyEntries).Select(Function(hex) Convert.ToByte(hex, 16)).ToArray()
        Return "/MTC"
    End Function

    ' Answers with the bytes last written to the slave; past their end the bus reads FF.
    Private Function MasterRead(count As Integer) As String
        If Not slaves.ContainsKey(selected) Then Return "/SNA"
        Dim held As Byte() = slaves(selected)
        Return "/MRC" & String.Concat(Enumerable.Range(0, count).Select(Function(i) "~" & If(i < held.Length, held(i), CByte(&HFF)).ToString("X2")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        port.Close()
        If Not socat.HasExited Then socat.Kill()
        socat.WaitForExit()
        File.Delete(linkPath)
        File.Delete(linkPath & ".adapter")
    End Sub

End Class
