' Gathers the shared constants for reading and writing PDF: keyword and dictionary-key strings,
' enums for object types, subtypes, filters and color spaces, and a rectangle structure. It also
' holds public flag enums for annotations and user permissions, plus page rotation values.
' Everything is module-level, so the writer, the XObject and util refer to members as def.Name.
Imports System
Imports System.Globalization

Public Module def
#Region "Constants"
    REM =====================================================
    REM file format internal constants
    REM =====================================================
    Friend Const PdfFormatDate As String = "yyyyMMddHHmmss"
    Friend Const ImageName As String = "image"

    ''' <summary>
    ''' Keyword constants hold the bare words; the writer adds the leading slash for names and
    ''' dictionary keys.
    ''' </summary>
    Friend Const PDF_TOKEN As String = "PDF"
    Friend Const PDF_STARTXREF As String = "startxref"
    Friend Const PDF_XREF As String = "xref"
    Friend Const PDF_FALSE As String = "false"
    Friend Const PDF_TRUE As String = "true"
    ''' <summary>
    ''' These are the xref entry type letters: f marks a free entry and n one in use.
    ''' </summary>
    Friend Const PDF_FREEOBJECT As String = "f"
    Friend Const PDF_USEDOBJECT As String = "n"
    Friend Const PDF_TRAILER As String = "trailer"
    Friend Const PDF_REFERENCE As String = "R"
    Friend Const PDF_ROOT As String = "Root"
    Friend Const PDF_OBJ As String = "obj"
    Friend Const PDF_ENDOBJ As String = "endobj"

    'Page tree object
    Friend Const PDF_PAGES As String = "Pages"
    Friend Const PDF_PAGE As String = "Page"
    Friend Const PDF_KIDS As String = "Kids"
    Friend Const PDF_TYPE As String = "Type"

    'Xref table related 
    Friend Const PDF_PREV As String = "Prev"

    'Linearized
    Friend Const PDF_LINEARIZED As String = "Linearized"

    'Encryption 
    Friend Const PDF_ENCRYPT As String = "Encrypt"

    'Page tree attributes
    Friend Const PDF_COUNT As String = "Count"

    'Document information
    Friend Const PDF_TITLE As String = "Title"
    Friend Const PDF_AUTHOR As String = "Author"
    Friend Const PDF_SUBJECT As String = "Subject"
    Friend Const PDF_KEYWORDS As String = "Keywords"
    Friend Const PDF_CREATOR As String = "Creator"
    Friend Const PDF_PRODUCER As String = "Producer"
    Friend Const PDF_CREATIONDATE As String = "CreationDate"
    Friend Const PDF_MODDATE As String = "ModDate"
    Friend Const PDF_TRAPPED As String = "Trapped"

    Friend Const PDF_INFO As String = "Info"

    'Stream

    'Filters 
    Friend Const PDF_STREAM As String = "stream"
    Friend Const PDF_ENDSTREAM As String = "endstream"
    Friend Const PDF_FILTER As String = "Filter"
    Friend Const PDF_P As String = "P"
    ''' <summary>
    ''' This is the prefix of PDF date strings, followed by the 14 digits of PdfFormatDate.
    ''' CreatePdfDate adds it, and PdfDateToString parses only strings that start with it.
    ''' </summary>
    Friend Const PDF_DATE_IDENTIFIER As String = "D:"


    Friend Const PDF_USERUNIT As String = "UserUnit"
    Friend Const PDF_MEDIABOX As String = "MediaBox"

    'Trailer
    Friend Const PDF_SIZE As String = "Size"

    ''' <summary>
    ''' Written last by WriteTrailer.
    ''' </summary>
    Friend Const PDF_EOF As String = "%%EOF"

    'Annotations
    Friend Const PDF_TEXT As String = "Text"
    Friend Const PDF_LINK As String = "Link"
    Friend Const PDF_SUBTYPE As String = "Subtype"
    Friend Const PDF_RECT As String = "Rect"
    Friend Const PDF_ANNOTS As String = "Annots"

    'Page contents
    Friend Const PDF_CONTENTS As String = "Contents"

    'Images
    Friend Const PDF_FORM As String = "Form"
    Friend Const PDF_FORMTYPE As String = "FormType"
    Friend Const PDF_BBOX As String = "BBox"
    Friend Const PDF_RESOURCES As String = "Resources"
    Friend Const PDF_PROCSET As String = "ProcSet"
    Friend Const PDF_IMAGEC As String = "ImageC"
    Friend Const PDF_PDF As String = "PDF"
    Friend Const PDF_LENGTH As String = "Length"

    'Stream filters

    Friend Const PDF_ASCIIHEXDECODE As String = "ASCIIHexDecode"
    Friend Const PDF_ASCII85DECODE As String = "ASCII85Decode"
    Friend Const PDF_LZWDECODE As String = "LZWDecode"
    Friend Const PDF_RUNLENGTHDECODE As String = "RunLengthDecode"
    Friend Const PDF_CCITTFAXDECODE As String = "CCITTFaxDecode"
    Friend Const PDF_JBIG2DECODE As String = "JBIG2Decode"
    Friend Const PDF_DCTDECODE As String = "DCTDecode"
    Friend Const PDF_JPXDECODE As String = "JPXDecode"

    'Images
    Friend Const PDF_XOBJECT As String = "XObject"
    Friend Const PDF_IMAGE As String = "Image"
    Friend Const PDF_WIDTH As String = "Width"
    Friend Const PDF_HEIGHT As String = "Height"
    Friend Const PDF_BITSPERCOMPONENT As String = "BitsPerComponent"
    Friend Const PDF_COLORSPACE As String = "ColorSpace"

    'Color spaces
    Friend Const PDF_DEVICERGB As String = "DeviceRGB"
    Friend Const PDF_DEVICEGRAY As String = "DeviceGray"
    Friend Const PDF_DEVICECMYK As String = "DeviceCMYK"

    Friend Const PDF_F As String = "F"

    'Page rotation
    Friend Const PDF_ROTATE As String = "Rotate"

