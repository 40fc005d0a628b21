' Models a 96-bit tag whose EPC memory is split into fixed bit fields: a reserved block, tag type,
' company code, location, line, station, year, day of year and reference number. The AFI in the PC
' word holds the filter value. Properties read and write each field through the base class's
' GetEPCField and SetEPCField, using bit positions and bounds that must match the layout
' constants. Hex strings, raw URIs and PC-plus-word arrays are decoded by EPCEncodingFactory and
' then narrowed to this type; the NApex URN parser instead splits the text and builds the tag
' field by field. NAPEXTag96Factory plugs the type into NonEPCTagFactory and accepts data only
' when IsValidGen2PC and IsValid both pass.
Imports NorthernApex.RFID
Imports NorthernApex.RFID.EPCglobal
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.RFID.EPCglobal.TDS.Functions
Imports NorthernApex.Utility
Imports System.Text.RegularExpressions
Imports DrabeVia.ElnoNo.TagStructure.NApex
''' <summary>
''' Wraps the <see cref="NApexTag">NApexTag</see> class with a <strong>NApex-96</strong>-specific interface and validation.
''' </summary>
<CLSCompliantAttribute(False)>
Public Class NAPEXTag96
    Inherits NApexTag
    Implements IComparable(Of NAPEXTag96), IEquatable(Of NAPEXTag96)

    ''' <summary>
    ''' Six 16-bit words. The field widths below add up to it: 23+4+6+6+8+8+12+9+20 = 96.
    ''' FilterValueToGen2PC and IsValidGen2PC turn it into a word count with WordsForNumBits.
    ''' </summary>
    Public Const NumBits As Integer = 96
#Region "Constant"
    ''' <summary>
    ''' UriRegexPatternTag wraps this prefix in (?i)…(?-i), so only the prefix and tag type match
    ''' case-insensitively and the dotted body matches case-sensitively.
    ''' </summary>
    Public Const UriRegexPatternPrefix As String = UriNApexTagTypePrefix & UriTagType & ":"

    ''' <summary>
    ''' URIs may carry filter values 0 to 3, a narrower range than the 0 to 7 that MinFilterValue
    ''' and MaxFilterValue allow.
    ''' </summary>
    Private Const RegexPattern_FilterValue As String = "[0-3]"
    Private Const RegexPattern_TagType As String = "(1[0-5]|[0-9])"
    ''' <summary>
    ''' Matches 1 to 63 with no leading zero, so "0" and "07" fail, matching the six-bit field whose
    ''' minimum is 1.
    ''' </summary>
    Private Const RegexPattern_CompanyCode As String = "(?:[1-9]|[1-5][0-9]|6[0-3])"
    Private Const RegexPattern_Location As String = "(?:[1-9]|[1-5][0-9]|6[0-3])"
    ''' <summary>
    ''' The last alternative accepts "0" and two-digit forms such as "07", but not "007".
    ''' </summary>
    Private Const RegexPattern_Line As String = "(25[0-5]|2[0-4][0-9]|1?[0-9]?[0-9])"
    Private Const RegexPattern_Station As String = "(25[0-5]|2[0-4][0-9]|1?[0-9]?[0-9])"
    ''' <summary>
    ''' Matches 2024 to 4095; 4095 is the largest 12-bit value. Some early alternatives overlap,
    ''' which does not change what matches.
    ''' </summary>
    Private Const RegexPattern_Year As String = "(202[4-9]|20[3-9][0-9]|20[4-9][0-9]|20[5-9][0-9]|20[6-9][0-9]|20[7-9][0-9]|20[8-9][0-9]|20[9-9][0-9]|21[0-9][0-9]|22[0-9][0-9]|23[0-9][0-9]|24[0-9][0-9]|25[0-9][0-9]|26[0-9][0-9]|27[0-9][0-9]|28[0-9][0-9]|29[0-9][0-9]|30[0-9][0-9]|31[0-9][0-9]|32[0-9][0-9]|33[0-9][0-9]|34[0-9][0-9]|35[0-9][0-9]|36[0-9][0-9]|37[0-9][0-9]|38[0-9][0-9]|39[0-9][0-9]|40[0-8][0-9]|409[0-5])"
    ''' <summary>
    ''' Matches 1 to 366 with no leading zero, in the ranges 1–9, 10–99, 100–299, 300–359 and
    ''' 360–366.
    ''' </summary>
    Private Const RegexPattern_DOY As String = "(?:[1-9]|[1-9][0-9]|[12][0-9]{2}|3[0-5][0-9]|36[0-6])"
    ''' <summary>
    ''' Matches 1 to 1048575 (2^20 − 1). The alternatives run down from 1048570–1048575, and
    ''' [1-9]\d{0,5} covers 1 to 999999.
    ''' </summary>
    Private Const RegexPattern_RefNbr As String = "(104857[0-5]|104856\d|10485[0-5]\d|1048[0-4]\d{2}|104[0-7]\d{3}|10[0-3]\d{4}|[1-9]\d{0,5})"

    ''' <summary>
    ''' ParseTagEncodingURI reads the nine fields back by position, so this order and the split
    ''' indexes there must agree.
    ''' </summary>
    Public Const UriRegexPatternTagBody As String = RegexPattern_FilterValue & "\." &
                                                     RegexPattern_TagType & "\." &
                                                     RegexPattern_CompanyCode & "\." &
                                                     RegexPattern_Location & "\." &
                                                     RegexPattern_Line & "\." &
                                                     RegexPattern_Station & "\." &
                                                     RegexPattern_Year & "\." &
                                                     RegexPattern_DOY & "\." &
                                                     RegexPattern_RefNbr
    Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"
    ''' <summary>
    ''' ParseTagEncodingURI turns the short form, which has no URN prefix, into the full form by
    ''' prepending UriNApexTagTypePrefix.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"

    ''' <summary>
    ''' AFIToFilterValue clears bit 3 of the AFI, so AFI values 8 to 15 map to filter values 0 to 7.
    ''' </summary>
    Public Const MinFilterValue As Byte = 0
    Public Const MaxFilterValue As Byte = 7

    Public Const MinTagTypeValue As ULong = 0
    Public Const MaxTagTypeValue As ULong = 15
    ''' <summary>
    ''' Each Max…Length value is the number of decimal digits in that field's maximum. They equal
    ''' the widths UniqueID pads to: D2, D2, D3, D3, D4, D3 and D7.
    ''' </summary>
    Public Const MaxTagTypeLength As ULong = 2

    ''' <summary>
    ''' The Min/Max pairs go to GetEPCField, SetEPCField and IsEPCFieldInRange. The maxima for
    ''' TagType, CompanyCode, Location, Line, Station, Year and ReferenceNbr are the largest values
    ''' of their 4-, 6-, 6-, 8-, 8-, 12- and 20-bit fields.
    ''' </summary>
    Public Const MinCompanyCodeValue As ULong = 1
    Public Const MaxCompanyCodeValue As ULong = 63
    Public Const MaxCompanyCodeLength As ULong = 2

    Public Const MinLocationValue As ULong = 1
    Public Const MaxLocationValue As ULong = 63
    Public Const MaxLocationLength As ULong = 2

    Public Const MinLineValue As ULong = 1
    Public Const MaxLineValue As ULong = 255
    Public Const MaxLineLength As ULong = 3

    Public Const MinStationValue As ULong = 1
    Public Const MaxStationValue As ULong = 255
    Public Const MaxStationLength As ULong = 3

    Public Const MinYearValue As ULong = 2024
    Public Const MaxYearValue As ULong = 4095
    Public Const MaxYearLength As ULong = 4

    Public Const MinDOYValue As ULong = 1
    ''' <summary>
    ''' DOY occupies 9 bits (28 down to 20), which could hold up to 511, so 366 is the tighter
    ''' bound.
    ''' </summary>
    Public Const MaxDOYValue As ULong = 366
    Public Const MaxDOYLength As ULong = 3

    Public Const MinRefNbrValue As ULong = 1
    Public Const MaxRefNbrValue As ULong = 1048575
    Public Const MaxRefNbrLength As ULong = 7

    ''' <summary>
    ''' The AFI is 8 plus the filter value, so Pallet (2) is stored as AFI 10. The Gen2PC
    ''' constructor and IsValidAFI accept only AFI 8 to 10, that is SingleItem, Grouping and Pallet.
    ''' </summary>
    Enum FilterValues As Byte
        SingleItem = 0     'default
        Grouping = 1
        Pallet = 2
        _Reserved_3 = 3
        _Reserved_4 = 4
        _Reserved_5 = 5
        _Reserved_6 = 6
        _Reserved_7 = 7
    End Enum

    ''' <summary>
    ''' TagType is exposed as a Short, not as this enum, so any value from 0 to 15 can be stored,
    ''' named here or not.
    ''' </summary>
    Enum Tag_Type As Byte
        Cabinet = 1
        Shelves = 2
        Doors = 3
        Unknown = 15
    End Enum
#End Region
#Region "NAPEXTag96 Constructors"
    Sub New(ByVal CabTag As NAPEXTag96)
        ' The copy is built from the source's PC word and EPC words, so it goes through the same
        ' AFI check as any raw data.
        Me.New(CabTag.ProtocolControl, CabTag.GetEPCData)
    End Sub
    Sub New(ByVal epcTag As EPCEncoding)
        ' Throws ArgumentException when the encoding's PC carries an AFI other than 8, 9 or 10.
        Me.New(epcTag.ProtocolControl, epcTag.GetEPCData)
    End Sub

    ''' <summary>
    ''' FilterValue is assigned first, which sets the PC word; each field is then written through
    ''' its property setter. A negative argument makes CULng throw OverflowException inside that
    ''' setter.
    ''' </summary>
    Sub New(ByVal FilterValue As FilterValues,
            ByVal TagType As Short,
            ByVal CompanyCode As Short,
            ByVal Location As Short,
            ByVal Line As Short,
            ByVal Station As Short,
            ByVal Year As Short,
            ByVal DOY As Short,
            ByVal ReferenceNbr As Integer)

        Me.FilterValue = FilterValue
        Me.TagType = TagType
        Me.CompanyCode = CompanyCode
        Me.Location = Location
        Me.Line = Line
        Me.Station = Station
        Me.Year = Year
        Me.DOY = DOY
        Me.ReferenceNbr = ReferenceNbr
    End Sub
