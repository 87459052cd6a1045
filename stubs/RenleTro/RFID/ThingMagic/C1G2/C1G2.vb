' Stand-in for the Gen2 (C1G2) types of the maker's RenleTro.RFID.ThingMagic library, which can't be had here.
Namespace RenleTro.RFID.ThingMagic.C1G2

    Public Enum Session As Byte
        S0 = 0
        S1
        S2
        S3
    End Enum

    Public Enum Target As Byte
        A = 0
        B
    End Enum

    Public Enum MemoryBank As Byte
        RESERVED = 0
        EPC
        TID
        USER
    End Enum

    ' A tag seen by the reader: its PC word followed by its EPC words.
    Public Class RFIDTag

        Public Sub New(ByVal TagData As UShort())
            Me.TagData = TagData
        End Sub

        ' The PC word and the EPC words.
        Public ReadOnly Property TagData As UShort()

        ' The PC word and the EPC words in hex, 4 digits a word.
        Public ReadOnly Property FullEPCHexString As String
            Get
                Return String.Concat(TagData.Select(Function(w) w.ToString("X4")))
            End Get
        End Property

    End Class

End Namespace
