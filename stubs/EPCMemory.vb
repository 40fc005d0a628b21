' Stand-in for the Northern Apex RFID SDK: a tag's EPC memory, the PC word and the EPC words.
Namespace NorthernApex.RFID

    <CLSCompliant(False)>
    Public MustInherit Class EPCMemory
        Protected mProtocolControl As UShort
        Protected mEPCData() As UShort = New UShort() {}

        Public ReadOnly Property ProtocolControl As UShort
            Get
                Return mProtocolControl
            End Get
        End Property

        ''' <summary>The low byte of the PC word.</summary>
        Public ReadOnly Property AFI As Byte
            Get
                Return EPCglobal.TDS.GetAFIFromPC(mProtocolControl)
            End Get
        End Property

        Public Function GetEPCData() As UShort()
            Return CType(mEPCData.Clone(), UShort())
        End Function

        ''' <summary>Nothing first, then by PC word, then word by word.</summary>
        Public Shared Function Compare(ByVal a As EPCMemory, ByVal b As EPCMemory) As Integer
            If a Is Nothing OrElse b Is Nothing Then Return (a IsNot Nothing).CompareTo(b IsNot Nothing)
            If a.mProtocolControl <> b.mProtocolControl Then Return a.mProtocolControl.CompareTo(b.mProtocolControl)
            For i As Integer = 0 To Math.Min(a.mEPCData.Length, b.mEPCData.Length) - 1
                If a.mEPCData(i) <> b.mEPCData(i) Then Return a.mEPCData(i).CompareTo(b.mEPCData(i))
            Next
            Return a.mEPCData.Length.CompareTo(b.mEPCData.Length)
        End Function
    End Class

End Namespace