#End Region
#Region "NAPEXTag96 Property"
    ''' <summary>
    ''' The getter decodes the AFI of the current PC word on every read and checks its range again.
    ''' The setter replaces mProtocolControl with a new word from FilterValueToGen2PC, so the length
    ''' and toggle bits are rebuilt along with the AFI.
    ''' </summary>
    Public Property FilterValue As FilterValues
        Get
            Dim val As FilterValues = AFIToFilterValue(Me.AFI)
            ValidateFilterValue(val)
            Return val
        End Get
        Set(value As FilterValues)
            ' Values 3 to 7 pass this check and give AFI 11 to 15, outside the 8 to 10 that the
            ' Gen2PC constructor and IsValidAFI accept.
            ValidateFilterValue(value)
            Me.mProtocolControl = FilterValueToGen2PC(value)
        End Set
    End Property
    Public Property Reserved_1 As UShort
        Get
            ' Covers the top 23 bits, 95 down to 73, and passes 0 as both bounds.
            Return CUShort(Me.GetEPCField("Reserved_1", 95, 73, 0, 0))
        End Get
        Set(value As UShort)
            Me.SetEPCField("Reserved_1", 95, 73, 0, 0, value)
        End Set
    End Property
    Public Property TagType As Short
        Get
            ' Four bits, 72 down to 69, which gives 0 to 15.
            Return CShort(Me.GetEPCField("TagType", 72, 69, MinTagTypeValue, MaxTagTypeValue))
        End Get
        Set(value As Short)
            Me.SetEPCField("TagType", 72, 69, MinTagTypeValue, MaxTagTypeValue, CULng(value))
        End Set
    End Property
    Public Property CompanyCode As Short
        Get
            ' Six bits, 68 down to 63, so 63 is the largest storable value; a minimum of 1
            ' excludes 0.
            Return CShort(Me.GetEPCField("CompanyCode", 68, 63, MinCompanyCodeValue, MaxCompanyCodeValue))
        End Get
        Set(value As Short)
            Me.SetEPCField("CompanyCode", 68, 63, MinCompanyCodeValue, MaxCompanyCodeValue, CULng(value))
        End Set
    End Property
    Public Property Location As Short
        Get
            Return CShort(Me.GetEPCField("Location", 62, 57, MinLocationValue, MaxLocationValue))
        End Get
        Set(value As Short)
            Me.SetEPCField("Location", 62, 57, MinLocationValue, MaxLocationValue, CULng(value))
        End Set
    End Property
    Public Property Line As Short
        Get
            ' Eight bits, 56 down to 49, for 0 to 255; the bounds here start at 1.
            Return CShort(Me.GetEPCField("Line", 56, 49, MinLineValue, MaxLineValue))
        End Get
        Set(value As Short)
            Me.SetEPCField("Line", 56, 49, MinLineValue, MaxLineValue, CULng(value))
        End Set
    End Property
    Public Property Station As Short
        Get
            Return CShort(Me.GetEPCField("Station", 48, 41, MinStationValue, MaxStationValue))
        End Get
        Set(value As Short)
            Me.SetEPCField("Station", 48, 41, MinStationValue, MaxStationValue, CULng(value))
        End Set
    End Property
    Public Property Year As Short
        Get
            ' Twelve bits, 40 down to 29, for at most 4095, which still fits in a Short.
            Return CShort(Me.GetEPCField("Year", 40, 29, MinYearValue, MaxYearValue))
        End Get
        Set(value As Short)
            Me.SetEPCField("Year", 40, 29, MinYearValue, MaxYearValue, CULng(value))
        End Set
    End Property
    Public Property DOY As Short
        Get
            Return CShort(Me.GetEPCField("DOY", 28, 20, MinDOYValue, MaxDOYValue))
        End Get
        Set(value As Short)
            Me.SetEPCField("DOY", 28, 20, MinDOYValue, MaxDOYValue, CULng(value))
        End Set
    End Property

    Public Property ReferenceNbr As Integer
        Get
            ' Twenty bits, 19 down to 0, for up to 1048575. That is beyond Short's range, so this
            ' property is an Integer.
            Return CInt(Me.GetEPCField("ReferenceNbr", 19, 0, MinRefNbrValue, MaxRefNbrValue))
        End Get
        Set(value As Integer)
            Me.SetEPCField("ReferenceNbr", 19, 0, MinRefNbrValue, MaxRefNbrValue, CULng(value))
        End Set
    End Property
    Public ReadOnly Property UniqueID As String
        Get
            Dim CompanyCode As Short = CShort(Me.GetEPCField("CompanyCode", 68, 63, MinCompanyCodeValue, MaxCompanyCodeValue))
            Dim Location As Short = CShort(Me.GetEPCField("Location", 62, 57, MinLocationValue, MaxLocationValue))
            Dim Line As Short = CShort(Me.GetEPCField("Line", 56, 49, MinLineValue, MaxLineValue))
            Dim Station As Short = CShort(Me.GetEPCField("Station", 48, 41, MinStationValue, MaxStationValue))
            Dim Year As Short = CShort(Me.GetEPCField("Year", 40, 29, MinYearValue, MaxYearValue))
            Dim DOY As Short = CShort(Me.GetEPCField("DOY", 28, 20, MinDOYValue, MaxDOYValue))
            Dim ReferenceNbr As Integer = CInt(Me.GetEPCField("ReferenceNbr", 19, 0, MinRefNbrValue, MaxRefNbrValue))

            ' Each field is padded to its full width, so no two tags give the same digits.
            Return String.Format("{0:D2}{1:D2}{2:D3}{3:D3}{4:D4}{5:D3}{6:D7}", CompanyCode, Location, Line, Station, Year, DOY, ReferenceNbr)
        End Get
    End Property
    Public ReadOnly Property UniqueData As String
        Get
            ' The same fields as UniqueID, unpadded and separated by dots. The example above gives
            ' "5.12.7.200.2024.45.123".
            Return String.Format("{0}.{1}.{2}.{3}.{4}.{5}.{6}", CompanyCode, Location, Line, Station, Year, DOY, ReferenceNbr)
        End Get
    End Property
    ''' <summary>
    ''' The example fields with Pallet and TagType 1 give "2.1.5.12.7.200.2024.45.123". That text
    ''' matches UriRegexPatternTagBody, so it can follow the URN prefix.
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        ' {0:D} writes the enum as its number, so a Pallet tag encodes as "2." followed by
        ' TagType and UniqueData.
        Return String.Format("{0:D}.{1}.{2}", FilterValue, TagType, UniqueData)
    End Function

    Public Function GetDisplayString() As String
        Return UniqueData
    End Function

    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        ' An argument that is not an NApexTag, or Nothing, reaches Compare as Nothing, and
        ' EPCMemory.Compare decides the result.
        Return Compare(Me, TryCast(obj, NApexTag))
    End Function
    Public Overloads Function CompareTo(ByVal other As NAPEXTag96) As Integer Implements IComparable(Of NAPEXTag96).CompareTo
        Return Compare(Me, other)
    End Function
    Public Overloads Function Equals(ByVal other As NAPEXTag96) As Boolean Implements IEquatable(Of NAPEXTag96).Equals
        Return Compare(Me, other) = 0
    End Function
    ''' <summary>
    ''' Ordering and equality follow the EPC memory comparison, not the decoded field values.
    ''' </summary>
    Public Shared Function Compare(ByVal v1 As NApexTag, ByVal v2 As NApexTag) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    ''' <summary>
    ''' Checks the argument, not Me. Each decoded field is turned into text and matched against its
    ''' anchored pattern, and the check stops at the first failure. FilterValue and Reserved_1 are
    ''' not checked. The Line and Station patterns accept 0, while IsValid requires at least 1.
    ''' </summary>
    Public Function isTagValid(ByVal RFIDTag96 As NAPEXTag96) As Boolean
        Dim checkResult As Boolean = Regex.IsMatch(CStr(RFIDTag96.TagType), "^" & RegexPattern_TagType & "$") 'Short

        If checkResult = True Then
            checkResult = Regex.IsMatch(CStr(RFIDTag96.CompanyCode), "^" & RegexPattern_CompanyCode & "$") 'Short
        End If
        If checkResult = True Then
            checkResult = Regex.IsMatch(CStr(RFIDTag96.Location), "^" & RegexPattern_Location & "$")  'Short
        End If
        If checkResult = True Then
            checkResult = Regex.IsMatch(CStr(RFIDTag96.Line), "^" & RegexPattern_Line & "$")  'Short
        End If
        If checkResult = True Then
            checkResult = Regex.IsMatch(CStr(RFIDTag96.Station), "^" & RegexPattern_Station & "$")  'Short
        End If
        If checkResult = True Then
            checkResult = Regex.IsMatch(CStr(RFIDTag96.Year), "^" & RegexPattern_Year & "$")  'Short
        End If
        If checkResult = True Then
            checkResult = Regex.IsMatch(CStr(RFIDTag96.DOY), "^" & RegexPattern_DOY & "$")    'Short
        End If
        If checkResult = True Then
            checkResult = Regex.IsMatch(CStr(RFIDTag96.ReferenceNbr), "^" & RegexPattern_RefNbr & "$")    'Integer
        End If

        Return checkResult
    End Function
