' Stand-in for the Northern Apex RFID SDK: the Gen2 protocol control (PC) word.
Namespace NorthernApex.RFID.EPCglobal.TDS

    ''' <summary>
    ''' The PC word holds the word count in bits 15..11, the NSI toggle in bit 8 and the AFI in bits 7..0.
    ''' </summary>
    <CLSCompliant(False)>
    Public Module Functions
        Public Function WordsForNumBits(ByVal NumBits As Integer) As Integer
            Return (NumBits + 15) \ 16
        End Function

        Public Function EncodeProtocolControl(ByVal NumWords As Integer, ByVal NSIToggle As Boolean, ByVal AFI As Byte) As UShort
            Return CUShort(NumWords << 11 Or If(NSIToggle, &H100, 0) Or AFI)
        End Function

        Public Function GetNumWordsFromPC(ByVal Gen2PC As UShort) As Integer
            Return Gen2PC >> 11
        End Function

        Public Function GetNSIToggleBitFromPC(ByVal Gen2PC As UShort) As Boolean
            Return (Gen2PC And &H100US) <> 0
        End Function

        Public Function GetAFIFromPC(ByVal Gen2PC As UShort) As Byte
            Return CByte(Gen2PC And &HFFUS)
        End Function
    End Module

End Namespace
