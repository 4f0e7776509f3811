' Defines the data-contract messages exchanged with a duplex WCF core service, and the client side
' of that service. CoreAuthResponse carries the token that AuthenticateStation returns; most other
' CoreClient calls take that token as their first argument, so a caller needs one before making
' them. AntennaMaster holds one antenna's settings plus per-reader, per-antenna flags, power and
' sensitivity, and AntennaMasterListResponse wraps a list of them. Each CoreClient method passes
' its arguments unchanged to the service channel. The service calls back into CoreCallbackHandler,
' which republishes each tag read through a shared event.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Runtime.Serialization
Imports RenleTro.RFID.EPCglobal
Imports System.Collections.Generic
''' <summary>
''' Result of AuthenticateStation. It is either an error, built through the base class's error
''' constructor, or a successful reply carrying the token and station type.
''' </summary>
<DataContract>
<Serializable>
<CLSCompliant(False)>
<DebuggerDisplay("{ToString(),nq}")>
Public Class CoreAuthResponse
    Inherits CoreMessage

#Region "Constructors"

    ' Default Constructor for XML Serialization
    Public Sub New()
        'BLANK
    End Sub
    ''' <summary>
    ''' Error form: the code and message are stored by the base class, and AuthToken and StationType
    ''' stay Nothing.
    ''' </summary>
    Public Sub New(ErrCode As ErrorCode, ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub
    ''' <summary>
    ''' Success form: the base is built through its parameterless constructor, so the reply counts
    ''' as a non-error response unless the base class decides otherwise.
    ''' </summary>
    Public Sub New(AuthToken As String, StationType As String)
        MyBase.New()
        Me.AuthToken = AuthToken
        Me.StationType = StationType
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' IsRequired means the data contract serializer rejects a reply whose token element is
    ''' missing, instead of leaving the field Nothing.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)>
    Public AuthToken As String

    ''' <summary>
    ''' Optional, so a reply without this element still deserializes, with StationType left as
    ''' Nothing.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=1)>
    Public StationType As String 'Portal, Initialization really the StationCode

#End Region

    ''' <summary>
    ''' Picks its text by IsError. For example, a success reply with token "abc" and type "Portal"
    ''' gives "AuthToken: abc, StationType: Portal", while an error reply shows only the code and
    ''' message.
    ''' </summary>
    Public Overrides Function ToString() As String
        If IsError Then
            Return $"ErrCode: {ErrCode} - Message: {ErrMsg}"
        Else
            Return $"AuthToken: {AuthToken}, StationType: {StationType}"
        End If

    End Function

End Class

''' <summary>
''' One antenna's configuration row, with a flat block of enabled, power and sensitivity fields for
''' readers 1 to 5 and antennas 1 to 4. The Order values fix the element sequence in the serialized
''' data.
''' </summary>
<DebuggerDisplay("{ToString(),nq}")>
<DataContract>
<Serializable>
Public Class AntennaMaster
    Inherits CoreMessage
