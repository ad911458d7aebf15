''' <summary>
''' Image XObject: its own dictionary entries plus a stream holding the pixel bytes. New instances
''' default to Subtype Image, 8 bits per component and DeviceRGB.
''' </summary>
Friend Class clsPdfXObject
    Inherits clsPdfDictionnary

    Dim _stream As clsPdfStreamObject

    Public Sub New()
        SubType = "Image"
        _stream = New clsPdfStreamObject
        BitsPerComponent = 8
        ColorSpace = def.ColorSpaces.DeviceRGB
    End Sub


#Region "Public properties"
    ''' <summary>
    ''' Merges the image entries with the stream's entries (added after them). The result is the
    ''' single dictionary written just before the stream data.
    ''' </summary>
    Public ReadOnly Property Dictionnary() As clsPdfDictionnary
        Get
            Dim cloneDictionnary As clsPdfDictionnary = New clsPdfDictionnary(MyBase.HashTable) 'this one contains standard image properties like width, length, sub-type...

            'Add Stream values into clone dictionnary
            For Each cle As String In _stream.Dictionnary.HashTable.Keys
                Dim pdfObj As clsPdfBaseObject = _stream.Dictionnary.Item(cle)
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


    Public Property BitsPerComponent() As Long
        Get
            Return Item("BitsPerComponent").GetLong
        End Get
        Set(ByVal value As Long)
            Add("BitsPerComponent", CreateNumericObject(value), True)
        End Set
    End Property

    Public Property ColorSpace() As def.ColorSpaces
        Get
            ' Any name other than the three device spaces reads back as DeviceRGB.
            Return StringToColorSpaceType(Item("ColorSpace").GetString)
        End Get
        Set(ByVal value As def.ColorSpaces)
            Dim type As String = ColorSpaceTypeToString(value)
            Add("ColorSpace", CreateNameObject(type), True)
        End Set
    End Property

    Public Property Width() As Long
        Get
            Return Item("Width").GetLong
        End Get
        Set(ByVal value As Long)
            Add("Width", CreateNumericObject(value), True)
        End Set
    End Property

    Public Property Height() As Long
        Get
            Return Item("Height").GetLong
        End Get
        Set(ByVal value As Long)
            Add("Height", CreateNumericObject(value), True)
        End Set
    End Property

    Public Property BoundingBox() As def.PdfRectangle
        Get
            Return Item("BBox").GetRectangle
        End Get
        Set(ByVal value As def.PdfRectangle)
            Add("BBox", CreateRectangleObject(value), True)
        End Set
    End Property

    Public Property FormType() As Long
        Get
            Return Item("FormType").GetLong
        End Get
        Set(ByVal value As Long)
            Add("FormType", CreateNumericObject(value), True)
        End Set
    End Property


    ''' <summary>
    ''' The PDF key is "Subtype" with a lower-case t, unlike the property name.
    ''' </summary>
    Public Property SubType() As String
        Get
            Return Item("Subtype").GetString
        End Get
        Set(ByVal value As String)
            Add("Subtype", CreateNameObject(value), True)
        End Set
    End Property

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Uses the two-argument Add, unlike the property setters, which pass True.
    ''' </summary>
    Public Sub AddResource(ByVal key As String, ByVal pdfObject As clsPdfBaseObject)
        MyBase.Add(key, pdfObject)
    End Sub

    Public Sub AddValue(ByVal b As Byte)
        _stream.AddValue(b)
    End Sub
#End Region

#Region "Private methods"
    Private Function ColorSpaceTypeToString(ByVal type As def.ColorSpaces) As String
        Select Case type
            Case def.ColorSpaces.DeviceCMYK
                Return def.PDF_DEVICECMYK
            Case def.ColorSpaces.DeviceGray
                Return def.PDF_DEVICEGRAY
            Case def.ColorSpaces.DeviceRGB
                Return def.PDF_DEVICERGB
            Case Else
                ' An unlisted value gives an empty name.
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
