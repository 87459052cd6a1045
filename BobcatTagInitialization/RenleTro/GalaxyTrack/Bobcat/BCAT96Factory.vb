Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS

Namespace RenleTro.GalaxyTrack.Bobcat
    ''' <summary>Identification and initialization for BCAT-96-type tags</summary>
    <CLSCompliant(False)>
    Public Class BCAT96Factory
        Inherits NonEPCTagSubFactory

        ''' <summary>
        ''' Created once at type initialization. Register hands this same instance to the root
        ''' factory.
        ''' </summary>
        Protected Shared mInstance As BCAT96Factory = New BCAT96Factory

        ''' <summary>Get the singleton instance of <see cref="BCAT96Factory"/>.</summary>
        Public Shared ReadOnly Property Instance() As BCAT96Factory
            Get
                Return mInstance
            End Get
        End Property

        ''' <summary>Registers the <see cref="BCAT96"/> tag specific <see cref="NonEPCTagSubFactory"/> with the non-EPC-coded tag root factory. </summary>
        Public Shared Sub Register()
            'With this the BCAT96Factory is responsible for instantiating BCAT96 tags.
            NonEPCTagFactory.Register(mInstance)
        End Sub

        ''' <summary>Returns true if the specified AFI value is unique to the BCAT-96 encoding space.
        ''' If so, this factory will be called upon to instantiate the <see cref="BCAT96"/> associated with the tag.</summary>
        Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
            ' This list must match the AFI check in the BCAT96 constructor.
            Select Case AFI
                Case 8, 9, 10 'SingleItem, Grouping, Pallet with AFI Bit 3 set
                    Return True
            End Select
            Return False
        End Function
        Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
            ' Regex.IsMatch throws ArgumentNullException for a Nothing Uri.
            Return Regex.IsMatch(Uri, BCAT96.UriRegexPatternTag)
        End Function

        ''' <summary>Create a <see cref="BCAT96"/> object from the given AFI and data values.</summary>
        ''' <param name="Gen2PC">16-bit Gen2 Tag PC value.</param>
        ''' <param name="EPCData">EPC data values (an array of 6 UInt16 values) read from the tag <b>Memory > Reserved</b> bank.</param>
        Public Overrides Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
            ' -1 is passed for NumBits, which the overload below never reads.
            Return Create(-1, Gen2PC, EPCData)
        End Function
        ''' <summary>Create a <see cref="BCAT96"/> object from the given AFI and data values.</summary>
        ''' <param name="Gen2PC">16-bit Gen2 Tag PC value.</param>
        ''' <param name="EPCData">EPC data values (an array of 6 UInt16 values) read from the tag <b>Memory > Reserved</b> bank.</param>
        Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
            ' A PC with the wrong word count, a cleared NSI toggle or an AFI outside 8-10 yields
            ' Nothing.
            If Not BCAT96.IsValidGen2PC(Gen2PC) Then Return Nothing
            Dim Tag = New BCAT96(Gen2PC, EPCData)
            'Test the constructed object to ensure it is valid
            If Not Tag.IsValid Then Tag = Nothing
            Return Tag
        End Function

        ''' <summary>Create a <see cref="BCAT96"/> object from the given URI string.</summary>
        ''' <param name="Uri">Encoding URI string.</param>
        Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
            Return BCAT96.ParseTagEncodingURI(Uri)
        End Function

        ''' <summary>Protected constructor ensures that singleton factory instance is not overriden.</summary>
        Protected Sub New()
        End Sub

    End Class
End Namespace