#Region "Properties"

    <DataMember(Order:=0)>
    Public StationName As String

    <DataMember(Order:=1)>
    Public PortalName As String

    <DataMember(Order:=2)>
    Public AntennaID As Integer

    <DataMember(Order:=3)>
    Public RFIDAntenna As Integer

    <DataMember(Order:=4)>
    Public TxPower As Single

    <DataMember(Order:=5)>
    Public RxSensitivity As Integer

    <DataMember(Order:=6)>
    Public Enabled As Integer

    <DataMember(Order:=7)>
    Public TimeStamp As DateTime


    ''' <summary>
    ''' Joins only the first eight fields, separated by CONCAT_STRING; the per-reader fields do not
    ''' appear in this text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Join(CONCAT_STRING, StationName, PortalName, AntennaID, RFIDAntenna, TxPower, RxSensitivity, Enabled, TimeStamp.ToString)
    End Function

    ''' <summary>
    ''' From here on, each reader/antenna pair takes three consecutive members in the fixed pattern
    ''' Enabled, Pwr (a Double), Sens (an Integer).
    ''' </summary>
    <DataMember(Order:=8)>
    Public Reader1Ant1Enabled As Boolean

    <DataMember(Order:=9)>
    Public Reader1Ant1Pwr As Double

    <DataMember(Order:=10)>
    Public Reader1Ant1Sens As Integer

    <DataMember(Order:=11)>
    Public Reader1Ant2Enabled As Boolean

    <DataMember(Order:=12)>
    Public Reader1Ant2Pwr As Double

    <DataMember(Order:=13)>
    Public Reader1Ant2Sens As Integer

    <DataMember(Order:=14)>
    Public Reader1Ant3Enabled As Boolean

    <DataMember(Order:=15)>
    Public Reader1Ant3Pwr As Double

    <DataMember(Order:=16)>
    Public Reader1Ant3Sens As Integer

    <DataMember(Order:=17)>
    Public Reader1Ant4Enabled As Boolean

    <DataMember(Order:=18)>
    Public Reader1Ant4Pwr As Double

    <DataMember(Order:=19)>
    Public Reader1Ant4Sens As Integer

    <DataMember(Order:=20)>
    Public Reader2Ant1Enabled As Boolean

    <DataMember(Order:=21)>
    Public Reader2Ant1Pwr As Double

    <DataMember(Order:=22)>
    Public Reader2Ant1Sens As Integer

    <DataMember(Order:=23)>
    Public Reader2Ant2Enabled As Boolean

    <DataMember(Order:=24)>
    Public Reader2Ant2Pwr As Double

    <DataMember(Order:=25)>
    Public Reader2Ant2Sens As Integer

    <DataMember(Order:=26)>
    Public Reader2Ant3Enabled As Boolean

    <DataMember(Order:=27)>
    Public Reader2Ant3Pwr As Double

    <DataMember(Order:=28)>
    Public Reader2Ant3Sens As Integer

    <DataMember(Order:=29)>
    Public Reader2Ant4Enabled As Boolean

    <DataMember(Order:=30)>
    Public Reader2Ant4Pwr As Double

    <DataMember(Order:=31)>
    Public Reader2Ant4Sens As Integer

    <DataMember(Order:=32)>
    Public Reader3Ant1Enabled As Boolean

    <DataMember(Order:=33)>
    Public Reader3Ant1Pwr As Double

    <DataMember(Order:=34)>
    Public Reader3Ant1Sens As Integer

    <DataMember(Order:=35)>
    Public Reader3Ant2Enabled As Boolean

    <DataMember(Order:=36)>
    Public Reader3Ant2Pwr As Double

    <DataMember(Order:=37)>
    Public Reader3Ant2Sens As Integer

    <DataMember(Order:=38)>
    Public Reader3Ant3Enabled As Boolean

    <DataMember(Order:=39)>
    Public Reader3Ant3Pwr As Double

    <DataMember(Order:=40)>
    Public Reader3Ant3Sens As Integer

    <DataMember(Order:=41)>
    Public Reader3Ant4Enabled As Boolean

    <DataMember(Order:=42)>
    Public Reader3Ant4Pwr As Double

    <DataMember(Order:=43)>
    Public Reader3Ant4Sens As Integer

    <DataMember(Order:=44)>
    Public Reader4Ant1Enabled As Boolean

    <DataMember(Order:=45)>
    Public Reader4Ant1Pwr As Double

    <DataMember(Order:=46)>
    Public Reader4Ant1Sens As Integer

    <DataMember(Order:=47)>
    Public Reader4Ant2Enabled As Boolean

    <DataMember(Order:=48)>
    Public Reader4Ant2Pwr As Double

    <DataMember(Order:=49)>
    Public Reader4Ant2Sens As Integer

    <DataMember(Order:=50)>
    Public Reader4Ant3Enabled As Boolean

    <DataMember(Order:=51)>
    Public Reader4Ant3Pwr As Double

    <DataMember(Order:=52)>
    Public Reader4Ant3Sens As Integer

    <DataMember(Order:=53)>
    Public Reader4Ant4Enabled As Boolean

    <DataMember(Order:=54)>
    Public Reader4Ant4Pwr As Double

    <DataMember(Order:=55)>
    Public Reader4Ant4Sens As Integer

    <DataMember(Order:=44)>
    Public Reader5Ant1Enabled As Boolean

    <DataMember(Order:=45)>
    Public Reader5Ant1Pwr As Double

    <DataMember(Order:=46)>
    Public Reader5Ant1Sens As Integer

    <DataMember(Order:=47)>
    Public Reader5Ant2Enabled As Boolean

    <DataMember(Order:=48)>
    Public Reader5Ant2Pwr As Double

    <DataMember(Order:=49)>
    Public Reader5Ant2Sens As Integer

    <DataMember(Order:=50)>
    Public Reader5Ant3Enabled As Boolean

    <DataMember(Order:=51)>
    Public Reader5Ant3Pwr As Double

    <DataMember(Order:=52)>
    Public Reader5Ant3Sens As Integer

    <DataMember(Order:=53)>
    Public Reader5Ant4Enabled As Boolean

    <DataMember(Order:=54)>
    Public Reader5Ant4Pwr As Double

    <DataMember(Order:=55)>
    Public Reader5Ant4Sens As Integer
    ''' <summary>
    ''' Has no DataMember attribute, so the data contract serializer neither writes nor reads it,
    ''' and a deserialized instance has it as Nothing.
    ''' </summary>
    Public subscriber As ICoreServiceEvents

    ''' <summary>
    ''' Field-by-field equality over the same eight fields that ToString shows. The per-reader
    ''' settings and subscriber are ignored, so two rows that differ only in reader power still
    ''' compare equal.
    ''' </summary>
    Public Shared Shadows Function Compare(sc1 As AntennaMaster, sc2 As AntennaMaster) As Boolean

        ' VB's And does not short-circuit, so every comparison runs. Both arguments must be
        ' non-Nothing because their fields are read directly. TxPower is compared exactly as a
        ' Single, and TimeStamp must match to the tick.
        Return (sc1.StationName = sc2.StationName And sc1.PortalName = sc2.PortalName And
            sc1.AntennaID = sc2.AntennaID And sc1.RFIDAntenna = sc2.RFIDAntenna And
            sc1.TxPower = sc2.TxPower And sc1.RxSensitivity = sc2.RxSensitivity And
            sc1.Enabled = sc2.Enabled And sc1.TimeStamp = sc2.TimeStamp)

    End Function

    ''' <summary>
    ''' Returns a Boolean rather than an ordering integer, and simply delegates to the shared
    ''' Compare with Me as the first argument.
    ''' </summary>
    Public Overloads Function CompareTo(StnConfig As AntennaMaster) As Boolean

        Return Compare(Me, StnConfig)

    End Function

    ''' <summary>
    ''' Goes through sc1's CompareTo, so the left operand must not be Nothing. The result is the
    ''' same eight-field equality as Compare.
    ''' </summary>
    Public Shared Operator =(sc1 As AntennaMaster, sc2 As AntennaMaster) As Boolean
        Return sc1.CompareTo(sc2)
    End Operator

    ''' <summary>
    ''' Plain negation of the = operator, so the same eight fields and the same non-Nothing left
    ''' operand apply.
    ''' </summary>
    Public Shared Operator <>(sc1 As AntennaMaster, sc2 As AntennaMaster) As Boolean
        Return Not sc1.CompareTo(sc2)
    End Operator

