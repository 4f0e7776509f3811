' Stand-in for the maker's RenleTro.MicroIO packet classes (OutputChange, LEDStates, InputChange) for the G400 IO board.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Namespace RenleTro.MicroIO

    ''' <summary>What an output does: steady on or off, one blink, or blinking until written again.</summary>
    Public Enum LEDStates
        Off = 0
        [On] = 1
        BlinkOnce = 2
        BlinkContinuous = 3
    End Enum

    ''' <summary>XML on one line, as a packet payload carries it.</summary>
    Friend Module PacketXml
        Public Function Serialize(Of T)(Value As T) As String
            Dim settings As New XmlWriterSettings With {.OmitXmlDeclaration = True, .Indent = False}
            Using sw As New StringWriter, xw = XmlWriter.Create(sw, settings)
                Call New XmlSerializer(GetType(T)).Serialize(xw, Value)
                xw.Flush()
                Return sw.ToString()
            End Using
        End Function

        Public Function Deserialize(Of T)(Xml As String) As T
            Using sr As New StringReader(Xml)
                Return DirectCast(New XmlSerializer(GetType(T)).Deserialize(sr), T)
            End Using
        End Function
    End Module

    ''' <summary>A change of one board output, sent to the board as XML.</summary>
    Public Class OutputChange
        Public Property Index As Integer
        Public Property State As Boolean
        Public Property LEDState As LEDStates
        ''' <summary>Blink on and off times in ms.</summary>
        Public Property OnTime As Integer
        Public Property OffTime As Integer
        ''' <summary>Number of blinks for BlinkContinuous.</summary>
        Public Property Count As Integer

        Public Sub New()
        End Sub

        Public Sub New(Index As Integer, State As Boolean)
            Me.Index = Index
            Me.State = State
            LEDState = If(State, LEDStates.On, LEDStates.Off)
        End Sub

        Public Sub New(Index As Integer, LEDState As LEDStates, OnTime As Integer, OffTime As Integer, Count As Integer)
            Me.Index = Index
            Me.LEDState = LEDState
            State = LEDState <> LEDStates.Off
            Me.OnTime = OnTime
            Me.OffTime = OffTime
            Me.Count = Count
        End Sub

        Public Function XmlSerialize() As String
            Return PacketXml.Serialize(Me)
        End Function

        Public Shared Function XmlDeserialize(Xml As String) As OutputChange
            Return PacketXml.Deserialize(Of OutputChange)(Xml)
        End Function
    End Class

    ''' <summary>
    ''' A change of the board's inputs. Index and State name one input; Index 255 with State 255
    ''' is a snapshot of the whole input register (bit i is input i, 0 meaning on).
    ''' </summary>
    Public Class InputChange
        Public Const SNAPSHOT As Byte = 255

        Public Property Index As Byte
        Public Property State As Byte
        Public Property InputRegister As UShort

        Public Sub New()
        End Sub

        Public Sub New(Index As Byte, State As Byte, Optional InputRegister As UShort = 0)
            Me.Index = Index
            Me.State = State
            Me.InputRegister = InputRegister
        End Sub

        Public Function XmlSerialize() As String
            Return PacketXml.Serialize(Me)
        End Function

        Public Shared Function XmlDeserialize(Xml As String) As InputChange
            Return PacketXml.Deserialize(Of InputChange)(Xml)
        End Function
    End Class

End Namespace
