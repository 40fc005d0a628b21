''' <summary>
''' Tests NAPEXTag96 with xUnit: building it from fields, reading it from reader words, hex, raw
''' URIs and its own URI, mapping filter values to AFI and PC, comparing tags and checking field
''' ranges. One pallet tag is the fixture, given three ways that must describe the same tag: field
''' values, URI, and PC plus six EPC words. Tests that read hex or raw URIs first call
''' NAPEXTag96Factory.Register, because the stub readers find tags only through registered
''' sub-factories, and that registry is shared across tests. WordsTag reaches the protected word
''' constructor to build tags the factory would refuse. OtherTag and its factory add a second tag
''' type on AFI &amp;H0B.
''' </summary>
Public Class NAPEXTag96Tests
    ' Pallet, TagType 1, CompanyCode 10, Location 20, Line 30, Station 40, 2025, day 100, reference 1234.
    Private Const PalletUri As String = "urn:napex:tag:elnono-96:2.1.10.20.30.40.2025.100.1234"
    ''' <summary>
    ''' &amp;H310A &gt;&gt; 11 = 6 EPC words (96 bits), bit 8 (&amp;H100) is set as the NSI toggle,
    ''' and the low byte &amp;H0A is the AFI that Pallet maps to.
    ''' </summary>
    Private Const PalletPC As UShort = &H310AUS
    ''' <summary>
    ''' The words run high word first, and the last word &amp;H04D2 is 1234, the reference number.
    ''' </summary>
    Private Shared ReadOnly PalletWords() As UShort = {&H0US, &H25US, &H283CUS, &H50FDUS, &H2640US, &H4D2US}
    ' The same tag with DOY 0, below its range.
    Private Shared ReadOnly DOYZeroWords() As UShort = {&H0US, &H25US, &H283CUS, &H50FDUS, &H2000US, &H4D2US}

    Private Shared Function NewPalletTag() As NAPEXTag96
        Return New NAPEXTag96(NAPEXTag96.FilterValues.Pallet, 1, 10, 20, 30, 40, 2025, 100, 1234)
    End Function

    ''' <summary>
    ''' UniqueData is the URI's last seven fields, without the filter value and TagType that come
    ''' before them.
    ''' </summary>
    Private Shared Sub AssertPalletFields(ByVal tag As NAPEXTag96)
        Assert.NotNull(tag)
        Assert.Equal(NAPEXTag96.FilterValues.Pallet, tag.FilterValue)
        Assert.Equal(1S, tag.TagType)
        Assert.Equal("10.20.30.40.2025.100.1234", tag.UniqueData)
        Assert.Equal(PalletUri, tag.ToString())
    End Sub

    ''' <summary>A tag read from words, as a reader's data gives them, without the factory's checks.</summary>
    Private Class WordsTag
        Inherits NAPEXTag96
        ''' <summary>
        ''' Calling the protected constructor directly builds tags that the factory's Create would
        ''' refuse with Nothing, such as DOYZeroWords.
        ''' </summary>
        Public Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
            MyBase.New(Gen2PC, EPCData)
        End Sub
    End Class

    ''' <summary>Another NApex tag type, on AFI &amp;H0B, that the same hex reader decodes.</summary>
    Private Class OtherTag
        Inherits NApex.NApexTag
        ''' <summary>
        ''' OtherTag declares 96 bits like ElnoNo-96, so only the AFI in the PC word tells the two
        ''' types apart.
        ''' </summary>
        Public Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
            MyBase.New(96, Gen2PC, EPCData)
        End Sub
        Protected Overrides ReadOnly Property _EncodingScheme As String
            Get
                Return "Other-96"
            End Get
        End Property
        Protected Overrides ReadOnly Property _UriTagType As String
            Get
                Return "other-96"
            End Get
        End Property
        Public Overrides Function GetEncodingString() As String
            Return "0"
        End Function
    End Class

    Private Class OtherTagFactory
        Inherits NonEPCTagSubFactory
        Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
            ' NAPEXTag96Factory refuses &HB (see FilterValueMapsToAFIAndPC), so a tag on &H0B
            ' falls through to this factory.
            Return AFI = &HB
        End Function
        Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
            Return False
        End Function
        Public Overrides Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
            Return New OtherTag(Gen2PC, EPCData)
        End Function
        Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
            Return New OtherTag(Gen2PC, EPCData)
        End Function
        Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub BuildsTagFromItsFields()
        Dim tag As NAPEXTag96 = NewPalletTag()
        Assert.Equal(PalletPC, tag.ProtocolControl)
        Assert.Equal(PalletWords, tag.GetEPCData())
        Assert.Equal("102003004020251000001234", tag.UniqueID)
        ' Unpadded, CompanyCode 1 with Location 11 and CompanyCode 11 with Location 1 would both
        ' start "111"; the IDs must differ, so each field keeps its own digits.
        Assert.NotEqual(New NAPEXTag96(NAPEXTag96.FilterValues.Pallet, 1, 1, 11, 30, 40, 2025, 100, 1234).UniqueID,
                        New NAPEXTag96(NAPEXTag96.FilterValues.Pallet, 1, 11, 1, 30, 40, 2025, 100, 1234).UniqueID)
        Assert.Equal("10.20.30.40.2025.100.1234", tag.GetDisplayString())
        ' CompanyCode 64 is out of range, and the constructor throws rather than storing it.
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New NAPEXTag96(NAPEXTag96.FilterValues.Pallet, 1, 64, 20, 30, 40, 2025, 100, 1234))
        ' Above MaxRefNbrValue, all that the field's 20 bits hold.
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New NAPEXTag96(NAPEXTag96.FilterValues.Pallet, 1, 10, 20, 30, 40, 2025, 100, 1048576))
    End Sub

    <Fact>
    Public Sub ConvertsReaderDataToTag()
        NAPEXTag96Factory.Register()
        ' Reader data comes either as one array with the PC word first, or as the PC and the words
        ' apart; both must give the fixture.
        AssertPalletFields(NAPEXTag96.TryConvertTagDataTo_NAPEXTag96(New UShort() {PalletPC}.Concat(PalletWords).ToArray()))
        AssertPalletFields(NAPEXTag96.TryConvertTagDataTo_NAPEXTag96(PalletPC, PalletWords))
        ' The converter gives Nothing, not an exception, for words without the leading PC word,
        ' for Nothing, and for five words where the PC declares six.
        Assert.Null(NAPEXTag96.TryConvertTagDataTo_NAPEXTag96(PalletWords))
        Assert.Null(NAPEXTag96.TryConvertTagDataTo_NAPEXTag96(Nothing))
        Assert.Null(NAPEXTag96.TryConvertTagDataTo_NAPEXTag96(PalletPC, PalletWords.Take(5).ToArray()))
        Assert.Null(NAPEXTag96.TryConvertTagDataTo_NAPEXTag96(PalletPC, Nothing))
    End Sub

    <Fact>
    Public Sub ConvertsHexToTag()
        NAPEXTag96Factory.Register()
        ' In the stub's shared list each new OtherTagFactory is a separate entry, so it stays
        ' registered for later tests in the same run.
        NonEPCTagFactory.Register(New OtherTagFactory())
        ' Lower-case hex is accepted, and &H310A asks for six words, which is 24 hex digits after
        ' the dot.
        AssertPalletFields(NAPEXTag96.TryConvertTagHexTo_NAPEXTag96("310a.00000025283c50fd264004d2"))
        Assert.Null(NAPEXTag96.TryConvertTagHexTo_NAPEXTag96(""))
        ' Another type's tag, on AFI &H0B.
        Assert.Null(NAPEXTag96.TryConvertTagHexTo_NAPEXTag96("310B.00000025283C50FD264004D2"))
        ' Here word 4 is &H2000 instead of &H2640, so the 100 << 4 = &H640 bits of DOY are
        ' cleared; DOY 0 is out of range and gives Nothing.
        Assert.Null(NAPEXTag96.TryConvertTagHexTo_NAPEXTag96("310A.00000025283C50FD200004D2"))
    End Sub

    <Fact>
    Public Sub ConvertsRawUriToTag()
        NAPEXTag96Factory.Register()
        ' 96 bits give 6 words, and the x0A part sets the toggle and AFI &H0A, so the rebuilt PC
        ' is 6 << 11 Or &H100 Or &H0A = &H310A.
        AssertPalletFields(NAPEXTag96.TryConvertRawURIto_NAPEXTag96("urn:epc:raw:96.x0A.x00000025283C50FD264004D2"))
        ' Without the AFI part the toggle bit stays clear, so the PC is &H3000, which the hex
        ' reader refuses.
        Assert.Null(NAPEXTag96.TryConvertRawURIto_NAPEXTag96("urn:epc:raw:96.x00000025283C50FD264004D2"))
        Assert.Null(NAPEXTag96.TryConvertRawURIto_NAPEXTag96(""))
    End Sub

    <Fact>
    Public Sub FilterValueMapsToAFIAndPC()
        ' Pallet, written as 2 in the URI, sits on AFI &H0A; &H3109 differs only in the AFI and
        ' maps to Grouping.
        Assert.Equal(CByte(&HA), NAPEXTag96.FilterValueToAFI(NAPEXTag96.FilterValues.Pallet))
        Assert.Equal(NAPEXTag96.FilterValues.Pallet, NAPEXTag96.AFIToFilterValue(&HA))
        Assert.Equal(PalletPC, NAPEXTag96.FilterValueToGen2PC(NAPEXTag96.FilterValues.Pallet))
        Assert.Equal(NAPEXTag96.FilterValues.Grouping, NAPEXTag96.Gen2PCToFilterValue(&H3109US))
        Assert.True(NAPEXTag96.IsValidGen2PC(PalletPC))
        ' &H410A >> 11 = 8 words, not 6; &H300A has the right length but its toggle bit 8 is
        ' clear.
        Assert.False(NAPEXTag96.IsValidGen2PC(&H410AUS))
        Assert.False(NAPEXTag96.IsValidGen2PC(&H300AUS))
        Dim factory As NAPEXTag96Factory = NAPEXTag96Factory.Instance
        Assert.True(factory.IsValidAFI(8))
        Assert.False(factory.IsValidAFI(11))
        AssertPalletFields(CType(factory.Create(PalletPC, PalletWords), NAPEXTag96))
        ' Create refuses by returning Nothing, both for a wrong PC and for an out-of-range field.
        Assert.Null(factory.Create(&H300AUS, PalletWords))
        Assert.Null(factory.Create(PalletPC, DOYZeroWords))
        ' Setting a value outside the FilterValues enum throws instead of changing the tag.
        Assert.Throws(Of EPCFieldOutOfRangeException)(Sub() NewPalletTag().FilterValue = CType(8, NAPEXTag96.FilterValues))
        ' xUnit's Assert.Throws matches the exact type, so here the constructor must throw a plain
        ' ArgumentException for AFI &H0B, not a type derived from it.
        Assert.Throws(Of ArgumentException)(Function() New WordsTag(&H310BUS, PalletWords))
    End Sub

    <Fact>
    Public Sub ComparesTagsByEPCMemory()
        Dim tag As NAPEXTag96 = NewPalletTag()
        Dim same As NAPEXTag96 = NewPalletTag()
        ' This tag differs only in the reference number, so only the last word differs (&H04D2
        ' against &H04D3), and the word-by-word comparison puts it after.
        Dim later As New NAPEXTag96(NAPEXTag96.FilterValues.Pallet, 1, 10, 20, 30, 40, 2025, 100, 1235)
        Assert.Equal(0, tag.CompareTo(same))
        Assert.True(tag.Equals(same))
        Assert.True(tag.CompareTo(later) < 0)
        Assert.True(NAPEXTag96.Compare(later, tag) > 0)
        Assert.False(tag.Equals(later))
        ' An argument that is not a tag gives a positive result, the same sign Compare gives a tag
        ' against Nothing.
        Assert.True(tag.CompareTo(CObj("not a tag")) > 0)
    End Sub

    <Fact>
    Public Sub ValidatesFieldRanges()
        Dim tag As NAPEXTag96 = NewPalletTag()
        Assert.True(tag.IsValid())
        Assert.True(tag.isTagValid(tag))
        Dim outOfRange As New WordsTag(PalletPC, DOYZeroWords)
        Assert.False(outOfRange.IsValid())
        ' For the same out-of-range tag, IsValid returns False while isTagValid throws.
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() tag.isTagValid(outOfRange))
    End Sub

    <Fact>
    Public Sub ParsesTheTagsOwnUri()
        Dim tag As NAPEXTag96 = NewPalletTag()
        ' The URN prefix is optional and letter case is ignored, so all three spellings parse to
        ' an equal tag.
        Assert.True(tag.Equals(NAPEXTag96.ParseTagEncodingURI(tag.ToString())))
        Assert.True(tag.Equals(NAPEXTag96.ParseTagEncodingURI("elnono-96:2.1.10.20.30.40.2025.100.1234")))
        Assert.True(tag.Equals(NAPEXTag96.ParseTagEncodingURI("URN:NAPEX:TAG:ELNONO-96:2.1.10.20.30.40.2025.100.1234")))
        Assert.True(NAPEXTag96Factory.Instance.IsValidTagEncoding(PalletUri))
        Assert.True(tag.Equals(CType(NAPEXTag96Factory.Instance.ParseTagEncodingUri(PalletUri), NAPEXTag96)))
    End Sub

    ''' <summary>
    ''' Each case breaks one rule: TagType 16 and DOY 367 are out of range, two cases leave out a
    ''' field, and one names another scheme.
    ''' </summary>
    <Theory>
    <InlineData("urn:napex:tag:elnono-96:2.16.10.20.30.40.2025.100.1234")>
    <InlineData("urn:napex:tag:elnono-96:2.1.10.20.30.40.2025.367.1234")>
    <InlineData("urn:napex:tag:elnono-96:2.1.10.20.30.40.2025.100")>
    <InlineData("elnono-96:2.1.10.20.30.40.2025.1234")>
    <InlineData("urn:napex:tag:username-123:2.1.10.20.30.40.2025.100.1234")>
    Public Sub RefusesUriOutsideThePattern(ByVal uri As String)
        Assert.Throws(Of EPCUriInvalidException)(Function() NAPEXTag96.ParseTagEncodingURI(uri))
        ' The variable starts out holding a real tag, so the test proves that a failed TryParse
        ' sets it back to Nothing.
        Dim tag As NAPEXTag96 = NewPalletTag()
        Assert.False(NAPEXTag96.TryParseTagEncodingURI(uri, tag))
        Assert.Null(tag)
        Assert.False(NAPEXTag96Factory.Instance.IsValidTagEncoding(uri))
    End Sub
End Class
