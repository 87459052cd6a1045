' Stand-in for the exceptions of the maker's tag-data library RenleTro.RFID.EPCglobal.TDS, which can't be had here.
Namespace RenleTro.RFID.EPCglobal.TDS

    ''' <summary>A tag field value lies outside the range its encoding scheme allows.</summary>
    Public Class EPCFieldOutOfRangeException
        Inherits ArgumentOutOfRangeException

        Public Sub New(ByVal EncodingScheme As String, ByVal FieldName As String, ByVal Value As ULong, ByVal MinValue As ULong, ByVal MaxValue As ULong)
            MyBase.New(FieldName, Value, String.Format("{0} field {1}: the value {2} is outside the range {3} to {4}.", EncodingScheme, FieldName, Value, MinValue, MaxValue))
        End Sub
    End Class

    ''' <summary>A tag URI does not match its encoding scheme.</summary>
    Public Class EPCUriInvalidException
        Inherits FormatException

        Public Sub New(ByVal EncodingScheme As String, ByVal Uri As String)
            MyBase.New(String.Format("The URI '{0}' is not a valid {1} tag encoding.", Uri, EncodingScheme))
        End Sub
    End Class

End Namespace
