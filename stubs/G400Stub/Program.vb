' Stand-in for the G400 IO board: listens on 127.0.0.1, prints each output change it gets and sends input changes typed on its console.
Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports RenleTro.MicroIO

Module Program

    ' Output names, as G400_IO numbers them.
    Private ReadOnly OutputNames As String() = {"green", "amber", "red", "buzzer", "status light", "lightbar enable", "pass/fail", "tamp"}
    Private ReadOnly mClients As New List(Of TcpClient)

    Sub Main(args As String())
        Dim port = CInt(If(args.Length > 0, args(0), If(ConfigurationManager.AppSettings("Port"), "10001")))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("G400 stand-in listening on 127.0.0.1:{0}", port)
        Console.WriteLine("commands: in <index> <state> (state 0 = on) | snap <register> (bit i = input i, 0 = on; 0x.. or 0b.. allowed) | quit")
        Dim acceptThread As New Thread(Sub() AcceptLoop(listener)) With {.IsBackground = True}
        acceptThread.Start()

        Do
            Dim line = Console.ReadLine()
            If line Is Nothing Then
                ' stdin closed (e.g. under CI): keep serving the board's side until killed.
                Thread.Sleep(Timeout.Infinite)
            End If
            If Not RunCommand(line.Trim()) Then Exit Do
        Loop
        listener.Stop()
    End Sub

    Private Function RunCommand(line As String) As Boolean
        Dim parts = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 Then Return True
        Try
            Select Case parts(0).ToLowerInvariant()
                Case "quit", "exit"
                    Return False
                Case "in"
                    Send(New InputChange(CByte(parts(1)), CByte(parts(2)), If(parts.Length > 3, ParseNumber(parts(3)), 0US)))
                Case "snap"
                    Send(New InputChange(InputChange.SNAPSHOT, InputChange.SNAPSHOT, ParseNumber(parts(1))))
                Case Else
                    Console.WriteLine("unknown command: {0}", line)
            End Select
        Catch ex As Exception When TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            Console.WriteLine("bad command: {0}", line)
        End Try
        Return True
    End Function

    Private Function ParseNumber(text As String) As UShort
        If text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return Convert.ToUInt16(text.Substring(2), 16)
        If text.StartsWith("0b", StringComparison.OrdinalIgnoreCase) Then Return Convert.ToUInt16(text.Substring(2), 2)
        Return UShort.Parse(text)
    End Function

    Private Sub Send(chg As InputChange)
        Dim data = Encoding.UTF8.GetBytes(PacketFrame.Format(PacketFrame.INPUT_TYPE, 1, chg.XmlSerialize()))
        Dim sent = 0
        SyncLock mClients
            For Each c In mClients.ToArray()
                Try
                    c.GetStream().Write(data, 0, data.Length)
                    sent += 1
                Catch ex As Exception
                    mClients.Remove(c)
                End Try
            Next
        End SyncLock
        If chg.Index = InputChange.SNAPSHOT AndAlso chg.State = InputChange.SNAPSHOT Then
            Console.WriteLine("sent register snapshot {0} (binary {1}) to {2} client(s)", chg.InputRegister, Convert.ToString(chg.InputRegister, 2).PadLeft(10, "0"c), sent)
        Else
            Console.WriteLine("sent input {0} state {1} to {2} client(s)", chg.Index, chg.State, sent)
        End If
    End Sub

    Private Sub AcceptLoop(listener As TcpListener)
        Do
            Dim client = listener.AcceptTcpClient()
            Console.WriteLine("client connected from {0}", client.Client.RemoteEndPoint)
            SyncLock mClients
                mClients.Add(client)
            End SyncLock
            Dim t As New Thread(Sub() ReadLoop(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub ReadLoop(client As TcpClient)
        Try
            Using reader As New IO.StreamReader(client.GetStream(), Encoding.UTF8)
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    PrintPacket(line)
                Loop
            End Using
        Catch ex As IO.IOException
        End Try
        SyncLock mClients
            mClients.Remove(client)
        End SyncLock
        client.Close()
        Console.WriteLine("client disconnected")
    End Sub

    Private Sub PrintPacket(line As String)
        Dim packetType As String = Nothing, x As Integer, payload As String = Nothing
        Dim chg As OutputChange = Nothing
        If PacketFrame.TryParse(line, packetType, x, payload) AndAlso packetType = "MSG" Then
            Try
                chg = OutputChange.XmlDeserialize(payload)
            Catch ex As InvalidOperationException
            End Try
        End If
        If chg Is Nothing Then
            Console.WriteLine("unknown packet: {0}", line)
            Return
        End If
        Dim name = If(chg.Index >= 0 AndAlso chg.Index < OutputNames.Length, OutputNames(chg.Index), "unknown")
        Select Case chg.LEDState
            Case LEDStates.On, LEDStates.Off
                Console.WriteLine("output {0} ({1}) -> {2}", chg.Index, name, chg.LEDState)
            Case LEDStates.BlinkOnce
                Console.WriteLine("output {0} ({1}) -> blink once ({2} ms)", chg.Index, name, chg.OnTime)
            Case Else
                Console.WriteLine("output {0} ({1}) -> flashing ({2} ms on, {3} ms off, {4} times)", chg.Index, name, chg.OnTime, chg.OffTime, chg.Count)
        End Select
    End Sub

End Module