#End Region

End Class

''' <summary>
''' Reply wrapper for a list of antenna rows, with the same error and success construction pattern
''' as CoreAuthResponse.
''' </summary>
<DataContract>
<Serializable>
<CLSCompliant(False)>
<DebuggerDisplay("{ToString(),nq}")>
Public Class AntennaMasterListResponse
    Inherits CoreMessage

#Region "Constructors"
    ' Default Constructor for XML Serialization
    Public Sub New()
        'BLANK
    End Sub
    Public Sub New(ErrCode As ErrorCode, ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub
    ''' <summary>
    ''' Copies the caller's items into a new list, so later changes to the caller's list do not
    ''' affect this response. A Nothing argument yields an empty list rather than a Nothing one.
    ''' </summary>
    Public Sub New(value As List(Of AntennaMaster))
        MyBase.New()

        AntennaMasterList = New List(Of AntennaMaster)

        If value IsNot Nothing Then
            AntennaMasterList.AddRange(value)

        End If

    End Sub

#End Region

#Region "Properties"

    <DataMember(Order:=0)>
    Public AntennaMasterList As List(Of AntennaMaster)

    ''' <summary>
    ''' No constructor here sets this field, so it stays 0 unless a caller assigns it; it is not
    ''' derived from AntennaMasterList.Count.
    ''' </summary>
    <DataMember(Order:=1)>
    Public AntennaMasterCnt As Integer

#End Region


End Class

''' <summary>
''' Duplex WCF proxy. Each ICoreService method forwards to Me.Channel and returns the service's
''' answer or exception unchanged. Service-to-client calls arrive through the callback object held
''' in the InstanceContext passed to every constructor.
''' </summary>
Public Class CoreClient
    Inherits DuplexClientBase(Of ICoreService)
    Implements ICoreService

    ''' <summary>
    ''' Every overload passes the callback context to DuplexClientBase. The others differ only in
    ''' how the endpoint is found: by configuration name, by configuration plus an overriding
    ''' address, or by an explicit binding and address.
    ''' </summary>
    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext)
        MyBase.New(callbackInstance)
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext, endpointConfigurationName As String)
        MyBase.New(callbackInstance, endpointConfigurationName)
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext, endpointConfigurationName As String, remoteAddress As String)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext, endpointConfigurationName As String, remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext, binding As System.ServiceModel.Channels.Binding, remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(callbackInstance, binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' Subscribe and Unsubscribe carry no arguments; the service can only identify the caller
    ''' through this client's duplex session and callback context.
    ''' </summary>
    Public Sub Subscribe() Implements ICoreService.Subscribe
        Me.Channel.Subscribe()
    End Sub

    Public Sub Unsubscribe() Implements ICoreService.Unsubscribe
        Me.Channel.Unsubscribe()
    End Sub

    Public Function GetVersion() As String Implements ICoreService.GetVersion
        Return Me.Channel.GetVersion()
    End Function

    ''' <summary>
    ''' The activation key is exchanged for a CoreAuthResponse. Check IsError before using its
    ''' AuthToken in later calls such as the Log and TableMaster operations.
    ''' </summary>
    Public Function AuthenticateStation(ActivationKey As String) As CoreAuthResponse Implements ICoreService.AuthenticateStation
        Return Me.Channel.AuthenticateStation(ActivationKey)
    End Function

    Public Sub StationLogOff(AuthToken As String) Implements ICoreService.StationLogOff
        Me.Channel.StationLogOff(AuthToken)
    End Sub

    Public Function LogObservation(AuthToken As String, Obs As Observation) As CoreResponse Implements ICoreService.LogObservation
        Return Me.Channel.LogObservation(AuthToken, Obs)
    End Function

    Public Function LogScanObservation(AuthToken As String, Obs As Observation) As ScanObservationResponse Implements ICoreService.LogScanObservation
        Return Me.Channel.LogScanObservation(AuthToken, Obs)
    End Function

    ''' <summary>
    ''' Sends a whole batch of observations in one call, and the reply type is a list of scan
    ''' responses rather than a single one.
    ''' </summary>
    Public Function LogPortalObservation(AuthToken As String, ObsList As List(Of Observation)) As lstScanObservationResponse Implements ICoreService.LogPortalObservation
        Return Me.Channel.LogPortalObservation(AuthToken, ObsList)
    End Function

    Public Function LogInitialization(AuthToken As String, Init As Observation) As CoreResponse Implements ICoreService.LogInitialization
        Return Me.Channel.LogInitialization(AuthToken, Init)
    End Function

    Public Function TableMaster_Insert(AuthToken As String, pTableMaster As TableMaster) As CoreResponse Implements ICoreService.TableMaster_Insert
        Return Me.Channel.TableMaster_Insert(AuthToken, pTableMaster)
    End Function

    Public Function TableMaster_Update(AuthToken As String, pTableMaster As TableMaster) As CoreResponse Implements ICoreService.TableMaster_Update
        Return Me.Channel.TableMaster_Update(AuthToken, pTableMaster)
    End Function

    Public Function TableMaster_GetByRecordId(AuthToken As String, RecordId As Integer) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetByRecordId
        Return Me.Channel.TableMaster_GetByRecordId(AuthToken, RecordId)
    End Function

    Public Function TableMaster_GetByTableName(AuthToken As String, TableName As String) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetByTableName
        Return Me.Channel.TableMaster_GetByTableName(AuthToken, TableName)
    End Function

    Public Function TableMaster_GetAll(AuthToken As String) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetAll
        Return Me.Channel.TableMaster_GetAll(AuthToken)
    End Function

    Public Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus
        Return Me.Channel.SetStationStatus(AuthToken, Status)
    End Function

    Public Function GetStationActivity(AuthToken As String, _Station As String) As RFIDTagReadInfoResponse Implements ICoreService.GetStationActivity
        Return Me.Channel.GetStationActivity(AuthToken, _Station)
    End Function

    Public Function GetStationByAuth(AuthToken As String) As StationMaster Implements ICoreService.GetStationByAuth
        Return Me.Channel.GetStationByAuth(AuthToken)
    End Function

    ''' <summary>
    ''' Unlike most operations here, this and the remaining lookups and updates take no AuthToken.
    ''' </summary>
    Public Function GetAntennaListByStation(StationName As String) As List(Of AntennaMaster) Implements ICoreService.GetAntennaListByStation
        Return Me.Channel.GetAntennaListByStation(StationName)
    End Function

    Public Function GetTagTypeByID(TagTypeID As Integer) As String Implements ICoreService.GetTagTypeByID
        Return Me.Channel.GetTagTypeByID(TagTypeID)
    End Function

    Public Function UpdateAntenna(AntMaster As AntennaMaster) As Boolean Implements ICoreService.UpdateAntenna
        Return Me.Channel.UpdateAntenna(AntMaster)
    End Function

    Public Function UpdateStationPort(StnMaster As StationMaster) As Boolean Implements ICoreService.UpdateStationPort
        Return Me.Channel.UpdateStationPort(StnMaster)
    End Function

End Class

''' <summary>
''' Callback target that the service invokes through ICoreServiceEvents; an instance of it belongs
''' in the InstanceContext given to CoreClient.
''' </summary>
Public Class CoreCallbackHandler
    Implements ICoreServiceEvents

    ''' <summary>
    ''' Shared, so handlers attached here receive reads from every CoreCallbackHandler instance, and
    ''' they stay attached until they are explicitly removed.
    ''' </summary>
    Public Shared Event RFIDTagReadEvent As RFIDTagReadDelegate

    Sub RFIDTagRead(RFIDTagRead_Info As RFIDTagReadInfo) Implements ICoreServiceEvents.RFIDTagRead

        ' Handlers run synchronously on the thread that delivers the callback. When no handler is
        ' attached, RaiseEvent does nothing.
        RaiseEvent RFIDTagReadEvent(RFIDTagRead_Info)

    End Sub

End Class
