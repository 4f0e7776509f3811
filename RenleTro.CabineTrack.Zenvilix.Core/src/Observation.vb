Imports System.Runtime.Serialization

''' <summary>
''' One tag seen at a station, as the reader service sends it to the Core.
''' </summary>
<DataContract>
<Serializable>
<DebuggerDisplay("{EPC,nq} @ {PortalName,nq}")>
Public Class Observation

    ''' <summary>
    ''' Each member's integer value is given explicitly, 0 to 3, so reordering or inserting members
    ''' does not change what a cast of ObsType to Integer gives.
    ''' </summary>
    Public Enum ObservationType
        NearField = 0
        Read = 1
        CartObs = 2
        Detection = 3
    End Enum

    ' Default Constructor for XML Serialization
    Public Sub New()
        'BLANK
    End Sub

    ''' <summary>
    ''' The parameters share the names of the fields, so each assignment needs Me to reach the
    ''' field; without it, the parameter would be assigned to itself and the field would stay at its
    ''' default.
    ''' </summary>
    Public Sub New(ObsTime As DateTime, EPC As String, TID As String, StationName As String, Antenna As Integer,
                   ObsType As ObservationType, UserData As String, ReadCount As Integer, RSSI As String,
                   PortalName As String, ZoneId As Integer, IdType As Integer, UnitId As Long, Remarks As String)
        Me.ObsTime = ObsTime
        Me.EPC = EPC
        Me.TID = TID
        Me.StationName = StationName
        Me.Antenna = Antenna
        Me.ObsType = ObsType
        Me.UserData = UserData
        Me.ReadCount = ReadCount
        Me.RSSI = RSSI
        Me.PortalName = PortalName
        Me.ZoneId = ZoneId
        Me.IdType = IdType
        Me.UnitId = UnitId
        Me.Remarks = Remarks
    End Sub

    ''' <summary>
    ''' Order fixes each member's position in the data contract, 0 to 13, in the same sequence as
    ''' the constructor's parameters; a new field should take the next free number.
    ''' </summary>
    <DataMember(Order:=0)> Public ObsTime As DateTime
    <DataMember(Order:=1)> Public EPC As String
    <DataMember(Order:=2)> Public TID As String
    <DataMember(Order:=3)> Public StationName As String
    <DataMember(Order:=4)> Public Antenna As Integer
    <DataMember(Order:=5)> Public ObsType As ObservationType
    <DataMember(Order:=6)> Public UserData As String
    <DataMember(Order:=7)> Public ReadCount As Integer
    <DataMember(Order:=8)> Public RSSI As String
    <DataMember(Order:=9)> Public PortalName As String
    <DataMember(Order:=10)> Public ZoneId As Integer
    <DataMember(Order:=11)> Public IdType As Integer
    <DataMember(Order:=12)> Public UnitId As Long
    <DataMember(Order:=13)> Public Remarks As String

End Class
