Imports System.ServiceModel
Imports System.Runtime.Serialization
Imports System.Collections.Generic

''' <summary>
''' Joins the fields of a record in its ToString.
''' </summary>
Public Module CoreConstants
    Public Const CONCAT_STRING As String = "|"
End Module

''' <summary>
''' Error codes carried by the responses. NO_ERROR is the default of a response that succeeded.
''' </summary>
Public Enum ErrorCode
    NO_ERROR = 0
    GENERAL_ERROR = 1
    ''' <summary>The activation key or the AuthToken was not accepted.</summary>
    NOT_AUTHORIZED = 2
End Enum

''' <summary>
''' Base of every response: an error response carries ErrCode and ErrMsg with IsError set.
''' </summary>
<DataContract>
<Serializable>
Public Class CoreMessage

    Public Sub New()
        'BLANK
    End Sub

    Public Sub New(ErrCode As ErrorCode, ErrMsg As String)
        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg
        Me.IsError = True
    End Sub

    <DataMember(Order:=0)>
    Public ErrCode As ErrorCode

    <DataMember(Order:=1)>
    Public ErrMsg As String

    <DataMember(Order:=2)>
    Public IsError As Boolean

End Class

<DataContract>
<Serializable>
Public Class CoreResponse
    Inherits CoreMessage

    Public Sub New()
        'BLANK
    End Sub

    Public Sub New(ErrCode As ErrorCode, ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

End Class

<DataContract>
<Serializable>
Public Class ScanObservationResponse
    Inherits CoreMessage
End Class

<DataContract>
<Serializable>
Public Class lstScanObservationResponse
    Inherits CoreMessage
End Class

<DataContract>
<Serializable>
Public Class TableMaster
End Class

<DataContract>
<Serializable>
Public Class CoreTableMasterResponse
    Inherits CoreMessage
End Class

<DataContract>
<Serializable>
Public Class StationStatus
End Class

<DataContract>
<Serializable>
Public Class StationMaster
End Class

''' <summary>
''' A tag read the Core pushes to its subscribers.
''' </summary>
<DataContract>
<Serializable>
Public Class RFIDTagReadInfo

    <DataMember(Order:=0)>
    Public StationName As String

    <DataMember(Order:=1)>
    Public PortalName As String

    <DataMember(Order:=2)>
    Public EPC As String

    <DataMember(Order:=3)>
    Public Antenna As Integer

    <DataMember(Order:=4)>
    Public ReadTime As DateTime

End Class

<DataContract>
<Serializable>
Public Class RFIDTagReadInfoResponse
    Inherits CoreMessage
End Class

Public Delegate Sub RFIDTagReadDelegate(RFIDTagRead_Info As RFIDTagReadInfo)

''' <summary>
''' Calls the Core pushes back to a subscribed client.
''' </summary>
<ServiceContract>
Public Interface ICoreServiceEvents

    <OperationContract(IsOneWay:=True)>
    Sub RFIDTagRead(RFIDTagRead_Info As RFIDTagReadInfo)

End Interface

''' <summary>
''' The CabineTrack Core service. Calls that take an AuthToken need the token of a station signed in
''' with AuthenticateStation.
''' </summary>
<ServiceContract(CallbackContract:=GetType(ICoreServiceEvents))>
Public Interface ICoreService

    <OperationContract>
    Sub Subscribe()

    <OperationContract>
    Sub Unsubscribe()

    <OperationContract>
    Function GetVersion() As String

    <OperationContract>
    Function AuthenticateStation(ActivationKey As String) As CoreAuthResponse

    <OperationContract>
    Sub StationLogOff(AuthToken As String)

    <OperationContract>
    Function LogObservation(AuthToken As String, Obs As Observation) As CoreResponse

    <OperationContract>
    Function LogScanObservation(AuthToken As String, Obs As Observation) As ScanObservationResponse

    <OperationContract>
    Function LogPortalObservation(AuthToken As String, ObsList As List(Of Observation)) As lstScanObservationResponse

    <OperationContract>
    Function LogInitialization(AuthToken As String, Init As Observation) As CoreResponse

    <OperationContract>
    Function TableMaster_Insert(AuthToken As String, pTableMaster As TableMaster) As CoreResponse

    <OperationContract>
    Function TableMaster_Update(AuthToken As String, pTableMaster As TableMaster) As CoreResponse

    <OperationContract>
    Function TableMaster_GetByRecordId(AuthToken As String, RecordId As Integer) As CoreTableMasterResponse

    <OperationContract>
    Function TableMaster_GetByTableName(AuthToken As String, TableName As String) As CoreTableMasterResponse

    <OperationContract>
    Function TableMaster_GetAll(AuthToken As String) As CoreTableMasterResponse

    <OperationContract>
    Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse

    <OperationContract>
    Function GetStationActivity(AuthToken As String, _Station As String) As RFIDTagReadInfoResponse

    <OperationContract>
    Function GetStationByAuth(AuthToken As String) As StationMaster

    <OperationContract>
    Function GetAntennaListByStation(StationName As String) As List(Of AntennaMaster)

    <OperationContract>
    Function GetTagTypeByID(TagTypeID As Integer) As String

    <OperationContract>
    Function UpdateAntenna(AntMaster As AntennaMaster) As Boolean

    <OperationContract>
    Function UpdateStationPort(StnMaster As StationMaster) As Boolean

End Interface
