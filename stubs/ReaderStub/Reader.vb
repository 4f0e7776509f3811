' Stand-in for an LLRP RFID reader: answers one LLRPComm client at a time, keeps its ROSpecs and
' reports tags and GPI events.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.RFID.Impinj.LLRP

Public Class Reader
    Private ReadOnly mSerial As String
    Private ReadOnly mMAC As List(Of Byte)
    Private ReadOnly mManufacturer As UInt32
    Private ReadOnly mModel As UInt32
    Private ReadOnly mFirmware As String
    Private ReadOnly mAntennaCount As UInt16
    Private ReadOnly mTxPower As List(Of Double)
    Private ReadOnly mRxSensitivity As List(Of Double)
    Private ReadOnly mTagsFile As String

    Private mListener As TcpListener
    Private mClient As TcpClient
    Private ReadOnly mWriteLock As New Object
    ' Guards the reader state below.
    Private ReadOnly mLock As New Object
    Private ReadOnly mROSpecs As New SortedDictionary(Of UInt32, ROSpec)
    Private mGPIEventsOn As Boolean
    Private ReadOnly mGPIStates As New SortedDictionary(Of UInt16, GPIPortState)
    Private mVersionPolls As Integer

    Public Sub New(Settings As Dictionary(Of String, String))
        mSerial = Settings("SerialNumber")
        mMAC = Settings("MACAddress").Split("-"c, ":"c).Select(Function(h) Byte.Parse(h, NumberStyles.HexNumber)).ToList()
        mManufacturer = UInt32.Parse(Settings("ManufacturerCode"))
        mModel = UInt32.Parse(Settings("ModelName"))
        mFirmware = Settings("FirmwareVersion")
        mAntennaCount = UInt16.Parse(Settings("AntennaCount"))
        mTxPower = ParseTable(Settings("TxPowerTable_dBm"))
        mRxSensitivity = ParseTable(Settings("RxSensitivityTable_dBm"))
        mTagsFile = Settings("TagsFile")
        For Port As UInt16 = 1 To 4
            mGPIStates(Port) = GPIPortState.Low
        Next
    End Sub

    ''' <summary>
    ''' "from:to:step" or a comma list of dBm values.
    ''' </summary>
    Private Shared Function ParseTable(Text As String) As List(Of Double)
        Dim Values As New List(Of Double)
        If Text.Contains(":") Then
            Dim P As Double() = Text.Split(":"c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
            Dim V As Double = P(0)
            While V <= P(1) + 0.000001
                Values.Add(V)
                V += P(2)
            End While
        Else
            Values.AddRange(Text.Split(","c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)))
        End If
        Return Values
    End Function

    Private Shared Sub Say(Format As String, ParamArray Args As Object())
        Console.WriteLine(Now.ToString("HH:mm:ss.fff") & " " & String.Format(Format, Args))
    End Sub

#Region " Connections "

    Public Sub Listen(Address As IPAddress, Port As Integer)
        mListener = New TcpListener(Address, Port)
        mListener.Start()
        Say("Reader stand-in {0} (MAC {1}, {2} antennas) listening on {3}:{4}", mSerial, String.Join("-", mMAC.Select(Function(b) b.ToString("X2"))), mAntennaCount, Address, Port)
    End Sub

    ''' <summary>
    ''' Like a real reader, it takes one client; a second one is told so and closed.
    ''' </summary>
    Public Sub AcceptLoop()
        Do
            Dim Client As TcpClient = mListener.AcceptTcpClient()
            Dim Attempt As New ConnectionAttemptEvent With {.Status = ConnectionAttemptStatusType.Success}
            If mClient IsNot Nothing Then
                Attempt.Status = ConnectionAttemptStatusType.Failed_Client_Initiated_Connection_Exists
            End If
            Say("Client {0} connecting: {1}", Client.Client.RemoteEndPoint, Attempt.Status)
            Dim Ntf As New READER_EVENT_NOTIFICATION
            Ntf.ReaderEventNotificationData.SubParameters.Add(Attempt)
            If Attempt.Status <> ConnectionAttemptStatusType.Success Then
                Send(Client, Ntf)
                Client.Close()
            Else
                mClient = Client
                mVersionPolls = 0
                Send(Client, Ntf)
                Dim T As New Thread(AddressOf Serve) With {.IsBackground = True}
                T.Start(Client)
            End If
        Loop
    End Sub

    Private Sub Serve(State As Object)
        Dim Client As TcpClient = DirectCast(State, TcpClient)
        Try
            Dim Stream As NetworkStream = Client.GetStream()
            Do
                Dim Msg As Message = LLRPFrame.Read(Stream)
                Dim Reply As ResponseMessage
                If Msg Is Nothing Then
                    Say("<- a message this reader does not understand")
                    Reply = New ERROR_MESSAGE With {.LLRPStatus = New LLRPStatus(StatusCode.M_UnsupportedMessage, "message not understood")}
                Else
                    Print(Msg)
                    Reply = Handle(Msg)
                End If
                If Reply IsNot Nothing Then
                    If Msg IsNot Nothing Then Reply.MessageID = Msg.MessageID
                    If Not Reply.IsSuccess Then Say("-> {0}: {1}", Reply, Reply.LLRPStatus)
                    Send(Client, Reply)
                End If
                If TypeOf Msg Is CLOSE_CONNECTION Then Exit Do
                If TypeOf Msg Is ENABLE_ROSPEC AndAlso Reply.IsSuccess AndAlso Not String.IsNullOrEmpty(mTagsFile) Then
                    For Each Line As String In File.ReadAllLines(mTagsFile)
                        If Line.Trim() <> "" AndAlso Not Line.Trim().StartsWith("#") Then ReportTag(Line.Trim())
                    Next
                End If
            Loop
        Catch ex As Exception
            If TypeOf ex IsNot EndOfStreamException Then Say("Connection error: {0}", ex.Message)
        End Try
        Client.Close()
        mClient = Nothing
        Say("Client disconnected")
    End Sub

    Private Function Send(Client As TcpClient, Msg As Message) As Boolean
        Try
            Dim Frame As Byte() = LLRPFrame.Encode(Msg)
            SyncLock mWriteLock
                Client.GetStream().Write(Frame, 0, Frame.Length)
            End SyncLock
            Return True
        Catch ex As Exception
            Say("Send failed: {0}", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prints each message. The client's liveness polls are printed once, then counted.
    ''' </summary>
    Private Sub Print(Msg As Message)
        If TypeOf Msg Is GET_SUPPORTED_VERSION Then
            mVersionPolls += 1
            If mVersionPolls > 1 Then Return
        ElseIf mVersionPolls > 1 Then
            Say("<- ({0} more GET_SUPPORTED_VERSION)", mVersionPolls - 1)
            mVersionPolls = 0
        End If

        Dim Detail As String = ""
        If TypeOf Msg Is SET_READER_CONFIG Then
            Dim Cmd = DirectCast(Msg, SET_READER_CONFIG)
            Detail = If(Cmd.ResetToFactoryDefault, "reset to factory defaults ", "") &
                String.Join(", ", Cmd.SubParameters.Select(Function(p) Describe(p)))
        ElseIf TypeOf Msg Is ADD_ROSPEC Then
            Detail = Describe(DirectCast(Msg, ADD_ROSPEC).ROSpec)
        ElseIf TypeOf Msg Is ENABLE_ROSPEC OrElse TypeOf Msg Is DISABLE_ROSPEC OrElse TypeOf Msg Is DELETE_ROSPEC Then
            Detail = "ROSpec " & CObj(Msg).ROSpecID.ToString()
        ElseIf TypeOf Msg Is GET_READER_CONFIG Then
            Detail = DirectCast(Msg, GET_READER_CONFIG).RequestedData.ToString()
        End If
        Say("<- {0} {1}", Msg, Detail)
    End Sub

    Private Function Describe(P As Parameter) As String
        If TypeOf P Is ROSpec Then
            Dim Spec = DirectCast(P, ROSpec)
            Dim All = Flatten(Spec)
            Dim Text = String.Format("ROSpec {0} ({1}): antennas {2}", Spec.ROSpecID, Spec.CurrentState,
                                     String.Join(",", All.OfType(Of AISpec).SelectMany(Function(a) a.AntennaIDs)))
            For Each RFC In All.OfType(Of C1G2RFControl).Take(1)
                Text &= "; mode " & RFC.ModeIndex
            Next
            For Each SC In All.OfType(Of C1G2SingulationControl).Take(1)
                Text &= "; session " & SC.Session
            Next
            For Each SM In All.OfType(Of ImpinjInventorySearchMode).Take(1)
                Text &= "; search " & SM.InventorySearchMode.ToString()
            Next
            For Each AC In All.OfType(Of AntennaConfiguration)
                Text &= String.Format("; antenna {0}: {1} dBm, sensitivity {2} dBm", AC.AntennaID,
                                      TableValue(mTxPower, AC.RFTransmitter.Select(Function(t) t.TransmitPower).FirstOrDefault()),
                                      TableValue(mRxSensitivity, AC.RFReceiver.Select(Function(r) r.ReceiverSensitivity).FirstOrDefault()))
            Next
            Return Text
        ElseIf TypeOf P Is ReaderEventNotificationSpec Then
            Return "events on: " & String.Join(",", DirectCast(P, ReaderEventNotificationSpec).EventNotificationState.
                                                    Where(Function(e) e.NotificationState).Select(Function(e) e.EventType.ToString()))
        ElseIf TypeOf P Is GPOWriteData Then
            Dim G = DirectCast(P, GPOWriteData)
            Return String.Format("GPO {0} = {1}", G.GPOPortNumber, G.GPOData)
        End If
        Return P.ToString()
    End Function

    Private Shared Function TableValue(Table As List(Of Double), Index As UInt16) As String
        If Index < 1 OrElse Index > Table.Count Then Return "index " & Index & " (not in the table)"
        Return Table(Index - 1).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' P and every parameter under it.
    ''' </summary>
    Private Shared Function Flatten(P As Parameter) As List(Of Parameter)
        Dim Result As New List(Of Parameter) From {P}
        Dim Children As New List(Of Parameter)(P.SubParameters)
        If TypeOf P Is AntennaConfiguration Then
            Children.AddRange(DirectCast(P, AntennaConfiguration).AirProtocolInventoryCommandSettings)
        End If
        For Each C In Children
            Result.AddRange(Flatten(C))
        Next
        Return Result
    End Function

#End Region

#Region " Requests "

    Private Function Handle(Msg As Message) As ResponseMessage
        SyncLock mLock
            If TypeOf Msg Is GET_SUPPORTED_VERSION Then
                Return New GET_SUPPORTED_VERSION_RESPONSE With {.CurrentVersion = 1, .SupportedVersion = 1}

            ElseIf TypeOf Msg Is IMPINJ_ENABLE_EXTENSIONS Then
                Return New IMPINJ_ENABLE_EXTENSIONS_RESPONSE

            ElseIf TypeOf Msg Is SET_READER_CONFIG Then
                Dim Cmd = DirectCast(Msg, SET_READER_CONFIG)
                If Cmd.ResetToFactoryDefault Then
                    mROSpecs.Clear()
                    mGPIEventsOn = False
                End If
                ' Of the settings, only a factory reset and the GPI event switch change state
                ' here. Antenna configurations, report and keepalive specs and GPO writes are
                ' printed and then dropped, and no refusal is sent. An LLRP reader applies them.
                For Each Spec In Cmd.SubParameters.OfType(Of ReaderEventNotificationSpec)
                    For Each St In Spec.EventNotificationState.Where(Function(e) e.EventType = NotificationEventType.GPIEvent)
                        mGPIEventsOn = St.NotificationState
                    Next
                Next
                Return New SET_READER_CONFIG_RESPONSE

            ElseIf TypeOf Msg Is GET_READER_CAPABILITIES Then
                Return Capabilities()

            ElseIf TypeOf Msg Is GET_READER_CONFIG Then
                Dim Cmd = DirectCast(Msg, GET_READER_CONFIG)
                Dim Reply As New GET_READER_CONFIG_RESPONSE
                ' When all data is requested, this stub returns only the identification and the
                ' GPI port states. An LLRP reader also returns its antenna properties and
                ' configurations, event, report and keepalive specs and GPO data.
                If Cmd.RequestedData = GetReaderConfigRequestedData.All OrElse Cmd.RequestedData = GetReaderConfigRequestedData.Identification Then
                    Reply.SubParameters.Add(New Identification With {.IDType = IdentificationType.MAC_EUI48, .ReaderID = mMAC})
                End If
                If Cmd.RequestedData = GetReaderConfigRequestedData.All OrElse Cmd.RequestedData = GetReaderConfigRequestedData.Status Then
                    For Each Port In mGPIStates
                        If Cmd.GPIPortNum = 0 OrElse Cmd.GPIPortNum = Port.Key Then
                            Reply.SubParameters.Add(New GPIPortCurrentState(Port.Key, True, Port.Value))
                        End If
                    Next
                End If
                Return Reply

            ElseIf TypeOf Msg Is ADD_ROSPEC Then
                Dim Spec As ROSpec = DirectCast(Msg, ADD_ROSPEC).ROSpec
                If Spec Is Nothing OrElse Spec.ROSpecID = 0 OrElse mROSpecs.ContainsKey(Spec.ROSpecID) Then
                    Return Refuse(New ADD_ROSPEC_RESPONSE, "ROSpec ID 0, missing or already added")
                End If
                Spec.CurrentState = ROSpecState.Disabled
                mROSpecs(Spec.ROSpecID) = Spec
                Return New ADD_ROSPEC_RESPONSE

            ElseIf TypeOf Msg Is ENABLE_ROSPEC Then
                ' An LLRP reader moves an enabled ROSpec only to Inactive, and the ROSpec becomes
                ' Active at its start trigger or on START_ROSPEC. This stub sets it to Active at
                ' once, so tags are reported as soon as it is enabled. START_ROSPEC and
                ' STOP_ROSPEC are not handled here and get the unsupported-message refusal.
                Return SetROSpecs(DirectCast(Msg, ENABLE_ROSPEC).ROSpecID, ROSpecState.Active, New ENABLE_ROSPEC_RESPONSE)

            ElseIf TypeOf Msg Is DISABLE_ROSPEC Then
                Return SetROSpecs(DirectCast(Msg, DISABLE_ROSPEC).ROSpecID, ROSpecState.Disabled, New DISABLE_ROSPEC_RESPONSE)

            ElseIf TypeOf Msg Is DELETE_ROSPEC Then
                Dim Id As UInt32 = DirectCast(Msg, DELETE_ROSPEC).ROSpecID
                If Id = 0 Then
                    mROSpecs.Clear()
                ElseIf Not mROSpecs.Remove(Id) Then
                    Return Refuse(New DELETE_ROSPEC_RESPONSE, "no ROSpec " & Id)
                End If
                Return New DELETE_ROSPEC_RESPONSE

            ElseIf TypeOf Msg Is DELETE_ACCESSSPEC Then
                ' This reader keeps no AccessSpecs.
                Dim Id As UInt32 = DirectCast(Msg, DELETE_ACCESSSPEC).AccessSpecID
                If Id <> 0 Then Return Refuse(New DELETE_ACCESSSPEC_RESPONSE, "no AccessSpec " & Id)
                Return New DELETE_ACCESSSPEC_RESPONSE

            ElseIf TypeOf Msg Is CLOSE_CONNECTION Then
                Return New CLOSE_CONNECTION_RESPONSE

            ElseIf TypeOf Msg Is ENABLE_EVENTS_AND_REPORTS OrElse TypeOf Msg Is KEEPALIVE_ACK Then
                Return Nothing
            End If
            Return Refuse(New ERROR_MESSAGE, "unsupported message")
        End SyncLock
    End Function

    Private Shared Function Refuse(Reply As ResponseMessage, Text As String) As ResponseMessage
        Reply.LLRPStatus = New LLRPStatus(If(TypeOf Reply Is ERROR_MESSAGE, StatusCode.M_UnsupportedMessage, StatusCode.M_FieldError), Text)
        Return Reply
    End Function

    ''' <summary>
    ''' ID 0 means every ROSpec.
    ''' </summary>
    Private Function SetROSpecs(Id As UInt32, State As ROSpecState, Reply As ResponseMessage) As ResponseMessage
        If Id <> 0 AndAlso Not mROSpecs.ContainsKey(Id) Then Return Refuse(Reply, "no ROSpec " & Id)
        For Each Spec In mROSpecs.Values
            If Id = 0 OrElse Spec.ROSpecID = Id Then Spec.CurrentState = State
        Next
        Return Reply
    End Function

    Private Function Capabilities() As GET_READER_CAPABILITIES_RESPONSE
        Dim Reply As New GET_READER_CAPABILITIES_RESPONSE

        Dim General As New GeneralDeviceCapabilities With {.DeviceManufacturerName = mManufacturer, .ModelName = mModel,
            .ReaderFirmwareVersion = mFirmware, .MaxNumberOfAntennaSupported = mAntennaCount}
        For i As Integer = 0 To mRxSensitivity.Count - 1
            General.SubParameters.Add(New ReceiveSensitivityTableEntry With {.Index = CUShort(i + 1), .ReceiveSensitivityValue = CShort(Math.Round(mRxSensitivity(i)))})
        Next
        Reply.SubParameters.Add(General)

        Dim Band As New UHFBandCapabilities
        For i As Integer = 0 To mTxPower.Count - 1
            Band.SubParameters.Add(New TransmitPowerLevelTableEntry With {.Index = CUShort(i + 1), .TransmitPowerValue = CShort(Math.Round(mTxPower(i) * 100))})
        Next
        Dim Regulatory As New RegulatoryCapabilities
        Regulatory.SubParameters.Add(Band)
        Reply.SubParameters.Add(Regulatory)

        Reply.SubParameters.Add(New ImpinjDetailedVersion With {.SerialNumber = mSerial})
        Return Reply
    End Function

#End Region

#Region " Console commands "

    Public Sub PrintStatus()
        SyncLock mLock
            Say("Client: {0}; GPI events {1}; {2} ROSpec(s)", If(mClient Is Nothing, "none", "connected"), If(mGPIEventsOn, "on", "off"), mROSpecs.Count)
            For Each Spec In mROSpecs.Values
                Say("  {0}", Describe(Spec))
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Line: EPC hex (- for an empty EPC) [antenna] [rssi] [TID hex]. Reported only while a ROSpec is enabled and on
    ''' one of its antennas (all of them when it names none); with no antenna given, its first one.
    ''' </summary>
    Public Sub ReportTag(Line As String)
        Dim Words As String() = Line.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
        Dim EPC As UInt16() = If(Words(0) = "-", New UInt16() {}, HexWords(Words(0)))
        Dim Antenna As UInt16 = 0
        Dim RSSI As SByte = -60
        Dim TID As UInt16() = If(Words.Length > 3, HexWords(Words(3)), {})
        If EPC Is Nothing OrElse TID Is Nothing OrElse
                (Words.Length > 1 AndAlso Not UInt16.TryParse(Words(1), Antenna)) OrElse
                (Words.Length > 2 AndAlso Not SByte.TryParse(Words(2), RSSI)) Then
            Say("Not a tag line (EPC hex [antenna] [rssi] [TID hex]; hex in whole 16-bit words): {0}", Line)
            Return
        End If

        Dim Client As TcpClient = mClient
        Dim Enabled As New SortedSet(Of UInt16)
        SyncLock mLock
            For Each Spec In mROSpecs.Values.Where(Function(s) s.CurrentState = ROSpecState.Active)
                ' An AISpec naming no antenna reads on all of them, as antenna 0 does.
                For Each Id In Flatten(Spec).OfType(Of AISpec).SelectMany(Function(a) If(a.AntennaIDs.Count = 0, {0US}, a.AntennaIDs.ToArray()))
                    If Id = 0 Then
                        For a As UInt16 = 1 To mAntennaCount
                            Enabled.Add(a)
                        Next
                    ElseIf Id <= mAntennaCount Then
                        Enabled.Add(Id)
                    End If
                Next
            Next
        End SyncLock
        If Antenna = 0 AndAlso Enabled.Count > 0 Then Antenna = Enabled.Min
        If Client Is Nothing OrElse Enabled.Count = 0 Then
            Say("Not reported: {0}", If(Client Is Nothing, "no client", "no ROSpec enabled with an antenna"))
            Return
        ElseIf Not Enabled.Contains(Antenna) Then
            Say("Not reported: antenna {0} is not enabled (enabled: {1})", Antenna, String.Join(",", Enabled))
            Return
        End If

        Dim Trd As New TagReportData
        Trd.SubParameters.Add(If(EPC.Length = 6, New EPC96 With {.EPCAsWords = EPC}, New EPCData With {.EPCAsWords = EPC}))
        Trd.SubParameters.Add(New C1G2PC With {.PCBits = CUShort(EPC.Length << 11)})
        Trd.SubParameters.Add(New AntennaID With {.AntennaID = Antenna})
        Trd.SubParameters.Add(New PeakRSSI With {.PeakRSSI = RSSI})
        If TID.Length > 0 Then Trd.SubParameters.Add(New ImpinjSerializedTID With {.TID = TID.ToList()})
        ' Each tag goes out at once in a report of its own, and any ROReportSpec in the ROSpec is
        ' ignored. An LLRP reader groups and times its RO_ACCESS_REPORTs by that spec.
        Dim Report As New RO_ACCESS_REPORT
        Report.TagReportData.Add(Trd)
        If Send(Client, Report) Then
            Say("-> RO_ACCESS_REPORT: EPC {0} antenna {1} RSSI {2}{3}", Words(0).ToUpperInvariant(), Antenna, RSSI,
                If(TID.Length > 0, " TID " & Words(3).ToUpperInvariant(), ""))
        End If
    End Sub

    ''' <summary>
    ''' Nothing unless Text is hex digits in whole 16-bit words.
    ''' </summary>
    Private Shared Function HexWords(Text As String) As UInt16()
        If Text.Length = 0 OrElse Text.Length Mod 4 <> 0 OrElse Not Text.All(Function(c) Uri.IsHexDigit(c)) Then Return Nothing
        Return Enumerable.Range(0, Text.Length \ 4).Select(Function(i) UInt16.Parse(Text.Substring(i * 4, 4), NumberStyles.HexNumber)).ToArray()
    End Function

    Public Sub SendGPIEvent(Port As UInt16, High As Boolean)
        Dim Client As TcpClient = mClient
        SyncLock mLock
            mGPIStates(Port) = If(High, GPIPortState.High, GPIPortState.Low)
            If Client Is Nothing OrElse Not mGPIEventsOn Then
                Say("GPI {0} is {1}; no event sent ({2})", Port, mGPIStates(Port), If(Client Is Nothing, "no client", "GPI events are off"))
                Return
            End If
        End SyncLock
        Dim Ntf As New READER_EVENT_NOTIFICATION
        Ntf.ReaderEventNotificationData.SubParameters.Add(New GPIEvent With {.GPIPortNumber = Port, .GPIEvent = High})
        If Send(Client, Ntf) Then Say("-> READER_EVENT_NOTIFICATION: GPI {0} {1}", Port, If(High, "high", "low"))
    End Sub

#End Region

End Class
