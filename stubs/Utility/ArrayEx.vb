' Stand-in for the Northern Apex RFID SDK: array helpers.
Namespace NorthernApex.Utility

    Public Module ArrayEx
        Public Function GetSubset(Of T)(ByVal Source() As T, ByVal Start As Integer, ByVal Count As Integer) As T()
            Dim subset(Count - 1) As T
            Array.Copy(Source, Start, subset, 0, Count)
            Return subset
        End Function

        Public Function AsString(Of T As IFormattable)(ByVal Source() As T, ByVal Format As String, ByVal Separator As String) As String
            Return String.Join(Separator, Source.Select(Function(item) item.ToString(Format, Nothing)))
        End Function
    End Module

End Namespace
