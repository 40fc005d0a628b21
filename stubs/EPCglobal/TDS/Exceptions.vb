' Stand-in for the Northern Apex RFID SDK: the errors of the tag data standard.
Namespace NorthernApex.RFID.EPCglobal.TDS

    Public Class EPCUriInvalidException
        Inherits ArgumentException

        Public Sub New(ByVal EncodingScheme As String, ByVal Uri As String)
            MyBase.New(String.Format("Invalid {0} URI: {1}", EncodingScheme, Uri))
        End Sub
    End Class

    <CLSCompliant(False)>
    Public Class EPCFieldOutOfRangeException
        Inherits ArgumentOutOfRangeException

        Public Sub New(ByVal EncodingScheme As String, ByVal FieldName As String, ByVal Value As ULong, ByVal Min As ULong, ByVal Max As ULong)
            MyBase.New(FieldName, String.Format("{0} field {1} value {2} is outside {3} to {4} or its bits.", EncodingScheme, FieldName, Value, Min, Max))
        End Sub
    End Class

End Namespace
