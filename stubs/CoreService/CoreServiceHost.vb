' Stand-in for the CabineTrack Core service: the host and its answers.
Imports System.Configuration
Imports System.Globalization
Imports System.IO

Public Class CoreServiceHost

    ''' <summary>Hosts the service on net.tcp://127.0.0.1:port/CoreService (duplex, no security).</summary>
    Public Shared Function Open(port As Integer) As ServiceHost
        Dim host As New ServiceHost(GetType(CoreServiceStandIn), New Uri($"net.tcp://127.0.0.1:{port}/CoreService"))
        host.AddServiceEndpoint(GetType(ICoreService), New NetTcpBinding(SecurityMode.None), "")
        host.Open()
        Return host
    End Function

End Class

''' <summary>
''' Refuses every sign-in (the reader licence check) and every AuthToken, since it issues none.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class CoreServiceStandIn
    Implements ICoreService

    Private Const VERSION As String = "CoreService stand-in 1.0"

    Private Shared Sub Print(fmt As String, ParamArray args() As Object)
        Console.WriteLine(Date.Now.ToString("HH:mm:ss.fff") & " " & String.Format(fmt, args))
    End Sub

    Private Shared Function NotUsed(name As String) As FaultException
        Print("{0}: not served", name)
        Return New FaultException($"{name} is not served by the Core stand-in.")
    End Function

    Private Shared Function TokenRefused(name As String, AuthToken As String) As CoreResponse
        Print("{0}: AuthToken '{1}' refused (never issued)", name, AuthToken)
        Return New CoreResponse(ErrorCode.NOT_AUTHORIZED, "Unknown AuthToken.")
    End Function

    Public Sub Subscribe() Implements ICoreService.Subscribe
        Print("Subscribe")
    End Sub

    Public Sub Unsubscribe() Implements ICoreService.Unsubscribe
        Print("Unsubscribe")
    End Sub

    Public Function GetVersion() As String Implements ICoreService.GetVersion
        Print("GetVersion")
        Return VERSION
    End Function

    Public Function AuthenticateStation(ActivationKey As String) As CoreAuthResponse Implements ICoreService.AuthenticateStation
        Print("AuthenticateStation '{0}': refused", ActivationKey)
        Return New CoreAuthResponse(ErrorCode.NOT_AUTHORIZED, "Activation key not licensed.")
    End Function

    Public Sub StationLogOff(AuthToken As String) Implements ICoreService.StationLogOff
        Print("StationLogOff: AuthToken '{0}' refused (never issued)", AuthToken)
        Throw New FaultException("Unknown AuthToken.")
    End Sub

    Public Function LogObservation(AuthToken As String, Obs As Observation) As CoreResponse Implements ICoreService.LogObservation
        Return TokenRefused(If(Obs Is Nothing, "LogObservation", String.Format("LogObservation EPC {0} TID {1} antenna {2} RSSI {3} portal {4} type {5} IdType {6} UnitId {7}",
                                                Obs.EPC, Obs.TID, Obs.Antenna, Obs.RSSI, Obs.PortalName, Obs.ObsType, Obs.IdType, Obs.UnitId)), AuthToken)
    End Function

    Public Function GetAntennaListByStation(StationName As String) As List(Of AntennaMaster) Implements ICoreService.GetAntennaListByStation
        Dim rows = ReadAntennaFile().Where(Function(a) a.StationName = StationName).ToList()
        Print("GetAntennaListByStation '{0}': {1} rows", StationName, rows.Count)
        Return rows
    End Function

    ''' <summary>AntennaMaster rows from the CSV file named by AntennaFile, beside the program.</summary>
    Private Shared Function ReadAntennaFile() As List(Of AntennaMaster)
        Dim name = If(ConfigurationManager.AppSettings("AntennaFile"), "AntennaMaster.csv")
        Dim path = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
        Dim inv = CultureInfo.InvariantCulture
        Dim list As New List(Of AntennaMaster)
        For Each line In File.ReadAllLines(path).Skip(1)
            If line.Trim() = "" Then Continue For
            Dim f = line.Split(","c)
            list.Add(New AntennaMaster With {
                .StationName = f(0), .PortalName = f(1),
                .AntennaID = Integer.Parse(f(2), inv), .RFIDAntenna = Integer.Parse(f(3), inv),
                .TxPower = Single.Parse(f(4), inv), .RxSensitivity = Integer.Parse(f(5), inv),
                .Enabled = Integer.Parse(f(6), inv),
                .TimeStamp = Date.Parse(f(7), inv, DateTimeStyles.RoundtripKind)})
        Next
        Return list
    End Function

    Public Function LogScanObservation(AuthToken As String, Obs As Observation) As ScanObservationResponse Implements ICoreService.LogScanObservation
        Throw NotUsed("LogScanObservation")
    End Function

    Public Function LogPortalObservation(AuthToken As String, ObsList As List(Of Observation)) As lstScanObservationResponse Implements ICoreService.LogPortalObservation
        Throw NotUsed("LogPortalObservation")
    End Function

    Public Function LogInitialization(AuthToken As String, Init As Observation) As CoreResponse Implements ICoreService.LogInitialization
        Throw NotUsed("LogInitialization")
    End Function

    Public Function TableMaster_Insert(AuthToken As String, pTableMaster As TableMaster) As CoreResponse Implements ICoreService.TableMaster_Insert
        Throw NotUsed("TableMaster_Insert")
    End Function

    Public Function TableMaster_Update(AuthToken As String, pTableMaster As TableMaster) As CoreResponse Implements ICoreService.TableMaster_Update
        Throw NotUsed("TableMaster_Update")
    End Function

    Public Function TableMaster_GetByRecordId(AuthToken As String, RecordId As Integer) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetByRecordId
        Throw NotUsed("TableMaster_GetByRecordId")
    End Function

    Public Function TableMaster_GetByTableName(AuthToken As String, TableName As String) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetByTableName
        Throw NotUsed("TableMaster_GetByTableName")
    End Function

    Public Function TableMaster_GetAll(AuthToken As String) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetAll
        Throw NotUsed("TableMaster_GetAll")
    End Function

    Public Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus
        Throw NotUsed("SetStationStatus")
    End Function

    Public Function GetStationActivity(AuthToken As String, _Station As String) As RFIDTagReadInfoResponse Implements ICoreService.GetStationActivity
        Throw NotUsed("GetStationActivity")
    End Function

    Public Function GetStationByAuth(AuthToken As String) As StationMaster Implements ICoreService.GetStationByAuth
        Throw NotUsed("GetStationByAuth")
    End Function

    Public Function GetTagTypeByID(TagTypeID As Integer) As String Implements ICoreService.GetTagTypeByID
        Throw NotUsed("GetTagTypeByID")
    End Function

    Public Function UpdateAntenna(AntMaster As AntennaMaster) As Boolean Implements ICoreService.UpdateAntenna
        Throw NotUsed("UpdateAntenna")
    End Function

    Public Function UpdateStationPort(StnMaster As StationMaster) As Boolean Implements ICoreService.UpdateStationPort
        Throw NotUsed("UpdateStationPort")
    End Function

End Class
