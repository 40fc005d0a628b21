''' <summary>
''' Reads each tag given on the command line, as a URN, hex or a raw URI, and prints it.
''' </summary>
Module Program
    ''' <summary>
    ''' The program prints usage and stops when no tag is given, so Register and the loop run only
    ''' with input.
    ''' </summary>
    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.WriteLine("Usage: dotnet run --project example -- TAG [TAG ...]")
            Console.WriteLine("TAG: urn:napex:tag:elnono-96:F.T.C.L.L.S.Y.D.R, elnono-96:F.T.C.L.L.S.Y.D.R, hex PPPP.WWWW... or urn:epc:raw:96.xAF.xHEX")
            Return
        End If
        ' The hex and raw-URI readers go through registered sub-factories, so registration comes
        ' before any parsing, as it does in the tests.
        NAPEXTag96Factory.Register()
        For Each text As String In args
            Dim tag As NAPEXTag96 = Nothing
            If Not NAPEXTag96.TryParseTagEncodingURI(text, tag) Then
                ' If() takes the first result that is not Nothing, so the raw URI is tried only
                ' when the hex reading fails.
                tag = If(NAPEXTag96.TryConvertTagHexTo_NAPEXTag96(text), NAPEXTag96.TryConvertRawURIto_NAPEXTag96(text))
            End If
            If tag Is Nothing Then
                Console.WriteLine("{0}: not an ElnoNo-96 tag", text)
                Continue For
            End If
            Console.WriteLine(tag.ToString())
            ' For example, "PC 310A EPC 0000 0025 283C 50FD 2640 04D2": each word is four hex
            ' digits, separated by spaces.
            Console.WriteLine("  PC {0:X4}  EPC {1}", tag.ProtocolControl, ArrayEx.AsString(tag.GetEPCData(), "X4", " "))
            Console.WriteLine("  FilterValue {0}  TagType {1}  CompanyCode {2}  Location {3}  Line {4}  Station {5}  Year {6}  DOY {7}  ReferenceNbr {8}",
                              tag.FilterValue, tag.TagType, tag.CompanyCode, tag.Location, tag.Line, tag.Station, tag.Year, tag.DOY, tag.ReferenceNbr)
        Next
    End Sub
End Module
