' Stand-in for the Northern Apex RFID SDK: an encoded tag and its bit fields.
Imports NorthernApex.RFID.EPCglobal.TDS.Functions

Namespace NorthernApex.RFID.EPCglobal

    <CLSCompliant(False)>
    Public MustInherit Class EPCEncoding
        Inherits EPCMemory

        Protected MustOverride ReadOnly Property _EncodingScheme As String
        Public MustOverride ReadOnly Property UriTagPrefix As String
        Public MustOverride Function GetEncodingString() As String

        ''' <summary>The tag's URI.</summary>
        Public Overrides Function ToString() As String
            Return UriTagPrefix & GetEncodingString()
        End Function

        Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer) As UShort()
            Return New UShort(NumWords - 1) {}
        End Function

        ''' <summary>
        ''' Bits MSB..LSB, where bit 0 is the lowest bit of the last word.
        ''' </summary>
        Private Function ReadBits(ByVal MSB As Integer, ByVal LSB As Integer) As ULong
            Dim value As ULong = 0
            For bit As Integer = MSB To LSB Step -1
                value = value << 1 Or CULng((mEPCData(mEPCData.Length - 1 - bit \ 16) >> (bit Mod 16)) And 1US)
            Next
            Return value
        End Function

        Protected Function IsEPCFieldInRange(ByVal FieldName As String, ByVal MSB As Integer, ByVal LSB As Integer, ByVal Min As ULong, ByVal Max As ULong) As Boolean
            Dim value As ULong = ReadBits(MSB, LSB)
            Return value >= Min AndAlso value <= Max
        End Function

        Protected Function GetEPCField(ByVal FieldName As String, ByVal MSB As Integer, ByVal LSB As Integer, ByVal Min As ULong, ByVal Max As ULong) As ULong
            Dim value As ULong = ReadBits(MSB, LSB)
            If value < Min OrElse value > Max Then Throw New TDS.EPCFieldOutOfRangeException(_EncodingScheme, FieldName, value, Min, Max)
            Return value
        End Function

        ''' <summary>
        ''' A tag with no words yet first gets as many as its PC word declares.
        ''' </summary>
        Protected Sub SetEPCField(ByVal FieldName As String, ByVal MSB As Integer, ByVal LSB As Integer, ByVal Min As ULong, ByVal Max As ULong, ByVal Value As ULong)
            If Value < Min OrElse Value > Max OrElse Value >> (MSB - LSB + 1) <> 0 Then
                Throw New TDS.EPCFieldOutOfRangeException(_EncodingScheme, FieldName, Value, Min, Max)
            End If
            If mEPCData.Length = 0 Then mEPCData = CreateEPCDataArray(GetNumWordsFromPC(mProtocolControl))
            For bit As Integer = LSB To MSB
                Dim word As Integer = mEPCData.Length - 1 - bit \ 16
                Dim mask As UShort = CUShort(1 << (bit Mod 16))
                If ((Value >> (bit - LSB)) And 1UL) = 1UL Then
                    mEPCData(word) = mEPCData(word) Or mask
                Else
                    mEPCData(word) = mEPCData(word) And Not mask
                End If
            Next
        End Sub
    End Class

    ''' <summary>A tag outside the EPC schemes, such as a NApex tag.</summary>
    <CLSCompliant(False)>
    Public MustInherit Class NonEPCTag
        Inherits EPCEncoding

        Protected Sub New()
        End Sub

        Protected Sub InitNonEPCTag(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
            mProtocolControl = Gen2PC
            mEPCData = EPCData
        End Sub
    End Class

End Namespace
