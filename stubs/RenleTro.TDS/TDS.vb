' Stand-in for the maker's RenleTro.RFID.EPCglobal.TDS library: a tag's EPC memory, its encoding and a factory of registered EPC formats.
Namespace RenleTro.RFID.EPCglobal.TDS

    ''' <summary>A tag's EPC memory as read: the PC word and the EPC words.</summary>
    Public Class EPCMemory
        Public ReadOnly Property PCBits As UShort
        Public ReadOnly Property EPC As UShort()

        Public Sub New(PCBits As UShort, EPC As UShort())
            Me.PCBits = PCBits
            Me.EPC = If(EPC, New UShort() {})
        End Sub
    End Class

    ''' <summary>An EPC in some format; this base class is the raw EPC of no known format.</summary>
    Public Class EPCEncoding : Inherits EPCMemory

        Public Sub New(Memory As EPCMemory)
            MyBase.New(Memory.PCBits, Memory.EPC)
        End Sub

        Public Sub New(PCBits As UShort, EPC As UShort())
            MyBase.New(PCBits, EPC)
        End Sub

        ''' <summary>Every EPC word as four upper-case hex digits; "" for an empty EPC.</summary>
        Public Function GetHexStringFull() As String
            Return String.Concat(EPC.Select(Function(w) w.ToString("X4")))
        End Function

        Public Overrides Function ToString() As String
            Return GetHexStringFull()
        End Function

        ''' <summary>The words of a hex string (whole words only); Nothing when it is not hex.</summary>
        Public Shared Function HexToWords(Hex As String) As UShort()
            Hex = If(Hex, "").Trim()
            If Hex.Length Mod 4 <> 0 Then Return Nothing
            Dim words(Hex.Length \ 4 - 1) As UShort
            For i = 0 To words.Length - 1
                If Not UShort.TryParse(Hex.Substring(i * 4, 4), Globalization.NumberStyles.AllowHexSpecifier, Nothing, words(i)) Then Return Nothing
            Next
            Return words
        End Function
    End Class

    ''' <summary>Turns EPC memory into the first registered format that decodes it, else a raw EPCEncoding.</summary>
    Public NotInheritable Class EPCEncodingFactory
        Private Shared ReadOnly mFormats As New Dictionary(Of String, Func(Of EPCMemory, EPCEncoding))
        Private Shared ReadOnly mOrder As New List(Of String)

        Private Sub New()
        End Sub

        ''' <summary>Registers a format's decoder under its name (a second call replaces it); the decoder returns Nothing for memory not in its format.</summary>
        Public Shared Sub Register(Name As String, Decoder As Func(Of EPCMemory, EPCEncoding))
            SyncLock mFormats
                If Not mFormats.ContainsKey(Name) Then mOrder.Add(Name)
                mFormats(Name) = Decoder
            End SyncLock
        End Sub

        Public Shared Function Create(PCBits As UShort, EPC As UShort()) As EPCEncoding
            Return Create(New EPCMemory(PCBits, EPC))
        End Function

        ''' <summary>No memory gives an empty EPC.</summary>
        Public Shared Function Create(Memory As EPCMemory) As EPCEncoding
            If Memory Is Nothing Then Return New EPCEncoding(0, Nothing)
            Dim decoders As Func(Of EPCMemory, EPCEncoding)()
            SyncLock mFormats
                decoders = mOrder.Select(Function(n) mFormats(n)).ToArray()
            End SyncLock
            For Each decode In decoders
                Dim enc = decode(Memory)
                If enc IsNot Nothing Then Return enc
            Next
            Return New EPCEncoding(Memory)
        End Function
    End Class

End Namespace
