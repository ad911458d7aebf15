''' <summary>
''' A stream dictionary paired with its raw stream body.
''' </summary>
Friend Class clsPdfStreamObject

    Private _dictionnary As New clsPdfDictionnary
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
            Dim item As clsPdfBaseObject
            item = _dictionnary.Item("Filter")
            ' Throws when there is no Filter entry. Any name not listed below reads as NoFilter.
            Return StringToFilterType(item.GetString)
        End Get
        Set(ByVal Value As def.PdfFilters)
            Dim s As String
            ' NoFilter and unlisted values map to an empty name, which removes the Filter entry.
            s = FilterTypeToString(Value)
            If s = "" Then
                _dictionnary.Remove("Filter")
            Else
                _dictionnary.Add("Filter", util.CreateNameObject(s), True)
            End If
        End Set
    End Property

    Public Sub SetStreamLength()
        ' Counts only the bytes present at call time, so call it after the last AddValue.
        _dictionnary.Add("Length", util.CreateNumericObject(_streamObject.Value.Length), True)
    End Sub

    Public Sub AddValue(ByVal b As Byte)
        _streamObject.AddValue(b)
    End Sub

    '************************************
    'Private part
    '************************************

    Private Function FilterTypeToString(ByVal type As def.PdfFilters) As String
        Select Case type
            Case def.PdfFilters.ASCII85Decode : Return "ASCII85Decode"
            Case def.PdfFilters.ASCIIHexDecode : Return "ASCIIHexDecode"
            Case def.PdfFilters.CCITTFAXDecode : Return "CCITTFaxDecode"
            Case def.PdfFilters.DCTDecode : Return "DCTDecode"
            Case def.PdfFilters.JBIG2Decode : Return "JBIG2Decode"
            Case def.PdfFilters.JPXDecode : Return "JPXDecode"
            Case def.PdfFilters.LZWDecode : Return "LZWDecode"
            Case def.PdfFilters.RunLengthDecode : Return "RunLengthDecode"
            Case Else : Return ""
        End Select
    End Function

    Private Function StringToFilterType(ByVal type As String) As def.PdfFilters
        Select Case type
            Case "ASCII85Decode" : Return def.PdfFilters.ASCII85Decode
            Case "ASCIIHexDecode" : Return def.PdfFilters.ASCIIHexDecode
            Case "CCITTFaxDecode" : Return def.PdfFilters.CCITTFAXDecode
            Case "DCTDecode" : Return def.PdfFilters.DCTDecode
            Case "JBIG2Decode" : Return def.PdfFilters.JBIG2Decode
            Case "JPXDecode" : Return def.PdfFilters.JPXDecode
            Case "LZWDecode" : Return def.PdfFilters.LZWDecode
            Case "RunLengthDecode" : Return def.PdfFilters.RunLengthDecode
            Case Else : Return def.PdfFilters.NoFilter
        End Select
    End Function
End Class
