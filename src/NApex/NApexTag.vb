Imports NorthernApex.RFID.EPCglobal
Imports NorthernApex.RFID.EPCglobal.TDS
Imports System.Text.RegularExpressions


Namespace NApex

    ''' <summary>
    ''' An Abstract Class representing a NApex Tag.
    ''' </summary>
    ''' <remarks>
    ''' Applications working with NApex tags should use a concrete child 
    ''' class e.g ControllerID.
    ''' </remarks>
    <CLSCompliant(False),
     System.Diagnostics.DebuggerDisplay("{ToString(),nq}")>
    Public MustInherit Class NApexTag
        Inherits NonEPCTag

        ''' <summary>
        ''' For most Northern Apex tags, the Header byte is 0
        ''' </summary>
        Public ReadOnly Property Header() As Byte
            Get
                ' A tag with no words has neither a header nor a sub-header.
                If mEPCData.Length() < 1 Then Throw New Exception("Invalid EPC Data Length")
                ' The header is the high byte of the first word, so a first word of &H0102 gives
                ' &H01. Shifting by 8 leaves 0 to 255, so the value always fits in a Byte.
                Return mEPCData(0) >> 8
            End Get
        End Property
        Public ReadOnly Property SubHeader() As Byte
            Get
                If mEPCData.Length() < 1 Then Throw New Exception("Invalid EPC Data Length")
                ' The sub-header is the low byte of the same first word, so &H0102 gives &H02.
                Return mEPCData(0) And &HFF
            End Get
        End Property

        ''' <summary>
        ''' This matches the namespace segment in UriNApexTagTypePrefix.
        ''' </summary>
        Public Const UrnNApexNamespaceId As String = "napex"

        ''' <summary>
        ''' All Northern Apex Tags share the same Uri TagType prefix.
        ''' </summary>        
        Public Const UriNApexTagTypePrefix As String = "urn:" & UrnNApexNamespaceId & ":tag:"

        ''' <summary>
        ''' Regex pattern for allowed characters in a Northern Apex Uri Tag type.
        ''' </summary>
        Public Const UriNApexTagTypeRegexPattern As String = "[a-z]+-[0-9]+"

        ''' <summary>
        ''' The body must hold at least one character.
        ''' </summary>
        Public Const UriNApexTagBodyRegexPattern As String = ".+"

        ''' <summary>
        ''' Regex pattern for an Northern Apex Uri Tag.
        ''' </summary>
        Public Const UriNApexTagEncodingRegexPattern As String = "^" & UriNApexTagTypePrefix & UriNApexTagTypeRegexPattern & ":" & UriNApexTagBodyRegexPattern & "$"

        ''' <summary>
        ''' This is the full encoding pattern without the "urn:napex:tag:" prefix.
        ''' </summary>
        Public Const UriNApexTagEncodingRegexPatternTagShort As String = "^" & UriNApexTagTypeRegexPattern & ":" & UriNApexTagBodyRegexPattern & "$"

        ''' <summary>
        ''' The Uri Tag Type for this Tag
        ''' </summary>
        ''' <remarks>e.g for a Username serial = "username-123"</remarks>
        Protected MustOverride ReadOnly Property _UriTagType() As String

        Public Overrides ReadOnly Property UriTagPrefix() As String
            Get
                ' Returns Nothing when no tag type is defined. For example, "username-123" gives
                ' "urn:napex:tag:username-123:", and the trailing colon separates the body.
                Return If(_UriTagType Is Nothing, Nothing, UriNApexTagTypePrefix & _UriTagType & ":")
            End Get
        End Property

        ''' <summary>
        ''' Base Constructor which does nothing
        ''' </summary>
        ''' <remarks>should only normally be called by the child class default constructor</remarks>
        Protected Sub New()
            MyBase.New()
        End Sub


        ''' <summary>
        ''' Create a new Tag of the given size
        ''' </summary>
        ''' <param name="NumBits">Size of EPC data</param>
        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte)
            'Work out the Protocol Control. We use Gen2 with AFI () and CI of ()
            Dim pc As UInt16 = TDS.Functions.EncodeProtocolControl(TDS.Functions.WordsForNumBits(NumBits), True, AFI)

            'Format the EPCData array pre-packed with header (if any)
            Dim EPCData() As UInt16 = EPCEncoding.CreateEPCDataArray(TDS.Functions.WordsForNumBits(NumBits))

            'Call the main Constructor
            Call InitNApexTag(NumBits, pc, EPCData)
        End Sub

        ''' <summary>
        ''' Constructor for an extended header tag
        ''' </summary>
        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal Header As Byte, ByVal SubHeader As Byte)
            'Work out the Protocol Control. We use Gen2 with AFI () and CI of ()
            Dim pc As UInt16 = TDS.Functions.EncodeProtocolControl(TDS.Functions.WordsForNumBits(NumBits), True, AFI)

            'Format the EPCData array pre-packed with header (if any)
            Dim EPCData() As UInt16 = CreateEPCDataArray(TDS.Functions.WordsForNumBits(NumBits), Header, SubHeader)

            'Call the main Constructor
            Call InitNApexTag(NumBits, pc, EPCData)
        End Sub

        ''' <summary>
        ''' Create a new Tag of the given size from the given array of words.
        ''' </summary>
        ''' <param name="EPCData">EPCData array including a header if required</param>
        ''' <remarks>EPCData array length determines the size of the tag.</remarks>
        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal EPCData() As UInt16)
            'Work out the Protocol Control. We use Gen2 with AFI () and CI of ()
            Dim pc As UInt16 = TDS.Functions.EncodeProtocolControl(TDS.Functions.WordsForNumBits(NumBits), True, AFI)

            'Call the main Constructor
            Call InitNApexTag(NumBits, pc, EPCData)
        End Sub

        ''' <summary>
        ''' The protocol control word is taken as given here, not worked out from the size and AFI.
        ''' </summary>
        Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            Call InitNApexTag(NumBits, Gen2PC, EPCData)
        End Sub

        Protected Sub InitNApexTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)

            MyBase.InitNonEPCTag(NumBits, Gen2PC, EPCData)

        End Sub

        Protected Sub InitNApexTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByVal ExpectedHeaderByte As Byte, ByVal ExpectedSubHeaderByte As Byte)

            ' The base initialisation runs before the header check, so a mismatched header throws
            ' only after the base has accepted the data.
            Call InitNApexTag(NumBits, Gen2PC, EPCData)

            'Does the tag has the expected Header and Subheader?
            Dim headerByte As Byte = EPCData(0) >> 8
            ' X2 pads to two hex digits, so a header of 1 shows as 01.
            If headerByte <> ExpectedHeaderByte Then Throw New ArgumentException(String.Format("Invalid Header Byte ({0:X2}) in EPC Data. Expecting {1:X2}", headerByte, ExpectedHeaderByte), "EPCData")

            Dim subHeaderByte As Byte = EPCData(0) And &HFF
            If subHeaderByte <> ExpectedSubHeaderByte Then Throw New ArgumentException(String.Format("Invalid Sub-Header Byte ({0:X2}) in EPC Data. Expecting {1:X2}", subHeaderByte, ExpectedSubHeaderByte), "EPCData")

        End Sub

        ''' <summary>
        ''' NumWords must be at least 1, because zero gives an empty array and the write to element
        ''' 0 then throws. Shadows hides every inherited member of this name.
        ''' </summary>
        Protected Shared Shadows Function CreateEPCDataArray(ByVal NumWords As Integer, ByVal Header As Byte, ByVal SubHeader As Byte) As UInt16()

            'Format the EPCData array pre-packed with header (if any)
            Dim EPCData(NumWords - 1) As UInt16
            ' Widening to UInt16 before the shift matters: VB masks a Byte shift count to 3 bits,
            ' so shifting a Byte by 8 would shift by 0. For example, header &H01 and sub-header
            ' &H02 give the word &H0102, and every later word stays 0.
            EPCData(0) = CUShort(Header) << 8 Or SubHeader

            'Return the result
            Return EPCData
        End Function
    End Class

End Namespace
