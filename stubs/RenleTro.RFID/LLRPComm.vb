' Stand-in for the maker's LLRP library: the client connection to an LLRP reader over TCP, and
' the framing both ends use.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports RenleTro.Logger

Namespace RenleTro.RFID.EPCglobal.LLRP

    ''' <summary>
    ''' One frame is a 4-byte big-endian length, then the message as UTF-8 XML written by
    ''' XmlSerializer over the registered message and parameter classes. The LLRP classes are
    ''' registered from the start; the Impinj ones by their factories' Register.
    ''' </summary>
    Public NotInheritable Class LLRPFrame
        Public Const MAX_FRAME_BYTES As Integer = 16 * 1024 * 1024

        Private Shared ReadOnly mLock As New Object
        Private Shared ReadOnly mTypes As New List(Of Type)
        Private Shared mSerializer As XmlSerializer

        Shared Sub New()
            RegisterTypes(GetType(Message).Namespace, GetType(Message))
            RegisterTypes(GetType(Message).Namespace, GetType(Parameter))
        End Sub

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Makes the classes of this assembly in NamespaceName that derive from BaseType known to
        ''' the codec.
        ''' </summary>
        Public Shared Sub RegisterTypes(NamespaceName As String, BaseType As Type)
            SyncLock mLock
                For Each T As Type In BaseType.Assembly.GetTypes()
                    If T.Namespace = NamespaceName AndAlso Not T.IsAbstract AndAlso T.IsSubclassOf(BaseType) AndAlso Not mTypes.Contains(T) Then
                        mTypes.Add(T)
                        mSerializer = Nothing
                    End If
                Next
            End SyncLock
        End Sub

        Private Shared Function Serializer() As XmlSerializer
            SyncLock mLock
                If mSerializer Is Nothing Then
                    mSerializer = New XmlSerializer(GetType(Message), mTypes.ToArray())
                End If
                Return mSerializer
            End SyncLock
        End Function

        ''' <summary>
        ''' The whole frame. Throws InvalidOperationException for a class that is not registered.
        ''' </summary>
        Public Shared Function Encode(Msg As Message) As Byte()
            Dim Body As New MemoryStream
            Using Writer As XmlWriter = XmlWriter.Create(Body, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                Serializer().Serialize(Writer, Msg)
            End Using
            Dim Length As Integer = CInt(Body.Length)
            Dim Frame(Length + 3) As Byte
            Frame(0) = CByte((Length >> 24) And &HFF)
            Frame(1) = CByte((Length >> 16) And &HFF)
            Frame(2) = CByte((Length >> 8) And &HFF)
            Frame(3) = CByte(Length And &HFF)
            Array.Copy(Body.GetBuffer(), 0, Frame, 4, Length)
            Return Frame
        End Function

        ''' <summary>
        ''' Blocks for the next frame. Returns Nothing for a frame whose message is not understood
        ''' (a class not registered here); throws EndOfStreamException when the peer has closed.
        ''' </summary>
        Public Shared Function Read(Stream As Stream) As Message
            Dim Header As Byte() = ReadExactly(Stream, 4)
            Dim Length As Integer = (CInt(Header(0)) << 24) Or (CInt(Header(1)) << 16) Or (CInt(Header(2)) << 8) Or Header(3)
            If Length < 0 OrElse Length > MAX_FRAME_BYTES Then
                Throw New InvalidDataException("LLRP frame length " & Length)
            End If
            Dim Body As Byte() = ReadExactly(Stream, Length)
            Try
                Return DirectCast(Serializer().Deserialize(New MemoryStream(Body)), Message)
            Catch ex As InvalidOperationException
                AppLogger.LogMsg(LogLevel.Warning, "LLRPFrame: message not understood: {0}", If(ex.InnerException, ex).Message)
                Return Nothing
            End Try
        End Function

        Private Shared Function ReadExactly(Stream As Stream, Count As Integer) As Byte()
            Dim Buffer(Count - 1) As Byte
            Dim Offset As Integer = 0
            While Offset < Count
                Dim N As Integer = Stream.Read(Buffer, Offset, Count - Offset)
                If N <= 0 Then Throw New EndOfStreamException("LLRP connection closed")
                Offset += N
            End While
            Return Buffer
        End Function
    End Class

    ''' <summary>
    ''' A client connection to one reader. Requests go one at a time and wait up to Timeout_ms for
    ''' the answer with their MessageID. Reports, event notifications and keepalives from the
    ''' reader are raised as events on the receive thread. When the reader closes the connection,
    ''' or it breaks, IsConnected turns False.
    ''' </summary>
    Public Class LLRPComm
        Public Const LLRP_PORT As Integer = 5084

        Public Delegate Sub RoAccessReportReceivedHandler(sender As LLRPComm, ROAccessReport As RO_ACCESS_REPORT)
        Public Delegate Sub ReaderEventNotificationHandler(sender As LLRPComm, ReaderEventNtfData As ReaderEventNotificationData)
        Public Delegate Sub KeepAliveHandler(sender As LLRPComm)

        Public Event OnRoAccessReportReceived As RoAccessReportReceivedHandler
        Public Event OnReaderEventNotification As ReaderEventNotificationHandler
        Public Event OnKeepAlive As KeepAliveHandler

        Public Property Timeout_ms As Integer = 5000

        Private mClient As TcpClient
        Private mStream As NetworkStream
        Private mReceiver As Thread
        Private mConnected As Boolean
        Private ReadOnly mWriteLock As New Object
        Private ReadOnly mRequestLock As New Object
        Private mNextId As Integer
        Private mPendingId As UInt32
        Private mPendingReply As ResponseMessage
        Private ReadOnly mReplyEvent As New ManualResetEvent(False)
        Private mAttemptStatus As ConnectionAttemptStatusType
        Private ReadOnly mAttemptEvent As New ManualResetEvent(False)

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mConnected
            End Get
        End Property

#Region " Connection "

        ''' <summary>
        ''' Address is a host name or IPv4 address, optionally followed by ":port". Connects, then
        ''' waits for the reader's ConnectionAttemptEvent; True when the reader reports Success.
        ''' </summary>
        Public Function ConnectAndWait(Address As String, Optional Port As Integer = LLRP_PORT) As Boolean
            Disconnect()

            Dim Host As String = Address
            Dim Parts As String() = Address.Split(":"c)
            If Parts.Length = 2 Then
                Host = Parts(0)
                Port = Integer.Parse(Parts(1))
            End If

            Dim Client As New TcpClient
            Try
                If Not Client.ConnectAsync(Host, Port).Wait(Timeout_ms) Then
                    Throw New TimeoutException("no answer")
                End If
            Catch ex As Exception
                Client.Close()
                AppLogger.LogMsg(LogLevel.Debug, "LLRPComm: cannot connect to {0}:{1}: {2}", Host, Port, If(ex.InnerException, ex).Message)
                Return False
            End Try

            mAttemptEvent.Reset()
            mAttemptStatus = ConnectionAttemptStatusType.Failed_Any_Other_Reason
            mClient = Client
            mStream = Client.GetStream()
            mReceiver = New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "LLRPComm " & Address}
            mReceiver.Start(Client)

            If Not mAttemptEvent.WaitOne(Timeout_ms) OrElse Not mConnected Then
                AppLogger.LogMsg(LogLevel.Warning, "LLRPComm: reader {0}:{1} refused the connection: {2}", Host, Port, mAttemptStatus)
                Disconnect()
            End If
            Return mConnected
        End Function

        ''' <summary>
        ''' Closes the connection (CLOSE_CONNECTION first when it is up) and waits for the receive
        ''' thread to end.
        ''' </summary>
        Public Sub Disconnect()
            If mConnected Then
                Transact(New CLOSE_CONNECTION)
            End If
            mConnected = False
            If mClient IsNot Nothing Then
                mClient.Close()
                If mReceiver IsNot Nothing AndAlso mReceiver IsNot Thread.CurrentThread Then
                    mReceiver.Join(2000)
                End If
                mClient = Nothing
                mStream = Nothing
                mReceiver = Nothing
            End If
        End Sub

        Private Sub ReceiveLoop(State As Object)
            Dim Client As TcpClient = DirectCast(State, TcpClient)
            Try
                Dim Stream As NetworkStream = Client.GetStream()
                Do
                    Dim Msg As Message = LLRPFrame.Read(Stream)
                    If Msg IsNot Nothing Then Dispatch(Msg)
                Loop
            Catch ex As Exception
                If mConnected Then
                    AppLogger.LogMsg(LogLevel.Warning, "LLRPComm: connection to the reader lost: {0}", ex.Message)
                End If
            End Try
            ' Disconnect waits for this thread, so a later connection never sees these.
            mConnected = False
            Client.Close()
            mAttemptEvent.Set()
            mReplyEvent.Set()
        End Sub

        Private Sub Dispatch(Msg As Message)
            Try
                If TypeOf Msg Is RO_ACCESS_REPORT Then
                    RaiseEvent OnRoAccessReportReceived(Me, DirectCast(Msg, RO_ACCESS_REPORT))

                ElseIf TypeOf Msg Is READER_EVENT_NOTIFICATION Then
                    Dim Data As ReaderEventNotificationData = DirectCast(Msg, READER_EVENT_NOTIFICATION).ReaderEventNotificationData
                    For Each Prm As Parameter In Data.SubParameters
                        If TypeOf Prm Is ConnectionAttemptEvent Then
                            mAttemptStatus = DirectCast(Prm, ConnectionAttemptEvent).Status
                            mConnected = (mAttemptStatus = ConnectionAttemptStatusType.Success)
                            mAttemptEvent.Set()
                        End If
                    Next
                    RaiseEvent OnReaderEventNotification(Me, Data)

                ElseIf TypeOf Msg Is KEEPALIVE Then
                    Send(New KEEPALIVE_ACK With {.MessageID = Msg.MessageID})
                    RaiseEvent OnKeepAlive(Me)

                ElseIf TypeOf Msg Is ResponseMessage AndAlso Msg.MessageID = mPendingId Then
                    mPendingReply = DirectCast(Msg, ResponseMessage)
                    mReplyEvent.Set()
                End If
            Catch ex As Exception
                ' A handler's fault must not end the connection.
                AppLogger.LogMsg(LogLevel.Error, "LLRPComm: exception handling {0}: {1}", Msg, ex)
            End Try
        End Sub

        Private Function Send(Msg As Message) As Boolean
            ' Encoding errors (an unregistered class) go to the caller.
            Dim Frame As Byte() = LLRPFrame.Encode(Msg)
            Try
                SyncLock mWriteLock
                    mStream.Write(Frame, 0, Frame.Length)
                End SyncLock
                Return True
            Catch ex As Exception
                ' The receive loop sees the closed socket and reports the loss.
                mClient?.Close()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sends Request with a new MessageID and returns the reader's answer, or Nothing when
        ''' there is no connection or no answer in time.
        ''' </summary>
        Private Function Transact(Request As Message) As ResponseMessage
            SyncLock mRequestLock
                If Not mConnected Then Return Nothing
                Request.MessageID = CUInt(Interlocked.Increment(mNextId))
                mPendingReply = Nothing
                mPendingId = Request.MessageID
                mReplyEvent.Reset()
                Dim Reply As ResponseMessage = Nothing
                If Send(Request) AndAlso mReplyEvent.WaitOne(Timeout_ms) Then
                    Reply = mPendingReply
                End If
                mPendingId = 0
                Return Reply
            End SyncLock
        End Function

        Private Function Succeeds(Request As Message) As Boolean
            Dim Reply As ResponseMessage = Transact(Request)
            If Reply IsNot Nothing AndAlso Not Reply.IsSuccess Then
                AppLogger.LogMsg(LogLevel.Warning, "LLRPComm: {0} refused: {1}", Request, Reply.LLRPStatus)
            End If
            Return Reply IsNot Nothing AndAlso Reply.IsSuccess
        End Function

