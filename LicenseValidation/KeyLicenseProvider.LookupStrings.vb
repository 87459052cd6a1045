' Holds the encoded string constants that the nested license classes read. The Key* fields act as
' the literal field tags in the text that LicenseInfo writes and reads: LoadState compares
' incoming tokens against these stored strings as they are, without decoding them.
' DefaultProductKey supplies the starting value of LicenseSettings.DefaultProductLabel. The
' numbered LookupText fields are not read by any code in these files.
Imports System.ComponentModel

Partial Friend Class KeyLicenseProvider
    Inherits LicenseProvider

#Region " Obfuscated "
    Partial Friend Class LookupStrings
        ''' <summary>
        ''' Every field here is Shared and not ReadOnly, so one value is seen by all instances, and
        ''' any code that can reach the class can reassign it.
        ''' </summary>
        Friend Shared LookupText01 As String = "IBgIvydWgFI="
        Friend Shared LookupText02 As String = "jCuF1Q1Pqpc="
        Friend Shared LookupText03 As String = "32IuDsbMaS0="
        Friend Shared LookupText04 As String = "6xliQklyg3k="
        Friend Shared LookupText05 As String = "OfVNISCJZm4="
        Friend Shared LookupText06 As String = "HTG2zhPLUEs="
        Friend Shared LookupText07 As String = "XM7+qsLyoEo="
        Friend Shared LookupText08 As String = "nN8hVno3VDk="
        Friend Shared LookupText09 As String = "fAs/9lsbIsk="
        Friend Shared LookupText10 As String = "9TEuayv9TwU="
        Friend Shared LookupText11 As String = "IOd3cWRQXbQ="
        Friend Shared LookupText12 As String = "t+DKdnHUZiM="
        Friend Shared LookupText13 As String = "wBZoIb37/LU="
        Friend Shared DefaultProductKey As String = "H3o3wdgC1yM="
        Friend Shared LookupText14 As String = "TswDQJE/NxU="
        Friend Shared LookupText15 As String = "Y271Yl8lKyo="
        Friend Shared LookupText16 As String = "KOyq/a981sk="
        Friend Shared LookupText17 As String = "fyvxcKKQNzg="
        Friend Shared LookupText18 As String = "vp07IVMB3/0="
        Friend Shared LookupText19 As String = "wHdBiqbIucA="
        Friend Shared LookupText20 As String = "54bkW9oRrKc="
        Friend Shared LookupText21 As String = "voUozXfUudk="
        Friend Shared LookupText22 As String = "zNaJb8kXIUs="
        Friend Shared LookupText23 As String = "QuDVE+Aw3k0="
        Friend Shared LookupText24 As String = "d9WWe15DHxE="
        Friend Shared LookupText25 As String = "3ytnO1eg2Sg="
        ''' <summary>
        ''' Changing any Key* value changes the tag that SaveState writes. Data saved under the old
        ''' tag would then no longer match in LoadState, and that field would silently keep its
        ''' default.
        ''' </summary>
        Friend Shared KeyFirstCount As String = "chL2/7sabc0="
        Friend Shared KeySecondCount As String = "nJU0uNvGUzI="
        Friend Shared KeyFormatVersion As String = "If5TXFsYSP0="
        Friend Shared KeyEdition As String = "dHB9DvQbbF0="
        Friend Shared KeyLicenseId As String = "o8HvgPxJ3io="
        Friend Shared KeyIssuedOn As String = "XWE5P1qdeZ8="
        Friend Shared KeyLastCheckedOn As String = "Ta+j0rdnwqo="
        Friend Shared KeyCustomerName As String = "LSESbxNCzjI="
        Friend Shared KeyExpiresOn As String = "wL3e89cefCE="
        Friend Shared KeyIsTrial As String = "+D3mX59vMVU="
        Friend Shared KeyCompanyName As String = "QaENbbdNm/c="
        Friend Shared KeySignature As String = "YRiFiIOLvXQ="
        Friend Shared LookupText26 As String = "SgAYfiOG8WQ="
        Friend Shared LookupText27 As String = "puPhU7XpjLM="
    End Class
#End Region
End Class
