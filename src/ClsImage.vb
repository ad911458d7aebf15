Option Explicit On

Imports System.IO

Public Class ClsImage

    'le nom de l'image
    Private _name As String

    'le XObject
    Private _xObject As clsPdfXObject

    ''' <summary>
    ''' Cree un nouvel objet ClsImage correspondant au fichier indique
    ''' </summary>
    ''' <param name="filePath">chemin du fichier image</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal filePath As String)

        'on initialise le nom de l'image
        _name = GetUniqueImageName()

        'on initialise le xobject
        _xObject = New clsPdfXObject

        ReadImage(filePath)

    End Sub

    ''' <summary>
    ''' Largeur de l'image
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Width() As Long
        Get
            Return _xObject.Width
        End Get
    End Property

    ''' <summary>
    ''' Hauteur de l'image
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Height() As Long
        Get
            Return _xObject.Height
        End Get
    End Property

    ''' <summary>
    ''' Nom unique d'une image
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetUniqueImageName() As String
        ImageCount += 1
        Return "image_" + ImageCount.ToString
    End Function

    ''' <summary>
    ''' Le nom de l'image
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property Name() As String
        Get
            Return _name
        End Get

        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' Le dictionnaire de l'image
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property Dictionnary() As clsPdfDictionnary
        Get
            Return _xObject.Dictionnary
        End Get
    End Property

    ''' <summary>
    ''' Le stream de l'image
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property Stream() As clsPdfStreamObject
        Get
            Return _xObject.StreamObject
        End Get
    End Property

    Private Sub ReadImage(ByVal filePath As String)

        Dim binReader As BinaryReader
        Dim readByte As Byte
        Dim buffer() As Byte

        Dim img As System.Drawing.Image = Nothing
        Try
            img = System.Drawing.Image.FromFile(filePath)
            _xObject.Width = img.Size.Width
            _xObject.Height = img.Size.Height
        Catch ex As Exception
            Err.Raise(513, , "Invalid image file or file does not exist")
        End Try

        'on verifie le type de l'image
        If Not img.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Jpeg) Then
            img.Dispose()
            Err.Raise(513, , "Image format not supported")
        End If

        'on ajoute le filtre dctdecode
        _xObject.StreamObject.Filter = PdfFilters.DCTDecode

        img.Dispose()
        img = Nothing

        binReader = New BinaryReader(File.Open(filePath, FileMode.Open, FileAccess.Read))
        buffer = binReader.ReadBytes(2048)
        While buffer.Length > 0
            For Each readByte In buffer
                _xObject.AddValue(readByte)
            Next

            buffer = binReader.ReadBytes(2048)
        End While

        binReader.Close()
        binReader = Nothing

        'on fixe la longueur du stream
        _xObject.StreamObject.SetStreamLength()
    End Sub


End Class
