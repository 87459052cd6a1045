Imports RenleTro.GalaxyTrack.Bobcat
Imports RenleTro.RFID.EPCglobal.TDS

' The BCAT-96 tag library (RenleTro.GalaxyTrack.Bobcat).
Public Class BCAT96Tests

    ''' <summary>
    ''' Registers the BCAT-96 type with its factory before each test, so that the conversion and URI
    ''' calls below can find it.
    ''' </summary>
    Public Sub New()
        BCAT96Factory.Register()
    End Sub

    ''' <summary>
    ''' Checks every decoded field against the expected values and also requires IsValid, so a tag
    ''' that decodes but breaks a range rule still fails the test.
    ''' </summary>
    Private Shared Sub AssertFields(ByVal tag As BCAT96, ByVal filter As BCAT96.FilterValues, ByVal exp As ULong, ByVal minRC As ULong, ByVal maxRC As ULong, ByVal minMogul As ULong, ByVal maxMogul As ULong, ByVal loops As ULong)
        Assert.NotNull(tag)
        Assert.Equal(filter, tag.FilterValue)
        Assert.Equal(exp, tag.EXPNumber)
        Assert.Equal(minRC, tag.MinRCTime)
        Assert.Equal(maxRC, tag.MaxRCTime)
        Assert.Equal(minMogul, tag.MinMogulTime)
        Assert.Equal(maxMogul, tag.MaxMogulTime)
        Assert.Equal(loops, tag.MogulLoopCount)
        Assert.True(tag.IsValid())
    End Sub

    <Fact>
    Public Sub TagWrittenAsDataAndHexReadsBackWithEveryField()
        ' Built as frmMain.WriteTagData builds it.
        Dim tag As New BCAT96(BCAT96.FilterValues.Other, CLng("123456"))
        ' Setting the fields after construction must give the same tag as the seven-argument
        ' constructor used for the pallet tag below.
        tag.MaxRCTime = 1656
        tag.MinRCTime = 154
        tag.MaxMogulTime = 291
        tag.MinMogulTime = 69
        tag.MogulLoopCount = 5

        ' PC: 6 words, toggle bit, AFI 8; then Reserved_1, loop count, lap times and EXP number from bit 95 down.
        Assert.Equal("3108" & "0000" & "0512304567809A01E240", tag.GetHexString())
        Dim data As UShort() = tag.GetFullData()
        ' One PC word followed by six 16-bit words that hold the 96 tag bits.
        Assert.Equal(7, data.Length)

        ' Both read-back routes, from hex text and from words, must rebuild the same tag.
        For Each readBack In {BCAT96.TryConvertTagHexToBCAT96(tag.GetHexString()), BCAT96.TryConvertTagDataToBCAT96(data)}
            AssertFields(readBack, BCAT96.FilterValues.Other, 123456, 154, 1656, 69, 291, 5)
            Assert.True(readBack.Equals(tag))
            ' CompareTo returns 0 for a tag that equals this one field by field, including the PC
            ' word.
            Assert.Equal(0, tag.CompareTo(readBack))
        Next

        ' Another filter changes the PC word, so the tags no longer compare equal.
        Dim pallet As New BCAT96(BCAT96.FilterValues.Pallet, 5, 291, 69, 1656, 154, 123456)
        ' The constructor takes its arguments as loop count, max and min Mogul time, max and min
        ' RC time, then EXP number, as the matching AssertFields shows.
        Dim palletBack = BCAT96.TryConvertTagHexToBCAT96(pallet.GetHexString())
        AssertFields(palletBack, BCAT96.FilterValues.Pallet, 123456, 154, 1656, 69, 291, 5)
        Assert.NotEqual(0, tag.CompareTo(palletBack))
        ' A comparison with Nothing is non-zero rather than an exception.
        Assert.NotEqual(0, tag.CompareTo(CType(Nothing, BCAT96)))
    End Sub

    <Fact>
    Public Sub TagUriMatchingThePatternParsesOthersFail()
        Dim tag As BCAT96 = Nothing
        ' URI fields run filter, EXP number, min RC, max RC, min Mogul, max Mogul, loop count. The
        ' loop count 000011 is read as 11 despite its leading zeros.
        Assert.True(BCAT96.TryParseTagEncodingURI("urn:mellelio:tag:BCAT-96:1.2.3.4.5.9.000011", tag))
        AssertFields(tag, BCAT96.FilterValues.Grouping, 2, 3, 4, 5, 9, 11)
        ' The short form and the factory route give the same tag.
        Dim shortForm As BCAT96 = Nothing
        Assert.True(BCAT96.TryParseTagEncodingURI("bcat-96:1.2.3.4.5.9.000011", shortForm))
        Assert.True(tag.Equals(shortForm))
        ' TryConvertRawURItoBCAT96 returns the tag itself rather than a Boolean, and Nothing on
        ' failure.
        Assert.True(tag.Equals(BCAT96.TryConvertRawURItoBCAT96("urn:mellelio:tag:BCAT-96:1.2.3.4.5.9.000011")))
        ' Several digits a field, an EXP number above 32767 and a short loop count.
        Assert.True(BCAT96.TryParseTagEncodingURI("urn:mellelio:tag:BCAT-96:2.123456.154.1656.69.291.5", tag))
        AssertFields(tag, BCAT96.FilterValues.Pallet, 123456, 154, 1656, 69, 291, 5)

        ' Too few fields: the Parse form throws, while the Try forms report failure.
        Assert.Throws(Of EPCUriInvalidException)(Function() BCAT96.ParseTagEncodingURI("urn:mellelio:tag:BCAT-96:1.2.3"))
        ' A loop count of zero fits the pattern but is out of range. The Try call then fails and
        ' leaves its ByRef tag as Nothing.
        Assert.False(BCAT96.TryParseTagEncodingURI("urn:mellelio:tag:BCAT-96:1.2.3.4.5.9.000000", tag))
        Assert.Null(tag)
        ' Filter 3 matches the pattern but is reserved.
        Assert.False(BCAT96.TryParseTagEncodingURI("urn:mellelio:tag:BCAT-96:3.2.3.4.5.9.000011", tag))
        ' A URI of another tag scheme is refused even though its fields would be valid.
        Assert.Null(BCAT96.TryConvertRawURItoBCAT96("urn:mellelio:tag:SGTIN-96:1.2.3.4.5.9.000011"))
    End Sub

    <Fact>
    Public Sub FieldOutOfRangeIsRefused()
        ' EXP numbers 0 and 1000000 are both refused; the tests accept 123456.
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New BCAT96(BCAT96.FilterValues.Other, 0))
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New BCAT96(BCAT96.FilterValues.Other, 1000000))
        ' A reserved filter raises ArgumentException, not the field-range exception.
        Assert.Throws(Of ArgumentException)(Function() New BCAT96(BCAT96.FilterValues._Reserved_3, 1))
        Dim tag As New BCAT96(BCAT96.FilterValues.Grouping, 1, 1, 1, 1, 1, 1)
        ' 4096 needs 13 bits and so exceeds the 12-bit lap field, whose largest value is 4095.
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub() tag.MinRCTime = 4096)
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub() tag.MogulLoopCount = 0)
        ' A refused setter leaves the earlier value in place.
        Assert.Equal(1UL, tag.MinRCTime)

        ' Tag data with a zero MinRCTime (bits 35-24) is not a valid BCAT-96 tag.
        Dim zeroLap As String = tag.GetHexString().Substring(0, 19) & "000" & tag.GetHexString().Substring(22)
        ' Characters 19 to 21 of the hex string are the three digits just before the six EXP
        ' digits, that is bits 35 to 24. Zeroing them is the only change made.
        Assert.NotNull(BCAT96.TryConvertTagHexToBCAT96(tag.GetHexString()))
        Assert.Null(BCAT96.TryConvertTagHexToBCAT96(zeroLap))
    End Sub

    <Fact>
    Public Sub HexOfAnotherTagTypeGivesNothing()
        Dim tag As New BCAT96(BCAT96.FilterValues.SingleItem, 1, 1, 1, 1, 1, 1)
        ' Drops the four-digit PC word, so each case below varies only the PC.
        Dim body As String = tag.GetHexString().Substring(4)
        ' Control case: the original PC with the same body converts.
        Assert.NotNull(BCAT96.TryConvertTagHexToBCAT96("3108" & body))
        ' GS1 EPC (toggle bit clear), a reserved AFI, another AFI, a wrong length in the PC word.
        For Each pc In {"3000", "310B", "3101", "2908"}
            ' Each of these PC words fails the Gen2 PC check, and the hex and word routes then
            ' both give Nothing.
            Assert.False(BCAT96.IsValidGen2PC(Convert.ToUInt16(pc, 16)))
            Assert.Null(BCAT96.TryConvertTagHexToBCAT96(pc & body))
            ' Fresh words are taken each time round, so only word 0 differs from the valid tag.
            Dim data As UShort() = tag.GetFullData()
            data(0) = Convert.ToUInt16(pc, 16)
            Assert.Null(BCAT96.TryConvertTagDataToBCAT96(data))
        Next
        ' One word more or one word fewer than the PC length field states is refused.
        Assert.Null(BCAT96.TryConvertTagHexToBCAT96("3108" & body & "0000"))
        Assert.Null(BCAT96.TryConvertTagHexToBCAT96("3108" & body.Substring(4)))
    End Sub

End Class