#End Region
#Region "NAPEXTag Parsing and Validation Functions"

    ''' <summary>
    ''' Checks the raw bits of each field against its Min/Max bounds and stops at the first failure;
    ''' FilterValue and Reserved_1 are not checked. A tag from the parameterless constructor fails
    ''' here, because its CompanyCode reads 0.
    ''' </summary>
    Public Function IsValid() As Boolean
        Dim _valid As Boolean = MyBase.IsEPCFieldInRange("TagType", 72, 69, MinTagTypeValue, MaxTagTypeValue)
        If (_valid) Then
            _valid = MyBase.IsEPCFieldInRange("CompanyCode", 68, 63, MinCompanyCodeValue, MaxCompanyCodeValue)
        End If
        If (_valid) Then
            _valid = MyBase.IsEPCFieldInRange("Location", 62, 57, MinLocationValue, MaxLocationValue)
        End If
        If (_valid) Then
            _valid = MyBase.IsEPCFieldInRange("Line", 56, 49, MinLineValue, MaxLineValue)
        End If
        If (_valid) Then
            _valid = MyBase.IsEPCFieldInRange("Station", 48, 41, MinStationValue, MaxStationValue)
        End If
        If (_valid) Then
            _valid = MyBase.IsEPCFieldInRange("Year", 40, 29, MinYearValue, MaxYearValue)
        End If
        If (_valid) Then
            _valid = MyBase.IsEPCFieldInRange("DOY", 28, 20, MinDOYValue, MaxDOYValue)
        End If
        If (_valid) Then
            _valid = MyBase.IsEPCFieldInRange("ReferenceNbr", 19, 0, MinRefNbrValue, MaxRefNbrValue)
        End If
        Return _valid
    End Function

    ''' <summary>
    ''' Converts a U-16 array presumed to contain 7 words of Tag Data (the ProtocolControl [PC] word,
    ''' followed by the EPC data) into a <see cref="NAPEXTag96">NAPEXTag96</see>.
    ''' </summary>
    ''' <param name="Data">A U-16 array presumed to contain 7 words of Tag Data (the ProtocolControl [PC] word,
    ''' followed by the EPC data) to be converted.</param>
    ''' <returns>A <see cref="NAPEXTag96">NAPEXTag96</see>
    ''' if <paramref name="Data">Data</paramref> could be successfully converted, 
    ''' or <see langword="Nothing" /> otherwise.</returns>
    Public Shared Function TryConvertTagDataTo_NAPEXTag96(ByVal Data() As UShort) As NAPEXTag96
        ' A missing array, or any length other than 7, gives Nothing rather than an exception.
        If (Data Is Nothing) Then
            Return Nothing
        ElseIf (Data.Length <> 7) Then
            Return Nothing
        Else
            Dim Gen2PC As UShort = Data(0)
            ' Word 0 is the PC word; words 1 to 6 carry the 96 EPC bits (6 × 16).
            Dim EPCData() As UShort = ArrayEx.GetSubset(Data, 1, 6)
            Return TryConvertTagDataTo_NAPEXTag96(Gen2PC, EPCData)
        End If
    End Function

    ''' <param name="Gen2PC">The ProtocolControl [PC] word.</param>
    ''' <param name="EPCData">A U-16 array presumed to contain 6 Tag Data words.</param>
    Public Shared Function TryConvertTagDataTo_NAPEXTag96(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NAPEXTag96
        If (EPCData Is Nothing) Then
            Return Nothing
        ElseIf (EPCData.Length <> 6) Then
            Return Nothing
        Else
            ' Goes through the hex parser. TryCast yields Nothing when the factory produces any
            ' type other than NAPEXTag96.
            Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), NAPEXTag96)
        End If
    End Function

    ''' <summary>
    ''' The hex path does not require the factory to return a NAPEXTag96. Whatever it parses is
    ''' rebuilt as one and must also pass IsValid, unlike the raw-URI path, which relies on TryCast
    ''' alone.
    ''' </summary>
    Public Shared Function TryConvertTagHexTo_NAPEXTag96(ByVal HexString As String) As NAPEXTag96
        If String.IsNullOrEmpty(HexString) Then
            Return Nothing
        Else
            Dim Tag As EPCEncoding = TryConvertTagHexTo_EPCEncoding(HexString)
            Dim CabTag96 As NAPEXTag96 = Nothing

            If (Tag IsNot Nothing) Then
                ' The tag is rebuilt from the PC word and EPC data, so the constructor's AFI check
                ' applies to whatever the hex decoded to, and a tag it refuses gives Nothing.
                Try
                    CabTag96 = New NAPEXTag96(Tag.ProtocolControl, Tag.GetEPCData)
                Catch ex As ArgumentException
                End Try
            End If

            ' A tag that was built but has an out-of-range field is dropped here, so callers never
            ' receive one.
            If CabTag96 IsNot Nothing AndAlso CabTag96.IsValid Then
                Return CabTag96
            End If

            Return Nothing
        End If
    End Function

    Public Shared Function TryConvertRawURIto_NAPEXTag96(ByVal RawURI As String) As NAPEXTag96
        If String.IsNullOrEmpty(RawURI) Then
            Return Nothing
        Else
            ' Returns Nothing unless the factory's parse result is already a NAPEXTag96.
            Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), NAPEXTag96)
        End If
    End Function

    Public Shared Function TryConvertTagHexTo_EPCEncoding(ByVal TagHex As String) As EPCEncoding

        ' Every exception is swallowed. TryParseHex's Boolean result is ignored, and Tag is
        ' returned as the call left it.
        Try
            Dim Tag As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, Tag)
            Return Tag
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <param name="Gen2PC">The ProtocolControl [PC] word.</param>
    ''' <param name="EPCData">A U-16 array presumed to contain 6 Tag Data words.</param>
    Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As EPCEncoding
        Try
            ' Example: PC &H3108 with the words 0001, 0000, 0000, 0000, 0000 and 00FF gives
            ' "3108.0001000000000000000000FF", four hex digits, a dot, then 24 digits.
            Dim TagHex As String = Gen2PC.ToString("X4") & "." & ArrayEx.AsString(Of UShort)(EPCData, "X4", "")
            Dim Tag As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, Tag)
            Return Tag
        Catch
            Return Nothing
        End Try
    End Function
    Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding

        Try

            Dim Tag As EPCEncoding = Nothing
            ' As with the hex path, the Boolean result is not checked, and any exception becomes
            ' Nothing.
            EPCEncodingFactory.TryParseRawUri(RawURI, Tag)
            Return Tag
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Parses a NApex URN (or its short form) into a NAPEXTag96.
    ''' </summary>
    ''' <param name="Uri">A NApex URN or its short form to be parsed</param>
    ''' <returns>NAPEXTag96 (if successful) or throws an exception with detailed information.</returns>
    Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As NAPEXTag96
        ' A null Uri makes Regex throw ArgumentNullException; TryParseTagEncodingURI catches it.
        If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then
            Uri = UriNApexTagTypePrefix & Uri   'converting the short-version of NApex to the standard UriRegexPatternTag
        End If
        If Regex.Match(Uri, UriRegexPatternTag).Success Then
            ' <NApex Tag>.<FilterValue>.<TagType>.<CompanyCode>.<Location>.<Line>.<Station>.<Year>.<DOY>.<ReferenceNbr>

            Dim splitStrs() As String = Uri.Split(":"c)(4).Split("."c)
            ' Values are parsed into unsigned types, then narrowed implicitly into the
            ' constructor's Short and Integer parameters. The regexes keep them within range, for
            ' example Year ≤ 4095 and ReferenceNbr ≤ 1048575.
            Dim FilterValue As FilterValues = CType(CByte(splitStrs(0)), FilterValues)
            Dim TagType As UShort = CUShort(splitStrs(1))
            Dim CompanyCode As UShort = CUShort(splitStrs(2))
            Dim Location As UShort = CUShort(splitStrs(3))

            Dim Line As UShort = CUShort(splitStrs(4))
            Dim Station As UShort = CUShort(splitStrs(5))
            Dim Year As UShort = CUShort(splitStrs(6))
            Dim DOY As UInteger = CUInt(splitStrs(7))
            Dim ReferenceNbr As UInteger = CUInt(splitStrs(8))

            Return New NAPEXTag96(FilterValue, TagType, CompanyCode, Location, Line, Station, Year, DOY, ReferenceNbr)
        Else
            ' Any text that fails the pattern, including a number out of range in any field, ends
            ' here with the scheme name attached.
            Throw New TDS.EPCUriInvalidException(EncodingScheme, Uri)
        End If
    End Function

    Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As NAPEXTag96) As Boolean
        ' Every exception, whether from the pattern check, the conversions or the constructor,
        ' becomes False with Tag set to Nothing.
        Try
            Tag = ParseTagEncodingURI(Str)
            Return True
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function

    Public Shared Function FilterValueToAFI(FilterValue As FilterValues) As Byte
        ' Sets bit 3: Pallet (2) gives 8 Or 2 = 10.
        Return CByte(8UI Or CUInt(FilterValue))
    End Function


    Public Shared Function AFIToFilterValue(ByVal AFI As Byte) As FilterValues
        ' Clears only bit 3. AFI 10 gives 2, AFI 2 also gives 2, and AFI 24 gives 16, which
        ' ValidateFilterValue rejects.
        Return CType(AFI And Not 8, FilterValues)
    End Function

    Public Shared Function FilterValueToGen2PC(ByVal FilterValue As FilterValues) As UShort
        ' Builds the PC from the word count for 96 bits, a set toggle bit and the AFI for the
        ' filter value.
        Return EncodeProtocolControl(WordsForNumBits(NumBits), True, FilterValueToAFI(FilterValue))
    End Function
    Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UShort) As FilterValues
        Return AFIToFilterValue(GetAFIFromPC(Gen2PC))
    End Function

    Public Shared Function IsValidGen2PC(ByVal Gen2PC As UShort) As Boolean
        ' Three checks in order: the word count must equal that for 96 bits, the toggle bit must
        ' be set, and the AFI must be one the singleton factory accepts.
        If GetNumWordsFromPC(Gen2PC) <> WordsForNumBits(NumBits) Then
            Return False
        ElseIf Not GetNSIToggleBitFromPC(Gen2PC) Then
            Return False
        Else
            Dim AFI As Byte = GetAFIFromPC(Gen2PC)
            Try
                Call NAPEXTag96.AFIToFilterValue(AFI)
            Catch
                Return False
            End Try
            Return NAPEXTag96Factory.Instance.IsValidAFI(AFI)
        End If
    End Function

#End Region
#Region "NAPEXTag Implementations"
    ''' <summary>
    ''' EncodingScheme names the scheme in thrown exceptions; the lower-case UriTagType appears in
    ''' URIs and in UriRegexPatternPrefix.
    ''' </summary>
    Public Const EncodingScheme As String = "ElnoNo-96"
    Public Const UriTagType As String = "elnono-96"
    Protected Overrides ReadOnly Property _EncodingScheme As String
        Get
            Return EncodingScheme
        End Get
    End Property
    Protected Overrides ReadOnly Property _UriTagType As String
        Get
            Return UriTagType
        End Get
    End Property
    Protected Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)
        ' FilterValues is Byte-based, so the lower check cannot fail. Values 8 to 255 throw
        ' EPCFieldOutOfRangeException.
        Dim _invalid As Boolean = ((MinFilterValue > FilterValue) Or (MaxFilterValue < FilterValue))
        If (_invalid) Then
            Throw New TDS.EPCFieldOutOfRangeException(EncodingScheme, "Filter Value", FilterValue, MinFilterValue, MaxFilterValue)
        End If
    End Sub
    Protected Friend Sub New()
        ' Six zero EPC words, so every field reads 0 until it is set. The PC constant has to carry
        ' AFI 8, 9 or 10 for the constructor below to accept it.
        Me.New(&H3108US, New UShort(5) {})
    End Sub

    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
        Dim AFI As Byte = GetAFIFromPC(Gen2PC)
        ' Only the AFI is checked here; IsValidGen2PC checks the word count and toggle bit in the
        ' factory. This AFI list and IsValidAFI must stay the same.
        Select Case (AFI)
            Case 8, 9, 10
                'OK
            Case Else
                Throw New ArgumentException(String.Format("Invalid Gen2PC ({0:X4}) for EPC Tag (AFI = {1:X2}).", Gen2PC, AFI), "Gen2PC")
        End Select
        Call Me.InitNApexTag(NumBits, Gen2PC, EPCData)
    End Sub

#End Region
End Class

''' <summary>
''' Supplies NAPEXTag96 instances to the non-EPC tag factory through one shared instance.
''' </summary>
<CLSCompliantAttribute(False)>
Public Class NAPEXTag96Factory
    Inherits TDS.NonEPCTagSubFactory
    ''' <summary>
    ''' Instance and Register both use this object; the constructor is protected, so other code gets
    ''' the factory only through Instance.
    ''' </summary>
    Protected Shared mInstance As New NAPEXTag96Factory() '' default instance
    Public Shared ReadOnly Property Instance() As NAPEXTag96Factory
        Get
            Return mInstance
        End Get
    End Property
    Public Shared Sub Register()
        ' Adds the shared instance to NonEPCTagFactory; nothing in this class calls it
        ' automatically.
        Call NonEPCTagFactory.Register(mInstance)
    End Sub
    Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
        Select Case (AFI)
            Case 8, 9, 10
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        ' Accepts only the full URN form; ParseTagEncodingUri also takes the short form.
        Return Regex.IsMatch(Uri, NAPEXTag96.UriRegexPatternTag)
    End Function
    Public Overrides Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        ' The NumBits overload does not read its first argument, so the -1 has no effect; the bit
        ' count comes from the PC word check.
        Return Me.Create(-1, Gen2PC, EPCData)
    End Function

    Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        ' Bad PC words and out-of-range fields give Nothing rather than an exception. The PC is
        ' checked first, so the constructor's AFI exception cannot occur here.
        If Not NAPEXTag96.IsValidGen2PC(Gen2PC) Then
            Return Nothing
        Else
            Dim Tag As NAPEXTag96 = New NAPEXTag96(Gen2PC, EPCData)
            If Not Tag.IsValid() Then
                Tag = Nothing
            End If
            Return Tag
        End If
    End Function
    Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
        Return NAPEXTag96.ParseTagEncodingURI(Uri)
    End Function

    Protected Sub New()
        '' empty
    End Sub
End Class
