' Stand-in for the maker's RenleTro.MicroIO.IOControl: a TCP client to the G400 IO board that connects, reconnects and exchanges packets.
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports RenleTro.Logger
Imports RenleTro.Threading

Namespace RenleTro.MicroIO

    ''' <summary>
    ''' The wire format: one packet a line, "TYPE|x|payload" in UTF-8 ending with LF; the payload
    ''' holds no line breaks. The board's input changes come back as "IN|1|(InputChange XML)".
    ''' </summary>
    Public NotInheritable Class PacketFrame
        Public Const INPUT_TYPE As String = "IN"

        Private Sub New()
        End Sub

        Public Shared Function Format(PacketType As String, X As Integer, Payload As String) As String
            Return PacketType & "|" & X.ToString() & "|" & If(Payload, "").Replace(vbCr, " ").Replace(vbLf, " ") & vbLf
        End Function

        ''' <summary>Splits a line (without its LF); False when it is not a packet.</summary>
        Public Shared Function TryParse(Line As String, ByRef PacketType As String, ByRef X As Integer, ByRef Payload As String) As Boolean
            Dim parts = If(Line, "").TrimEnd(ChrW(13)).Split({"|"c}, 3)
            If parts.Length <> 3 OrElse Not Integer.TryParse(parts(1), X) Then Return False
            PacketType = parts(0)
            Payload = parts(2)
            Return True
        End Function
    End Class

    Public Class IOControl : Inherits ThreadManager

        Private Const RECONNECT_MS As Integer = 2000
        Private Const CONNECT_TIMEOUT_MS As Integer = 3000

        Private ReadOnly mAddress As String
        Private ReadOnly mPort As Integer
        Private ReadOnly mLock As New Object
        Private mClient As TcpClient

        Public Event ConnectionStatusChanged(sender As Object, IsConnected As Boolean)
        Public Event InputChanged(sender As Object, IChg As InputChange)

        Public Sub New(IPAddress As String, Port As Integer)
            mAddress = IPAddress.Trim()
            mPort = Port
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "IOControl " & mAddress & ":" & mPort
            End Get
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                SyncLock mLock
                    Return mClient IsNot Nothing AndAlso mClient.Connected
                End SyncLock
            End Get
        End Property

        ''' <summary>Sends one packet to the board; False when it is not connected or the write fails.</summary>
        Public Function SendPacket(PacketType As String, X As Integer, Payload As String) As Boolean
            Dim data = Encoding.UTF8.GetBytes(PacketFrame.Format(PacketType, X, Payload))
            SyncLock mLock
                If mClient Is Nothing OrElse Not mClient.Connected Then Return False
                Try
                    mClient.GetStream().Write(data, 0, data.Length)
                    Return True
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Warning, "IOControl.SendPacket to {0}:{1} failed: {2}", mAddress, mPort, ex.Message)
                    mClient.Close()
                    Return False
                End Try
            End SyncLock
        End Function

        Protected Overrides Sub ThreadMain()
            Do
                Dim client = Connect()
                If client IsNot Nothing Then
                    RaiseEvent ConnectionStatusChanged(Me, True)
                    ReadPackets(client)
                    SyncLock mLock
                        client.Close()
                        mClient = Nothing
                    End SyncLock
                    AppLogger.LogMsg(LogLevel.Warning, "IOControl: connection to {0}:{1} closed", mAddress, mPort)
                    RaiseEvent ConnectionStatusChanged(Me, False)
                End If
            Loop Until ShutdownEvent.WaitOne(RECONNECT_MS)
        End Sub

        Private Function Connect() As TcpClient
            Dim client As New TcpClient
            Try
                If client.ConnectAsync(mAddress, mPort).Wait(CONNECT_TIMEOUT_MS) AndAlso client.Connected Then
                    SyncLock mLock
                        mClient = client
                    End SyncLock
                    Return client
                End If
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Debug, "IOControl: connect to {0}:{1} failed: {2}", mAddress, mPort, ex.GetBaseException().Message)
            End Try
            client.Close()
            Return Nothing
        End Function

        ''' <summary>Reads packets until the board closes the connection or shutdown is asked.</summary>
        Private Sub ReadPackets(client As TcpClient)
            Dim buffer(4095) As Byte
            Dim pending As New StringBuilder
            Try
                Dim sock = client.Client
                Do Until ShutdownEvent.WaitOne(0)
                    If Not sock.Poll(200000, SelectMode.SelectRead) Then Continue Do
                    Dim n = client.GetStream().Read(buffer, 0, buffer.Length)
                    If n = 0 Then Exit Do
                    pending.Append(Encoding.UTF8.GetString(buffer, 0, n))
                    Dim text = pending.ToString()
                    Dim lf = text.LastIndexOf(vbLf)
                    If lf < 0 Then Continue Do
                    pending.Clear().Append(text.Substring(lf + 1))
                    For Each line In text.Substring(0, lf).Split(ChrW(10))
                        HandleLine(line)
                    Next
                Loop
            Catch ex As Exception
                If Not ShutdownEvent.WaitOne(0) Then AppLogger.LogMsg(LogLevel.Warning, "IOControl: read from {0}:{1} failed: {2}", mAddress, mPort, ex.Message)
            End Try
        End Sub

        Private Sub HandleLine(Line As String)
            Dim packetType As String = Nothing, x As Integer, payload As String = Nothing
            If Not PacketFrame.TryParse(Line, packetType, x, payload) OrElse packetType <> PacketFrame.INPUT_TYPE Then
                AppLogger.LogMsg(LogLevel.Warning, "IOControl: unknown packet from board: {0}", Line)
                Return
            End If
            Dim chg As InputChange
            Try
                chg = InputChange.XmlDeserialize(payload)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Warning, "IOControl: bad input packet from board: {0}", Line)
                Return
            End Try
            RaiseEvent InputChanged(Me, chg)
        End Sub

    End Class

End Namespace
