' Stand-in for the settings types of the maker's RenleTro.RFID.ThingMagic library, which can't be had here.
Namespace RenleTro.RFID.ThingMagic

    Public Enum Antennas As Byte
        Antenna1 = 1
    End Enum

    Public Enum AntennaSelection As Byte
        AUTOSELECT = 0
    End Enum

    Public Enum ProtocolValue As UShort
        GEN2 = 5
    End Enum

    Public Enum RegionCodes As Byte
        NA = 1
    End Enum

    Public Enum ReaderConfigCode As Byte
        RF_FAST_SEARCH_MODE
        ENABLEPOWERSAVE
    End Enum

    <Flags>
    Public Enum MetaDataFlags As UShort
        NONE = 0
        READ_PROTOCOL_AND_TIMESTAMP = &H110
        ALL = &H1FF
    End Enum

    Public Class ReaderInformation
        Public Property BootLoaderVersion As String
    End Class

End Namespace
