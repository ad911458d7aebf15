''' <summary>
''' Builds an image XObject whose dictionary entries live in the base dictionnary while the pixel
''' bytes go to a separate stream object. The constructor defaults Subtype to Image,
''' BitsPerComponent to 8 and ColorSpace to DeviceRGB; Width and Height get no default. The
''' Dictionnary property merges the base entries with the stream's own dictionary entries, and
''' StreamObject exposes the bytes added through AddValue.
''' </summary>
Friend Class clsPdfXObject
    Inherits clsPdfDictionnary

    Dim _stream As clsPdfStreamObject

    Public Sub New()
        SubType = def.PDF_IMAGE
        _stream = New clsPdfStreamObject
        BitsPerComponent = 8
        ColorSpace = def.ColorSpaces.DeviceRGB
    End Sub


#Region "Public properties"
    Public ReadOnly Property Dictionnary() As clsPdfDictionnary
        Get
            ' A new dictionary is built on each read, so stream entries added since the last read
            ' are included.
            Dim cloneDictionnary As clsPdfDictionnary = New clsPdfDictionnary(MyBase.HashTable) 'this one contains standard image properties like width, length, sub-type...

            'Add Stream values into clone dictionnary
            For Each cle As String In _stream.Dictionnary.HashTable.Keys
                Dim pdfObj As clsPdfBaseObject = _stream.Dictionnary.Item(cle)
                ' Each stream entry is added after the image entries, using the same True argument
                ' as the setters in this class.
                cloneDictionnary.Add(cle, pdfObj, True)
            Next

            Return cloneDictionnary
        End Get
    End Property

    Public ReadOnly Property StreamObject() As clsPdfStreamObject
        Get
            Return _stream
        End Get
    End Property


    ''' <summary>
    ''' Each setter stores its value under the PDF key with Add(..., True), and each getter reads
    ''' the stored object back through Item.
    ''' </summary>
    Public Property BitsPerComponent() As Long
        Get
            Return Item(def.PDF_BITSPERCOMPONENT).GetLong
        End Get
        Set(ByVal value As Long)
            Add(def.PDF_BITSPERCOMPONENT, CreateNumericObject(value), True)
        End Set
    End Property

    Public Property ColorSpace() As def.ColorSpaces
        Get
            ' Names other than the three device spaces map back to DeviceRGB.
            Return StringToColorSpaceType(Item(def.PDF_COLORSPACE).GetString)
        End Get
        Set(ByVal value As def.ColorSpaces)
            Add(def.PDF_COLORSPACE, CreateNameObject(ColorSpaceTypeToString(value)), True)
        End Set
    End Property

    Public Property Width() As Long
        Get
            Return Item(def.PDF_WIDTH).GetLong
        End Get
        Set(ByVal value As Long)
            Add(def.PDF_WIDTH, CreateNumericObject(value), True)
        End Set
    End Property

    Public Property Height() As Long
        Get
            Return Item(def.PDF_HEIGHT).GetLong
        End Get
        Set(ByVal value As Long)
            Add(def.PDF_HEIGHT, CreateNumericObject(value), True)
        End Set
    End Property

    Public Property BoundingBox() As def.PdfRectangle
        Get
            ' Stored as a four-number array built by CreateRectangleObject.
            Return Item(def.PDF_BBOX).GetRectangle
        End Get
        Set(ByVal value As def.PdfRectangle)
            Add(def.PDF_BBOX, CreateRectangleObject(value), True)
        End Set
    End Property

    Public Property FormType() As Long
        Get
            Return Item(def.PDF_FORMTYPE).GetLong
        End Get
        Set(ByVal value As Long)
            Add(def.PDF_FORMTYPE, CreateNumericObject(value), True)
        End Set
    End Property


    ''' <summary>
    ''' Stored as a name object, so it is written as /Image after the Subtype key.
    ''' </summary>
    Public Property SubType() As String
        Get
            Return Item(def.PDF_SUBTYPE).GetString
        End Get
        Set(ByVal value As String)
            Add(def.PDF_SUBTYPE, CreateNameObject(value), True)
        End Set
    End Property

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Calls Add without the True argument that the setters pass.
    ''' </summary>
    Public Sub AddResource(ByVal key As String, ByVal pdfObject As clsPdfBaseObject)
        MyBase.Add(key, pdfObject)
    End Sub

    ''' <summary>
    ''' Bytes go only to the stream object, not to the dictionary.
    ''' </summary>
    Public Sub AddValue(ByVal b As Byte)
        _stream.AddValue(b)
    End Sub
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Enum values outside the three members give an empty name string.
    ''' </summary>
    Private Function ColorSpaceTypeToString(ByVal type As def.ColorSpaces) As String
        Select Case type
            Case def.ColorSpaces.DeviceCMYK
                Return def.PDF_DEVICECMYK
            Case def.ColorSpaces.DeviceGray
                Return def.PDF_DEVICEGRAY
            Case def.ColorSpaces.DeviceRGB
                Return def.PDF_DEVICERGB
            Case Else
                Return ""
        End Select
    End Function

    Private Function StringToColorSpaceType(ByVal type As String) As def.ColorSpaces
        Select Case type
            Case def.PDF_DEVICECMYK
                Return def.ColorSpaces.DeviceCMYK
            Case def.PDF_DEVICEGRAY
                Return def.ColorSpaces.DeviceGray
            Case def.PDF_DEVICERGB
                Return def.ColorSpaces.DeviceRGB
            Case Else
                Return def.ColorSpaces.DeviceRGB
        End Select
    End Function
#End Region

End Class
