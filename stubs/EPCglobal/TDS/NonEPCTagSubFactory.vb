' Stand-in for the Northern Apex RFID SDK: what a tag type registers to be read.
Namespace NorthernApex.RFID.EPCglobal.TDS

    <CLSCompliant(False)>
    Public MustInherit Class NonEPCTagSubFactory
        Public MustOverride Function IsValidAFI(ByVal AFI As Byte) As Boolean
        Public MustOverride Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        Public MustOverride Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        Public MustOverride Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        Public MustOverride Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
    End Class

End Namespace
