' Stand-in for the maker's LLRP library: the LLRP parameters and enums that LLRPControl uses.
' Parameters travel as XML (see LLRPFrame), so every class has a public parameterless constructor
' and public fields.

Namespace RenleTro.RFID.EPCglobal.LLRP

    ''' <summary>
    ''' Enums and parameter classes of LLRP as this stub imitates them: each parameter class reports
    ''' its LLRP type number through its Type property, and nested parameters go in the inherited
    ''' SubParameters list. Several enums name only some of the values LLRP defines. StatusCode, for
    ''' example, lists three of its many codes. Any other value the reader sends can still be
    ''' stored, but only as an unnamed number.
    ''' </summary>
    Public Enum ParameterType As UInt16
        AntennaID = 1
        PeakRSSI = 6
        C1G2PC = 12
        EPC_96 = 13
        AccessSpecID = 16
        General_Device_Capabilities = 137
        ReceiveSensitivityTableEntry = 139
        LLRP_Capabilities = 142
        Regulatory_Capabilities = 143
        UHF_Band_Capabilities = 144
        Transmit_Power_Level_Table_Entry = 145
        Identification = 218
        GPI_Port_Current_State = 225
        EPCData = 241
        GPI_Event = 248
        ROSpecEvent = 249
        AISpecEvent = 254
        AntennaEvent = 255
        ConnectionAttemptEvent = 256
        ConnectionCloseEvent = 257
        C1G2_LLRP_Capabilities = 327
        Custom = 1023
    End Enum

    Public Enum StatusCode As UInt16
        M_Success = 0
        M_FieldError = 101
        M_UnsupportedMessage = 109
    End Enum

    ''' <summary>
    ''' LLRP also defines the values 1 to 4, which each ask for one group of capabilities; this stub
    ''' names only All.
    ''' </summary>
    Public Enum GetReaderCapabilitiesRequestedData
        All = 0
    End Enum

    Public Enum GetReaderConfigRequestedData
        All = 0
        Identification = 1
        ' The GPI port states.
        Status = 9
    End Enum

    Public Enum IdentificationType
        MAC_EUI48 = 0
        EPC = 1
    End Enum

    Public Enum NotificationEventType
        GPIEvent = 1
        ROSpecEvent = 2
        ReportBufferFillWarningEvent = 3
        ReaderExceptionEvent = 4
        AISpecEvent = 6
        AntennaEvent = 8
    End Enum

    Public Enum GPIPortState
        Low = 0
        High = 1
        Unknown = 2
    End Enum

    Public Enum ROSpecState
        Disabled = 0
        Inactive = 1
        Active = 2
    End Enum

    ''' <summary>
    ''' LLRP also defines the start triggers Periodic (2) and GPI (3), which are not named here.
    ''' </summary>
    Public Enum ROSpecStartTriggerType
        Null = 0
        Immediate = 1
    End Enum

    ''' <summary>
    ''' LLRP also defines GPI_With_Timeout (2) as a ROSpec stop trigger, and calls value 0 Null
    ''' rather than None.
    ''' </summary>
    Public Enum ROSpecStopTriggerType
        None = 0
        Duration = 1
    End Enum

    ''' <summary>
    ''' LLRP also defines GPI_With_Timeout (2) and Tag_Observation (3) as AISpec stop triggers,
    ''' which are not named here.
    ''' </summary>
    Public Enum AISpecStopTriggerType
        None = 0
        Duration = 1
    End Enum

    Public Enum AirProtocols
        Unspecified = 0
        EPCGlobalClass1Gen2 = 1
    End Enum

    Public Enum ROReportTriggerType
        None = 0
        Upon_N_Tags_Or_End_Of_AISpec = 1
        Upon_N_Tags_Or_End_Of_ROSpec = 2
    End Enum

    Public Enum ROSpecEventType
        Start_Of_ROSpec = 0
        End_Of_ROSpec = 1
        Preemption_Of_ROSpec = 2
    End Enum

    Public Enum AntennaEventType
        Antenna_Disconnected = 0
        Antenna_Connected = 1
    End Enum

    Public Enum ConnectionAttemptStatusType
        Success = 0
        Failed_Reader_Initiated_Connection_Exists = 1
        Failed_Client_Initiated_Connection_Exists = 2
        Failed_Any_Other_Reason = 3
        Another_Connection_Attempted = 4
    End Enum

    ''' <summary>
    ''' Base of every parameter. Type is the LLRP parameter type (a ParameterType value).
    ''' </summary>
    Public MustInherit Class Parameter
        Public SubParameters As New List(Of Parameter)

        Public MustOverride ReadOnly Property Type As UInt16

        Public Overrides Function ToString() As String
            Return [GetType]().Name
        End Function
    End Class

    ''' <summary>
    ''' A vendor parameter: Type is Custom and ParameterSubtype tells which.
    ''' </summary>
    Public MustInherit Class CustomParameter
        Inherits Parameter

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.Custom
            End Get
        End Property

        Public MustOverride ReadOnly Property ParameterSubtype As UInt32
    End Class

    Public Class LLRPStatus
        Public StatusCode As StatusCode
        Public ErrorDescription As String = ""

        Public Sub New()
        End Sub

        Public Sub New(Code As StatusCode, Description As String)
            StatusCode = Code
            ErrorDescription = Description
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0} ({1}): {2}", StatusCode, CUShort(StatusCode), ErrorDescription)
        End Function
    End Class

