' Stand-in for the factories of the maker's tag-data library RenleTro.RFID.EPCglobal.TDS, which can't be had here:
' tag data in hex and tag URIs are handed to the registered non-EPC tag sub-factories.
Namespace RenleTro.RFID.EPCglobal.TDS

    ''' <summary>Creates the tags of one non-EPC encoding.</summary>
    Public MustInherit Class NonEPCTagSubFactory
        Public MustOverride Function IsValidAFI(ByVal AFI As Byte) As Boolean
        Public MustOverride Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        Public MustOverride Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
        Public MustOverride Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
        Public MustOverride Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
    End Class

    ''' <summary>Root of the non-EPC tag sub-factories.</summary>
    Public NotInheritable Class NonEPCTagFactory

        Private Shared ReadOnly mSubFactories As New List(Of NonEPCTagSubFactory)

        ''' <summary>Registers a sub-factory; registering it again changes nothing.</summary>
        Public Shared Sub Register(ByVal SubFactory As NonEPCTagSubFactory)
            If SubFactory Is Nothing Then Throw New ArgumentNullException("SubFactory")
            SyncLock mSubFactories
                If Not mSubFactories.Contains(SubFactory) Then mSubFactories.Add(SubFactory)
            End SyncLock
        End Sub

        Friend Shared Function GetSubFactories() As NonEPCTagSubFactory()
            SyncLock mSubFactories
                Return mSubFactories.ToArray()
            End SyncLock
        End Function

        Private Sub New()
        End Sub

    End Class

    Public NotInheritable Class EPCEncodingFactory

        ''' <summary>Decodes the PC word followed by the EPC words, in hex. Only non-EPC tags (PC toggle bit set)
        ''' are decoded, by the first registered sub-factory that accepts the AFI and the data.</summary>
        Public Shared Function TryParseHex(ByVal Hex As String, ByRef Encoding As EPCEncoding) As Boolean
            Encoding = Nothing
            If String.IsNullOrEmpty(Hex) OrElse Hex.Length Mod 4 <> 0 Then Return False
            Dim Words(Hex.Length \ 4 - 1) As UInt16
            For i As Integer = 0 To Words.Length - 1
                If Not UInt16.TryParse(Hex.Substring(i * 4, 4), Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture, Words(i)) Then Return False
            Next
            Dim Gen2PC As UInt16 = Words(0)
            If Functions.GetNumWordsFromPC(Gen2PC) <> Words.Length - 1 Then Return False
            If Not Functions.GetNSIToggleBitFromPC(Gen2PC) Then Return False
            Dim EPCData As UInt16() = Utility.ArrayEx.GetSubset(Words, 1, Words.Length - 1)
            Return TryCreate(Function(f) f.IsValidAFI(Functions.GetAFIFromPC(Gen2PC)), Function(f) f.Create(Gen2PC, EPCData), Encoding)
        End Function

        ''' <summary>Decodes a tag URI with the first registered sub-factory that accepts it.</summary>
        Public Shared Function TryParseRawUri(ByVal Uri As String, ByRef Encoding As EPCEncoding) As Boolean
            Encoding = Nothing
            If String.IsNullOrEmpty(Uri) Then Return False
            Return TryCreate(Function(f) f.IsValidTagEncoding(Uri), Function(f) f.ParseTagEncodingUri(Uri), Encoding)
        End Function

        ''' <summary>Tries each registered sub-factory that Accepts the input until one Creates a tag.</summary>
        Private Shared Function TryCreate(ByVal Accepts As Func(Of NonEPCTagSubFactory, Boolean), ByVal Create As Func(Of NonEPCTagSubFactory, NonEPCTag), ByRef Encoding As EPCEncoding) As Boolean
            For Each SubFactory In NonEPCTagFactory.GetSubFactories()
                If Accepts(SubFactory) Then
                    Try
                        Encoding = Create(SubFactory)
                    Catch ex As Exception
                        Encoding = Nothing
                    End Try
                    If Encoding IsNot Nothing Then Return True
                End If
            Next
            Return False
        End Function

        Private Sub New()
        End Sub

    End Class

End Namespace
