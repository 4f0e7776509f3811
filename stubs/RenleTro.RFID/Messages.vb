' Stand-in for the maker's LLRP library: the LLRP messages exchanged with the reader.
' A response carries the MessageID of its request.

Namespace RenleTro.RFID.EPCglobal.LLRP

    Public MustInherit Class Message
        Public MessageID As UInt32
        Public SubParameters As New List(Of Parameter)

        Public Overrides Function ToString() As String
            Return String.Format("{0} #{1}", [GetType]().Name, MessageID)
        End Function
    End Class

    ''' <summary>
    ''' Base of every answer from the reader.
    ''' </summary>
    Public MustInherit Class ResponseMessage
        Inherits Message
        Public LLRPStatus As New LLRPStatus

        Public ReadOnly Property IsSuccess As Boolean
            Get
                Return LLRPStatus IsNot Nothing AndAlso LLRPStatus.StatusCode = StatusCode.M_Success
            End Get
        End Property
    End Class

    Public Class ERROR_MESSAGE
        Inherits ResponseMessage
    End Class

    Public Class GET_SUPPORTED_VERSION
        Inherits Message
    End Class

    Public Class GET_SUPPORTED_VERSION_RESPONSE
        Inherits ResponseMessage
        Public CurrentVersion As UInt16
        Public SupportedVersion As UInt16
    End Class

    Public Class GET_READER_CAPABILITIES
        Inherits Message
        Public RequestedData As GetReaderCapabilitiesRequestedData
    End Class

    Public Class GET_READER_CAPABILITIES_RESPONSE
        Inherits ResponseMessage
    End Class

    Public Class GET_READER_CONFIG
        Inherits Message
        Public RequestedData As GetReaderConfigRequestedData
        Public AntennaID As UInt16
        Public GPIPortNum As UInt16
        Public GPOPortNum As UInt16
    End Class

    Public Class GET_READER_CONFIG_RESPONSE
        Inherits ResponseMessage
    End Class

    Public Class SET_READER_CONFIG
        Inherits Message
        Public ResetToFactoryDefault As Boolean

        Public Sub New()
        End Sub

        Public Sub New(MessageID As UInt32, ResetToFactoryDefault As Boolean)
            Me.MessageID = MessageID
            Me.ResetToFactoryDefault = ResetToFactoryDefault
        End Sub
    End Class

    Public Class SET_READER_CONFIG_RESPONSE
        Inherits ResponseMessage
    End Class

    Public Class ADD_ROSPEC
        Inherits Message
        Public ROSpec As ROSpec
    End Class

    Public Class ADD_ROSPEC_RESPONSE
        Inherits ResponseMessage
    End Class

    ''' <summary>
    ''' ROSpecID 0 means every ROSpec.
    ''' </summary>
    Public Class DELETE_ROSPEC
        Inherits Message
        Public ROSpecID As UInt32
    End Class

    Public Class DELETE_ROSPEC_RESPONSE
        Inherits ResponseMessage
    End Class

    Public Class ENABLE_ROSPEC
        Inherits Message
        Public ROSpecID As UInt32
    End Class

    Public Class ENABLE_ROSPEC_RESPONSE
        Inherits ResponseMessage
    End Class

    Public Class DISABLE_ROSPEC
        Inherits Message
        Public ROSpecID As UInt32
    End Class

    Public Class DISABLE_ROSPEC_RESPONSE
        Inherits ResponseMessage
    End Class

    ''' <summary>
    ''' AccessSpecID 0 means every AccessSpec.
    ''' </summary>
    Public Class DELETE_ACCESSSPEC
        Inherits Message
        Public AccessSpecID As UInt32
    End Class

    Public Class DELETE_ACCESSSPEC_RESPONSE
        Inherits ResponseMessage
    End Class

    ''' <summary>
    ''' Has no response.
    ''' </summary>
    Public Class ENABLE_EVENTS_AND_REPORTS
        Inherits Message
    End Class

    Public Class CLOSE_CONNECTION
        Inherits Message
    End Class

    Public Class CLOSE_CONNECTION_RESPONSE
        Inherits ResponseMessage
    End Class

    ''' <summary>
    ''' Sent by the reader; answered with KEEPALIVE_ACK.
    ''' </summary>
    Public Class KEEPALIVE
        Inherits Message
    End Class

    Public Class KEEPALIVE_ACK
        Inherits Message
    End Class

    ''' <summary>
    ''' Sent by the reader while a ROSpec runs: the tags it saw.
    ''' </summary>
    Public Class RO_ACCESS_REPORT
        Inherits Message
        Public TagReportData As New List(Of TagReportData)
    End Class

    ''' <summary>
    ''' Sent by the reader for the events the client enabled (GPI, connection attempt, ...).
    ''' </summary>
    Public Class READER_EVENT_NOTIFICATION
        Inherits Message
        Public ReaderEventNotificationData As New ReaderEventNotificationData
    End Class

End Namespace
