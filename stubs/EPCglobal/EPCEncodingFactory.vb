' Stand-in for the Northern Apex RFID SDK: reads tags from hex and raw URIs. It decodes no GS1 scheme:
' only tags with the NSI toggle bit set, through the registered sub-factories.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.RFID.EPCglobal.TDS.Functions

Namespace NorthernApex.RFID.EPCglobal

    <CLSCompliant(False)>
    Public NotInheritable Class NonEPCTagFactory
        Private Shared ReadOnly mSubFactories As New List(Of NonEPCTagSubFactory)

        Public Shared Sub Register(ByVal SubFactory As NonEPCTagSubFactory)
            If Not mSubFactories.Contains(SubFactory) Then mSubFactories.Add(SubFactory)
        End Sub

        ''' <summary>The first sub-factory that takes the AFI and gives a tag wins.</summary>
        Friend Shared Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
            For Each subFactory As NonEPCTagSubFactory In mSubFactories
                If subFactory.IsValidAFI(GetAFIFromPC(Gen2PC)) Then
                    Dim tag As NonEPCTag = subFactory.Create(Gen2PC, EPCData)
                    If tag IsNot Nothing Then Return tag
                End If
            Next
            Return Nothing
        End Function
    End Class

    <CLSCompliant(False)>
    Public NotInheritable Class EPCEncodingFactory
        ''' <summary>
        ''' Reads "PPPP.WWWW..." (the PC word, a dot, the EPC words, as many as the PC declares).
        ''' </summary>
        Public Shared Function TryParseHex(ByVal TagHex As String, ByRef Tag As EPCEncoding) As Boolean
            Tag = Nothing
            Dim match As Match = Regex.Match(If(TagHex, ""), "^([0-9A-F]{4})\.((?:[0-9A-F]{4})*)$", RegexOptions.IgnoreCase)
            If Not match.Success Then Return False
            Dim gen2PC As UShort = UShort.Parse(match.Groups(1).Value, NumberStyles.HexNumber)
            Dim words As String = match.Groups(2).Value
            If words.Length <> GetNumWordsFromPC(gen2PC) * 4 OrElse Not GetNSIToggleBitFromPC(gen2PC) Then Return False
            Dim epcData(words.Length \ 4 - 1) As UShort
            For i As Integer = 0 To epcData.Length - 1
                epcData(i) = UShort.Parse(words.Substring(i * 4, 4), NumberStyles.HexNumber)
            Next
            Tag = NonEPCTagFactory.Create(gen2PC, epcData)
            Return Tag IsNot Nothing
        End Function

        ''' <summary>
        ''' Reads "urn:epc:raw:BITS.xAF.xHEX" (toggle 1, AF the AFI) or "urn:epc:raw:BITS.xHEX" (toggle 0).
        ''' </summary>
        Public Shared Function TryParseRawUri(ByVal RawUri As String, ByRef Tag As EPCEncoding) As Boolean
            Tag = Nothing
            Dim match As Match = Regex.Match(If(RawUri, ""), "^urn:epc:raw:([0-9]{1,3})\.(?:x([0-9A-F]{2})\.)?x([0-9A-F]+)$", RegexOptions.IgnoreCase)
            If Not match.Success Then Return False
            Dim afi As Byte = If(match.Groups(2).Success, Byte.Parse(match.Groups(2).Value, NumberStyles.HexNumber), CByte(0))
            Dim gen2PC As UShort = EncodeProtocolControl(WordsForNumBits(CInt(match.Groups(1).Value)), match.Groups(2).Success, afi)
            Return TryParseHex(gen2PC.ToString("X4") & "." & match.Groups(3).Value, Tag)
        End Function
    End Class

End Namespace