#End Region

    ''' <summary>
    ''' A fixed en-US culture, whose period decimal separator matches PDF number syntax regardless
    ''' of the machine's settings.
    ''' </summary>
    Friend CultureUS As CultureInfo = New CultureInfo("en-US")
    ''' <summary>
    ''' A module-level field, so one counter is shared across the whole process.
    ''' </summary>
    Friend ImageCount As Integer = 0

#Region "Friend enumerators"

    ''' <summary>
    ''' Filled by CreateRectangle and written by CreateRectangleObject as a four-number array in
    ''' field order llx, lly, urx, ury.
    ''' </summary>
    Friend Structure PdfRectangle
        Public llx As Double
        Public lly As Double
        Public urx As Double
        Public ury As Double
    End Structure

    ''' <summary>
    ''' clsPdfXObject converts these members to the DeviceGray, DeviceRGB and DeviceCMYK names and
    ''' back.
    ''' </summary>
    Friend Enum ColorSpaces
        DeviceGray = 0
        DeviceRGB = 1
        DeviceCMYK = 2
    End Enum

    ''' <summary>
    ''' There is one member per filter name constant above, plus NoFilter, which has no matching
    ''' name constant.
    ''' </summary>
    Friend Enum PdfFilters
        ASCIIHexDecode = 0
        ASCII85Decode = 1
        LZWDecode = 2
        RunLengthDecode = 3
        CCITTFAXDecode = 4
        JBIG2Decode = 5
        DCTDecode = 6
        JPXDecode = 7
        NoFilter = 8
    End Enum

    Friend Enum ReaderTypes
        FileReaderType = 0
        BufferReaderType = 1
    End Enum

    Friend Enum ReadOrientations
        Forward = 0
        Backward = 1
    End Enum

    ''' <summary>
    ''' ClsPdfWriter writes the Boolean, Numeric, String, Name, Array, Dictionary, Stream and
    ''' IndirectReference kinds; the other kinds produce no output there.
    ''' </summary>
    Friend Enum PdfObjectTypes
        UnknownObject = 0
        BooleanObject = 1
        NumericObject = 2
        StringObject = 3
        NameObject = 4
        ArrayObject = 5
        DictionaryObject = 6
        StreamObject = 7
        NullObject = 8
        IndirectObject = 9
        IndirectReferenceObject = 10
        CommentObject = 11
    End Enum

    ''' <summary>
    ''' String objects use the literal or hexadecimal subtype and booleans the true or false
    ''' subtype; the other kinds built in util use NoSubType.
    ''' </summary>
    Friend Enum PdfObjectSubTypes
        NoSubType = 0
        LiteralStringObject = 1
        HexadecimalStringObject = 2
        StreamExtentObject = 3
        TrueObject = 4
        FalseObject = 5
    End Enum
#End Region

#Region "Public enumerators"

    ''' <summary>
    ''' Values are powers of two, so members combine with Or; e.g. Print Or Locked is 4 + 128 = 132.
    ''' </summary>
    <Flags()> _
    Public Enum AnnotationFlags As Integer
        Hidden = 2
        Print = 4
        NoZoom = 8
        NoRotate = 16
        NoView = 32
        ReadOnlyFlag = 64
        Locked = 128
        ToggleNoView = 256
        LockedContents = 512
    End Enum

    Public Enum AnnotationTypes
        Text = 0
    End Enum

    ''' <summary>
    ''' Bit values for the PDF permission P entry; e.g. CanPrint Or CanFillForm is 4 + 256 = 260.
    ''' The reserved members occupy the values 1, 2, 64 and 128.
    ''' </summary>
    <Flags()> _
    Public Enum UserAccess As Integer
        Reserved1 = 1
        Reserved2 = 2
        CanPrint = 4
        CanModifyContent = 8
        CanExtractTextAndGraphic = 16
        CanTextAnnotation = 32
        Reserved3 = 64
        Reserved4 = 128
        CanFillForm = 256
        CanExtractTextAndGraphicForDisabilities = 512
        CanAssembleDocument = 1024
        CanPrintHighQuality = 2048
    End Enum

    ''' <summary>
    ''' Each member's value is the angle in degrees, so a cast to Integer gives the number directly.
    ''' </summary>
    Public Enum PageRotationTypes
        Rotation_0 = 0
        Rotation_90 = 90
        Rotation_180 = 180
        Rotation_270 = 270
    End Enum


#End Region

End Module
