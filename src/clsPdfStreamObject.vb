''' <summary>
''' A stream dictionary paired with its raw stream body.
''' </summary>
Friend Class clsPdfStreamObject

    ''' <summary>
    ''' Holds the stream's dictionary entries; the Filter property and SetStreamLength write their
    ''' entries here, and callers reach it through the Dictionnary property.
    ''' </summary>
    Private _dictionnary As New clsPdfDictionnary
    ''' <summary>
    ''' Raw body of the stream, filled one byte at a time by AddValue; the byte count of its Value
    ''' becomes the Length entry.
    ''' </summary>
    Private _streamObject As clsPdfBaseObject = util.CreateStreamObject()

    Public Sub New()

    End Sub

    Public ReadOnly Property Dictionnary() As clsPdfDictionnary
        Get
            Return _dictionnary
        End Get
    End Property

    Public ReadOnly Property StreamObject() As clsPdfBaseObject
        Get
            Return _streamObject
        End Get
    End Property

    Public Property Filter() As def.PdfFilters
        Get
            ' Throws when there is no Filter entry. Any name not listed below reads as NoFilter.
            Return StringToFilterType(_dictionnary.Item(def.PDF_FILTER).GetString)
        End Get
        Set(ByVal Value As def.PdfFilters)
            Dim s As String
            ' NoFilter and unlisted values map to an empty name, which removes the Filter entry.
            s = FilterTypeToString(Value)
            ' An empty name comes back for NoFilter or any value the switch does not list, so
            ' setting NoFilter removes the entry.
            If s = "" Then
                _dictionnary.Remove(def.PDF_FILTER)
            Else
                _dictionnary.Add(def.PDF_FILTER, util.CreateNameObject(s), True)
            End If
        End Set
    End Property

    Public Sub SetStreamLength()
        ' Counts only the bytes present at call time, so call it after the last AddValue.
        _dictionnary.Add(def.PDF_LENGTH, util.CreateNumericObject(_streamObject.Value.Length), True)
    End Sub

    ''' <summary>
    ''' Appending does not update Length, so SetStreamLength must run separately once the body is
    ''' complete.
    ''' </summary>
    Public Sub AddValue(ByVal b As Byte)
        _streamObject.AddValue(b)
    End Sub

    '************************************
    'Private part
    '************************************

    Private Function FilterTypeToString(ByVal type As def.PdfFilters) As String
        ' Each case here uses the same constant as the matching case in StringToFilterType, so a
        ' filter set through the property reads back as the same value; a new filter has to be
        ' added to both functions.
        Select Case type
            Case def.PdfFilters.ASCII85Decode : Return def.PDF_ASCII85DECODE
            Case def.PdfFilters.ASCIIHexDecode : Return def.PDF_ASCIIHEXDECODE
            Case def.PdfFilters.CCITTFAXDecode : Return def.PDF_CCITTFAXDECODE
            Case def.PdfFilters.DCTDecode : Return def.PDF_DCTDECODE
            Case def.PdfFilters.JBIG2Decode : Return def.PDF_JBIG2DECODE
            Case def.PdfFilters.JPXDecode : Return def.PDF_JPXDECODE
            Case def.PdfFilters.LZWDecode : Return def.PDF_LZWDECODE
            Case def.PdfFilters.RunLengthDecode : Return def.PDF_RUNLENGTHDECODE
            Case Else : Return ""
        End Select
    End Function

    Private Function StringToFilterType(ByVal type As String) As def.PdfFilters
        ' Only the eight names below are recognized, matched against the exact constant strings.
        Select Case type
            Case def.PDF_ASCII85DECODE : Return def.PdfFilters.ASCII85Decode
            Case def.PDF_ASCIIHEXDECODE : Return def.PdfFilters.ASCIIHexDecode
            Case def.PDF_CCITTFAXDECODE : Return def.PdfFilters.CCITTFAXDecode
            Case def.PDF_DCTDECODE : Return def.PdfFilters.DCTDecode
            Case def.PDF_JBIG2DECODE : Return def.PdfFilters.JBIG2Decode
            Case def.PDF_JPXDECODE : Return def.PdfFilters.JPXDecode
            Case def.PDF_LZWDECODE : Return def.PdfFilters.LZWDecode
            Case def.PDF_RUNLENGTHDECODE : Return def.PdfFilters.RunLengthDecode
            Case Else : Return def.PdfFilters.NoFilter
        End Select
    End Function
End Class