#End Region

#Region " Requests "

        ''' <summary>
        ''' Response gets the answer when it is a T, ErrMsg when the reader answered with an
        ''' ERROR_MESSAGE; both stay Nothing when no answer came.
        ''' </summary>
        Public Function SendMessage(Of T As Message)(Cmd As Message, ByRef Response As T, ByRef ErrMsg As ERROR_MESSAGE) As Boolean
            Dim Reply As ResponseMessage = Transact(Cmd)
            ErrMsg = TryCast(Reply, ERROR_MESSAGE)
            Response = Nothing
            If ErrMsg Is Nothing AndAlso TypeOf Reply Is T Then
                Response = DirectCast(CObj(Reply), T)
            End If
            Return Response IsNot Nothing
        End Function

        Public Function SendMessage(Cmd As Message, ByRef Response As Message) As Boolean
            Dim ErrMsg As ERROR_MESSAGE = Nothing
            Return SendMessage(Of Message)(Cmd, Response, ErrMsg)
        End Function

        Public Function GetSupportedVersion(ByRef CurrentVersion As UInt16, ByRef SupportedVersion As UInt16) As Boolean
            Dim Reply As GET_SUPPORTED_VERSION_RESPONSE = TryCast(Transact(New GET_SUPPORTED_VERSION), GET_SUPPORTED_VERSION_RESPONSE)
            If Reply Is Nothing OrElse Not Reply.IsSuccess Then Return False
            CurrentVersion = Reply.CurrentVersion
            SupportedVersion = Reply.SupportedVersion
            Return True
        End Function

        Public Function GetReaderCapabilities(RequestedData As GetReaderCapabilitiesRequestedData, ByRef Data As List(Of Parameter)) As Boolean
            Dim Reply As ResponseMessage = Transact(New GET_READER_CAPABILITIES With {.RequestedData = RequestedData})
            If Reply Is Nothing OrElse Not Reply.IsSuccess Then Return False
            Data = Reply.SubParameters
            Return True
        End Function

        Public Function GetReaderConfig(RequestedData As GetReaderConfigRequestedData, ByRef Data As List(Of Parameter), AntennaID As UInt16, GPIPortNum As UInt16, GPOPortNum As UInt16) As Boolean
            Dim Reply As ResponseMessage = Transact(New GET_READER_CONFIG With {.RequestedData = RequestedData, .AntennaID = AntennaID, .GPIPortNum = GPIPortNum, .GPOPortNum = GPOPortNum})
            If Reply Is Nothing OrElse Not Reply.IsSuccess Then Return False
            Data = Reply.SubParameters
            Return True
        End Function

        Public Function ResetToFactoryDefaults() As Boolean
            Return Succeeds(New SET_READER_CONFIG(0, True))
        End Function

        Public Function AddROSpec(Spec As ROSpec) As Boolean
            Return Succeeds(New ADD_ROSPEC With {.ROSpec = Spec})
        End Function

        Public Function EnableROSpec(ROSpecID As UInt32) As Boolean
            Return Succeeds(New ENABLE_ROSPEC With {.ROSpecID = ROSpecID})
        End Function

        Public Function DisableROSpec(ROSpecID As UInt32) As Boolean
            Return Succeeds(New DISABLE_ROSPEC With {.ROSpecID = ROSpecID})
        End Function

        Public Function DeleteROSpec(ROSpecID As UInt32) As Boolean
            Return Succeeds(New DELETE_ROSPEC With {.ROSpecID = ROSpecID})
        End Function

        Public Function DeleteAccessSpec(AccessSpecID As UInt32) As Boolean
            Return Succeeds(New DELETE_ACCESSSPEC With {.AccessSpecID = AccessSpecID})
        End Function

        ''' <summary>
        ''' LLRP has no answer to this message: True when it was sent.
        ''' </summary>
        Public Function EnableEventsAndReports() As Boolean
            SyncLock mRequestLock
                If Not mConnected Then Return False
                Return Send(New ENABLE_EVENTS_AND_REPORTS With {.MessageID = CUInt(Interlocked.Increment(mNextId))})
            End SyncLock
        End Function

#End Region

    End Class

End Namespace