#Region " Capabilities and configuration "

    Public Class Identification
        Inherits Parameter
        Public IDType As IdentificationType
        Public ReaderID As New List(Of Byte)

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.Identification
            End Get
        End Property
    End Class

    Public Class GeneralDeviceCapabilities
        Inherits Parameter
        Public DeviceManufacturerName As UInt32
        Public ModelName As UInt32
        Public ReaderFirmwareVersion As String
        Public MaxNumberOfAntennaSupported As UInt16

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.General_Device_Capabilities
            End Get
        End Property
    End Class

    ''' <summary>
    ''' ReceiveSensitivityValue is in dBm.
    ''' </summary>
    Public Class ReceiveSensitivityTableEntry
        Inherits Parameter
        Public Index As UInt16
        Public ReceiveSensitivityValue As Int16

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.ReceiveSensitivityTableEntry
            End Get
        End Property
    End Class

    ''' <summary>
    ''' LLRP gives this parameter CountryCode and CommunicationsStandard fields; this stub has
    ''' neither, so only its SubParameters can carry data.
    ''' </summary>
    Public Class RegulatoryCapabilities
        Inherits Parameter

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.Regulatory_Capabilities
            End Get
        End Property
    End Class

    Public Class UHFBandCapabilities
        Inherits Parameter

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.UHF_Band_Capabilities
            End Get
        End Property
    End Class

    ''' <summary>
    ''' TransmitPowerValue is in hundredths of a dBm, as LLRP has it: 2125 is 21.25 dBm.
    ''' </summary>
    Public Class TransmitPowerLevelTableEntry
        Inherits Parameter
        Public Index As UInt16
        Public TransmitPowerValue As Int16

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.Transmit_Power_Level_Table_Entry
            End Get
        End Property
    End Class

    Public Class ReaderEventNotificationSpec
        Inherits Parameter
        Public EventNotificationState As New List(Of EventNotificationState)

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 244
            End Get
        End Property
    End Class

    Public Class EventNotificationState
        Inherits Parameter
        Public EventType As NotificationEventType
        Public NotificationState As Boolean

        Public Sub New()
        End Sub

        Public Sub New(EventType As NotificationEventType, NotificationState As Boolean)
            Me.EventType = EventType
            Me.NotificationState = NotificationState
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 245
            End Get
        End Property
    End Class

    Public Class AntennaConfiguration
        Inherits Parameter
        Public AntennaID As UInt16
        Public RFReceiver As New List(Of RFReceiver)
        Public RFTransmitter As New List(Of RFTransmitter)
        Public AirProtocolInventoryCommandSettings As New List(Of Parameter)

        Public Sub New()
        End Sub

        Public Sub New(AntennaID As UInt16)
            Me.AntennaID = AntennaID
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 222
            End Get
        End Property
    End Class

    ''' <summary>
    ''' ReceiverSensitivity is an index into the reader's receive sensitivity table.
    ''' </summary>
    Public Class RFReceiver
        Inherits Parameter
        Public ReceiverSensitivity As UInt16

        Public Sub New()
        End Sub

        Public Sub New(ReceiverSensitivity As UInt16)
            Me.ReceiverSensitivity = ReceiverSensitivity
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 223
            End Get
        End Property
    End Class

    ''' <summary>
    ''' TransmitPower is an index into the reader's transmit power table.
    ''' </summary>
    Public Class RFTransmitter
        Inherits Parameter
        Public HopTableID As UInt16
        Public ChannelIndex As UInt16
        Public TransmitPower As UInt16

        Public Sub New()
        End Sub

        Public Sub New(HopTableID As UInt16, ChannelIndex As UInt16, TransmitPower As UInt16)
            Me.HopTableID = HopTableID
            Me.ChannelIndex = ChannelIndex
            Me.TransmitPower = TransmitPower
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 224
            End Get
        End Property
    End Class

    Public Class C1G2InventoryCommand
        Inherits Parameter
        Public TagInventoryStateAware As Boolean

        Public Sub New()
        End Sub

        Public Sub New(TagInventoryStateAware As Boolean)
            Me.TagInventoryStateAware = TagInventoryStateAware
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 330
            End Get
        End Property
    End Class

    Public Class C1G2RFControl
        Inherits Parameter
        Public ModeIndex As UInt16
        Public Tari As UInt16

        Public Sub New()
        End Sub

        Public Sub New(ModeIndex As UInt16, Tari As UInt16)
            Me.ModeIndex = ModeIndex
            Me.Tari = Tari
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 335
            End Get
        End Property
    End Class

    Public Class C1G2SingulationControl
        Inherits Parameter
        Public Session As Byte
        Public TagPopulation As UInt16
        Public TagTransitTime As UInt32

        Public Sub New()
        End Sub

        Public Sub New(Session As Byte, TagPopulation As UInt16, TagTransitTime As UInt32)
            Me.Session = Session
            Me.TagPopulation = TagPopulation
            Me.TagTransitTime = TagTransitTime
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 336
            End Get
        End Property
    End Class

    Public Class GPIPortCurrentState
        Inherits Parameter
        Public GPIPortNum As UInt16
        Public Config As Boolean
        Public GPIState As GPIPortState

        Public Sub New()
        End Sub

        Public Sub New(GPIPortNum As UInt16, Config As Boolean, GPIState As GPIPortState)
            Me.GPIPortNum = GPIPortNum
            Me.Config = Config
            Me.GPIState = GPIState
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.GPI_Port_Current_State
            End Get
        End Property
    End Class

    Public Class GPOWriteData
        Inherits Parameter
        Public GPOPortNumber As UInt16
        Public GPOData As Boolean

        Public Sub New()
        End Sub

        Public Sub New(GPOPortNumber As UInt16, GPOData As Boolean)
            Me.GPOPortNumber = GPOPortNumber
            Me.GPOData = GPOData
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 219
            End Get
        End Property
    End Class

