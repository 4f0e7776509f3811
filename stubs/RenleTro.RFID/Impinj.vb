' Stand-in for the maker's LLRP library: the Impinj extension messages and parameters.
' They travel only after ParameterFactory.Register and MessageFactory.Register have added them to
' the LLRP codec (LLRPFrame), on both ends of the connection.
Imports RenleTro.RFID.EPCglobal.LLRP

Namespace RenleTro.RFID.Impinj.LLRP

    Public Class ParameterFactory
        Public Shared Sub Register()
            LLRPFrame.RegisterTypes(GetType(ParameterFactory).Namespace, GetType(Parameter))
        End Sub
    End Class

    Public Class MessageFactory
        Public Shared Sub Register()
            LLRPFrame.RegisterTypes(GetType(MessageFactory).Namespace, GetType(Message))
        End Sub
    End Class

    Public Enum ImpinjReaderCapabilitiesParameterSubtype As UInt32
        ImpinjInventorySearchMode = 23
        ImpinjDetailedVersion = 29
        ImpinjAdvancedGPOConfiguration = 33
        ImpinjTagReportContentSelector = 50
        ImpinjSerializedTID = 51
        ImpinjEnableSerializedTID = 52
    End Enum

    Public Enum ImpinjInventorySearchType
        ReaderSelected = 0
        SingleTarget = 1
        DualTarget = 2
        SingleTargetWithSuppression = 3
    End Enum

    Public Enum ImpinjGPOMode
        Normal = 0
        LLRPConnectionStatus = 2
        ReaderOperationalStatus = 3
        ReaderInventoryStatus = 4
    End Enum

    Public Enum ImpinjSerializedTIDMode
        Disabled = 0
        Enabled = 1
    End Enum

    Public Class IMPINJ_ENABLE_EXTENSIONS
        Inherits Message

        Public Sub New()
        End Sub

        Public Sub New(MessageID As UInt32)
            Me.MessageID = MessageID
        End Sub
    End Class

    Public Class IMPINJ_ENABLE_EXTENSIONS_RESPONSE
        Inherits ResponseMessage
    End Class

    Public Class ImpinjDetailedVersion
        Inherits CustomParameter
        Public SerialNumber As String

        Public Overrides ReadOnly Property ParameterSubtype As UInt32
            Get
                Return ImpinjReaderCapabilitiesParameterSubtype.ImpinjDetailedVersion
            End Get
        End Property
    End Class

    Public Class ImpinjInventorySearchMode
        Inherits CustomParameter
        Public InventorySearchMode As ImpinjInventorySearchType

        Public Sub New()
        End Sub

        Public Sub New(InventorySearchMode As ImpinjInventorySearchType)
            Me.InventorySearchMode = InventorySearchMode
        End Sub

        Public Overrides ReadOnly Property ParameterSubtype As UInt32
            Get
                Return ImpinjReaderCapabilitiesParameterSubtype.ImpinjInventorySearchMode
            End Get
        End Property
    End Class

    Public Class ImpinjAdvancedGPOConfiguration
        Inherits CustomParameter
        Public GPOPortNum As UInt16
        Public GPOMode As ImpinjGPOMode

        Public Sub New()
        End Sub

        Public Sub New(GPOPortNum As UInt16, GPOMode As ImpinjGPOMode)
            Me.GPOPortNum = GPOPortNum
            Me.GPOMode = GPOMode
        End Sub

        Public Overrides ReadOnly Property ParameterSubtype As UInt32
            Get
                Return ImpinjReaderCapabilitiesParameterSubtype.ImpinjAdvancedGPOConfiguration
            End Get
        End Property
    End Class

    Public Class ImpinjTagReportContentSelector
        Inherits CustomParameter

        Public Overrides ReadOnly Property ParameterSubtype As UInt32
            Get
                Return ImpinjReaderCapabilitiesParameterSubtype.ImpinjTagReportContentSelector
            End Get
        End Property
    End Class

    Public Class ImpinjEnableSerializedTID
        Inherits CustomParameter
        Public SerializedTIDMode As ImpinjSerializedTIDMode

        Public Sub New()
        End Sub

        Public Sub New(SerializedTIDMode As ImpinjSerializedTIDMode)
            Me.SerializedTIDMode = SerializedTIDMode
        End Sub

        Public Overrides ReadOnly Property ParameterSubtype As UInt32
            Get
                Return ImpinjReaderCapabilitiesParameterSubtype.ImpinjEnableSerializedTID
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The tag's TID memory, as 16-bit words.
    ''' </summary>
    Public Class ImpinjSerializedTID
        Inherits CustomParameter
        Public TID As New List(Of UInt16)

        Public Overrides ReadOnly Property ParameterSubtype As UInt32
            Get
                Return ImpinjReaderCapabilitiesParameterSubtype.ImpinjSerializedTID
            End Get
        End Property
    End Class

End Namespace