#End Region

#Region " ROSpec "

    Public Class ROSpec
        Inherits Parameter
        Public ROSpecID As UInt32
        Public Priority As Byte
        Public CurrentState As ROSpecState

        Public Sub New()
        End Sub

        Public Sub New(ROSpecID As UInt32, Priority As Byte, CurrentState As ROSpecState)
            Me.ROSpecID = ROSpecID
            Me.Priority = Priority
            Me.CurrentState = CurrentState
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 177
            End Get
        End Property
    End Class

    Public Class ROBoundarySpec
        Inherits Parameter
        Public ROSpecStartTrigger As ROSpecStartTrigger
        Public ROSpecStopTrigger As ROSpecStopTrigger

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 178
            End Get
        End Property
    End Class

    Public Class ROSpecStartTrigger
        Inherits Parameter
        Public ROSpecStartTriggerType As ROSpecStartTriggerType

        Public Sub New()
        End Sub

        Public Sub New(TriggerType As ROSpecStartTriggerType)
            ROSpecStartTriggerType = TriggerType
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 179
            End Get
        End Property
    End Class

    Public Class ROSpecStopTrigger
        Inherits Parameter
        Public ROSpecStopTriggerType As ROSpecStopTriggerType
        Public DurationTriggerValue As UInt32

        Public Sub New()
        End Sub

        Public Sub New(TriggerType As ROSpecStopTriggerType, DurationTriggerValue As UInt32)
            ROSpecStopTriggerType = TriggerType
            Me.DurationTriggerValue = DurationTriggerValue
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 182
            End Get
        End Property
    End Class

    Public Class AISpec
        Inherits Parameter
        ''' <summary>
        ''' Antenna 0 means every antenna of the reader.
        ''' </summary>
        Public AntennaIDs As New List(Of UInt16)

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 183
            End Get
        End Property
    End Class

    Public Class AISpecStopTrigger
        Inherits Parameter
        Public AISpecStopTriggerType As AISpecStopTriggerType
        Public DurationTrigger As UInt32

        Public Sub New()
        End Sub

        Public Sub New(TriggerType As AISpecStopTriggerType, DurationTrigger As UInt32)
            AISpecStopTriggerType = TriggerType
            Me.DurationTrigger = DurationTrigger
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 184
            End Get
        End Property
    End Class

    Public Class InventoryParameterSpec
        Inherits Parameter
        Public InventoryParameterSpecID As UInt16
        Public ProtocolID As AirProtocols

        Public Sub New()
        End Sub

        Public Sub New(InventoryParameterSpecID As UInt16, ProtocolID As AirProtocols)
            Me.InventoryParameterSpecID = InventoryParameterSpecID
            Me.ProtocolID = ProtocolID
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 186
            End Get
        End Property
    End Class

    Public Class ROReportSpec
        Inherits Parameter
        Public ROReportTrigger As ROReportTriggerType
        Public N As UInt16

        Public Sub New()
        End Sub

        Public Sub New(ROReportTrigger As ROReportTriggerType, N As UInt16)
            Me.ROReportTrigger = ROReportTrigger
            Me.N = N
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 237
            End Get
        End Property
    End Class

    Public Class TagReportContentSelector
        Inherits Parameter
        Public EnableROSpecID As Boolean
        Public EnableSpecIndex As Boolean
        Public EnableInventoryParameterSpecID As Boolean
        Public EnableAntennaID As Boolean
        Public EnableChannelIndex As Boolean
        Public EnablePeakRSSI As Boolean
        Public EnableFirstSeenTimestamp As Boolean
        Public EnableLastSeenTimestamp As Boolean
        Public EnableTagSeenCount As Boolean
        Public EnableAccessSpecID As Boolean

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 238
            End Get
        End Property
    End Class

    Public Class C1G2EPCMemorySelector
        Inherits Parameter
        Public EnableCRC As Boolean
        Public EnablePCBits As Boolean

        Public Sub New()
        End Sub

        Public Sub New(EnableCRC As Boolean, EnablePCBits As Boolean)
            Me.EnableCRC = EnableCRC
            Me.EnablePCBits = EnablePCBits
        End Sub

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 348
            End Get
        End Property
    End Class

#End Region

#Region " Reports and events "

    ''' <summary>
    ''' LLRP's TagReportData has typed fields for the EPC, antenna, RSSI, timestamps and the like.
    ''' This stub declares none, so every such value can only travel as an entry in SubParameters.
    ''' </summary>
    Public Class TagReportData
        Inherits Parameter

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 240
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An EPC of any length, as 16-bit words.
    ''' </summary>
    Public Class EPCData
        Inherits Parameter
        Public EPCAsWords As UInt16()

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.EPCData
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A 96-bit EPC (six words).
    ''' </summary>
    Public Class EPC96
        Inherits EPCData

        ''' <summary>
        ''' EPC96 inherits EPCAsWords with no length check, so here it can hold any number of words.
        ''' LLRP's EPC-96 parameter is always exactly 96 bits.
        ''' </summary>
        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.EPC_96
            End Get
        End Property
    End Class

    Public Class AntennaID
        Inherits Parameter
        Public AntennaID As UInt16

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.AntennaID
            End Get
        End Property
    End Class

    Public Class PeakRSSI
        Inherits Parameter
        Public PeakRSSI As SByte

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.PeakRSSI
            End Get
        End Property
    End Class

    Public Class C1G2PC
        Inherits Parameter
        Public PCBits As UInt16

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.C1G2PC
            End Get
        End Property
    End Class

    Public Class AccessSpecID
        Inherits Parameter
        Public AccessSpecID As UInt32

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.AccessSpecID
            End Get
        End Property
    End Class

    ''' <summary>
    ''' LLRP requires a timestamp in this parameter and gives it typed fields for each event. This
    ''' stub has no fields, so a timestamp or event can only arrive as an entry in SubParameters.
    ''' </summary>
    Public Class ReaderEventNotificationData
        Inherits Parameter

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return 246
            End Get
        End Property
    End Class

    Public Class GPIEvent
        Inherits Parameter
        Public GPIPortNumber As UInt16
        Public GPIEvent As Boolean

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.GPI_Event
            End Get
        End Property
    End Class

    Public Class ROSpecEvent
        Inherits Parameter
        Public EventType As ROSpecEventType
        Public ROSpecID As UInt32
        Public PreemptingROSpecID As UInt32

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.ROSpecEvent
            End Get
        End Property
    End Class

    Public Class AntennaEvent
        Inherits Parameter
        Public EventType As AntennaEventType
        Public AntennaID As UInt16

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.AntennaEvent
            End Get
        End Property
    End Class

    Public Class ConnectionAttemptEvent
        Inherits Parameter
        Public Status As ConnectionAttemptStatusType

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.ConnectionAttemptEvent
            End Get
        End Property
    End Class

    Public Class ConnectionCloseEvent
        Inherits Parameter

        Public Overrides ReadOnly Property Type As UInt16
            Get
                Return ParameterType.ConnectionCloseEvent
            End Get
        End Property
    End Class

#End Region

End Namespace
