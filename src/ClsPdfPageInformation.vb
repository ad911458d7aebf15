' Wraps one page dictionary, resolving inheritable entries through the owning page tree node and
' staging edits in memory. Existing Contents and Annots references are loaded lazily into lists
' the first time an edit needs them. New images, their drawing streams and new annotations are
' kept in separate added lists. The Friend Save methods later write the lists back as Contents,
' Annots and Resources entries, and the Add...IndirectReference methods let new objects be
' appended as references before that. Parent must be set before any lookup of an entry the page
' itself lacks.
#Region "ClsPdfPageInformation class (read/write page information)"
Public Class ClsPdfPageInformation

    Inherits clsPdfDictionnary

    ''' <summary>
    ''' Inherited lookups fall through to this node whenever the page's own dictionary lacks a key,
    ''' so it must be assigned before Rotation, Width or SaveImages look up such a key.
    ''' </summary>
    Private _parentPageTree As clsPDFPageTree
    ''' <summary>
    ''' Indirect references to the page's annotations, filled once by ReadAnnotations, extended by
    ''' AddAnnotationIndirectReference and written as Annots by SaveAnnotations.
    ''' </summary>
    Private _currentAnnotations As New List(Of clsPdfBaseObject)
    ''' <summary>
    ''' Indirect references to content streams, filled once by ReadContents, extended by
    ''' AddContentIndirectReference and written as Contents by SaveContents.
    ''' </summary>
    Private _currentContents As New List(Of clsPdfBaseObject)
    Private _addedAnnotations As New List(Of ClsPdfAnnotation)
    ''' <summary>
    ''' These flags keep existing entries from being loaded more than once; without them each edit
    ''' would append the same references again.
    ''' </summary>
    Private _annotationsRead As Boolean = False
    Private _contentsRead As Boolean = False
    ''' <summary>
    ''' Names of images drawn on this page; SaveImages adds an XObject entry for each name still
    ''' found in the document's image collection.
    ''' </summary>
    Private _addedImageNames As New List(Of String)
    Private _addedStreams As New List(Of clsPdfStreamObject)
    Private _pdf As ClsPDF

    Friend Sub New(ByVal dict As Hashtable, ByVal pdf As ClsPDF)
        MyBase.New(dict)
        _pdf = pdf
    End Sub

    'The page’s rotation (a multiple of 90 degrees)
    'Read/write
    Public Property Rotation() As def.PageRotationTypes
        Get
            Dim item As clsPdfBaseObject
            ' Rotate is looked up on the page, then on each ancestor node; if none has it the page
            ' counts as unrotated.
            item = GetInheritedAttribute(def.PDF_ROTATE)
            If Not item Is Nothing Then
                Select Case item.GetLong
                    Case 0 : Return def.PageRotationTypes.Rotation_0
                    Case 90 : Return def.PageRotationTypes.Rotation_90
                    Case 180 : Return def.PageRotationTypes.Rotation_180
                    Case 270 : Return def.PageRotationTypes.Rotation_270
                End Select
            Else
                Return def.PageRotationTypes.Rotation_0
            End If
        End Get
        Set(ByVal Value As def.PageRotationTypes)
            Add(def.PDF_ROTATE, util.CreateNumericObject(Value), True)
            Modified()
        End Set
    End Property

    'Width of the page
    'Read only
    Public ReadOnly Property Width() As Double
        Get
            Dim item As clsPdfBaseObject
            ' MediaBox may be inherited; the width is urx minus llx, so [0 0 612 792] gives 612,
            ' and a page with no MediaBox anywhere reports 0.
            item = GetInheritedAttribute(def.PDF_MEDIABOX)
            If Not item Is Nothing Then
                Dim rect As def.PdfRectangle = item.GetRectangle
                Return rect.urx - rect.llx
            Else
                Return 0
            End If
        End Get
    End Property

    'Used to get the size of default user space units (1/72 inch unit)
    'Read only
    Public ReadOnly Property UserUnit() As Double
        Get
            Dim item As clsPdfBaseObject
            ' Unlike Rotate and MediaBox, only the page's own dictionary is read here, with 1 as
            ' the default.
            item = Me.Item(def.PDF_USERUNIT)
            If Not item Is Nothing Then Return item.GetDouble Else Return 1
        End Get
    End Property

    'Erase page content and annotations
    Public Sub EraseContent()
        ' Loading first sets both read flags, so no later edit re-reads the old entries into the
        ' emptied lists.
        ReadContents()
        ReadAnnotations()
        _currentContents.Clear()
        _currentAnnotations.Clear()
        _addedImageNames.Clear()
        _addedStreams.Clear()
        _addedAnnotations.Clear()
        Remove(def.PDF_CONTENTS)
        Remove(def.PDF_ANNOTS)
        Modified()
    End Sub

    'Add an annotation on a page
    Public Sub AddAnnotation(ByVal annotation As ClsPdfAnnotation)
        ' Existing annotations are loaded first so that they are kept alongside the new one.
        ReadAnnotations()
        _addedAnnotations.Add(annotation)
        Modified()
    End Sub

    'Add an image on a page
    Public Sub AddImage(ByRef newImage As ClsImage, ByVal lowerLeftX As Long, ByVal lowerLeftY As Long, ByVal scaleX As Long, ByVal scaleY As Long)
        ' Existing content references are loaded first so that the page keeps them alongside the
        ' new stream.
        ReadContents()
        'Add the new image to the document
        If _pdf.GetImage(newImage.Name) Is Nothing Then _pdf.Images.Add(newImage)
        ' The name is recorded for this page even when an image of that name was already
        ' registered, in which case the earlier registration is the one SaveImages will reference.
        _addedImageNames.Add(newImage.Name)
        'Prepare the page command
        Dim s As String
        Dim imageHeight, imageWidth As Double
        Dim stream As New clsPdfStreamObject
        ' Scale factors are percentages: scaleY 50 on an image 200 units high gives a height of
        ' 100.
        imageHeight = (scaleY * newImage.Height) / 100
        imageWidth = (scaleX * newImage.Width) / 100
        ' The cm matrix width 0 0 height x y maps the unit square onto the image rectangle, and
        ' q/Q confine it to this drawing; width 150, height 100 at (10, 20) gives " q 150 0 0 100
        ' 10 20 cm /Name Do Q ". CultureUS keeps a dot as decimal separator.
        s = String.Format(" q {1} 0 0 {2} {3} {4} cm /{0} Do Q ", newImage.Name, imageWidth.ToString(def.CultureUS), imageHeight.ToString(def.CultureUS), lowerLeftX, lowerLeftY)
        stream.StreamObject.AddValue(s)
        ' Length is set after the text is added so it matches the stream data.
        stream.SetStreamLength()
        _addedStreams.Add(stream)
        Modified()
    End Sub

    '----------------------------------
    'Friend part
    '----------------------------------

    Friend ReadOnly Property AddedStreams() As List(Of clsPdfStreamObject)
        Get
            Return _addedStreams
        End Get
    End Property

    Friend Property Parent() As clsPDFPageTree
        Get
            Return _parentPageTree
        End Get
        Set(ByVal Value As clsPDFPageTree)
            _parentPageTree = Value
        End Set
    End Property

    Friend ReadOnly Property AddedAnnotations() As List(Of ClsPdfAnnotation)
        Get
            Return _addedAnnotations
        End Get
    End Property

    Friend ReadOnly Property AddedImageNames() As List(Of String)
        Get
            Return _addedImageNames
        End Get
    End Property

    Friend Sub SaveImages()
        'search the resources collection
        Dim image As ClsImage
        Dim buffer As clsPdfBaseObject
        Dim res As clsPdfDictionnary = Nothing
        ' Resources may be inherited and may be an indirect reference; if none is found nothing is
        ' written.
        buffer = GetInheritedAttribute(def.PDF_RESOURCES)
        If Not buffer Is Nothing Then res = util.GetPdfDictionnaryFromDirectOrIndirectReference(buffer, _pdf)
        Dim xObjects As clsPdfDictionnary
        Dim s As String
        If Not res Is Nothing Then
            buffer = res.Item(def.PDF_XOBJECT)
            ' A missing XObject sub-dictionary is started empty so the new images can still be
            ' registered.
            If buffer Is Nothing Then
                xObjects = New clsPdfDictionnary
            Else
                xObjects = util.GetPdfDictionnaryFromDirectOrIndirectReference(buffer, _pdf)
            End If
            For Each s In _addedImageNames
                image = _pdf.GetImage(s)
                ' Each name maps to an indirect reference to the image's stream object; names no
                ' longer in the document are skipped.
                If Not image Is Nothing Then xObjects.Add(s, util.CreateIndirectReferenceObject(image.Stream.StreamObject.ObjectNumber, image.Stream.StreamObject.GenerationNumber), True)
            Next
            'add procset
            Dim procSet As New List(Of clsPdfBaseObject)
            buffer = util.CreateNameObject(def.PDF_PDF)
            procSet.Add(buffer)
            buffer = util.CreateNameObject(def.PDF_IMAGEC)
            procSet.Add(buffer)
            buffer = util.CreateNameObject(def.PDF_TEXT)
            procSet.Add(buffer)
            ' ProcSet is replaced with PDF, ImageC and Text, whatever it held before.
            res.Add(def.PDF_PROCSET, util.CreateArrayObject(procSet), True)
            res.Add(def.PDF_XOBJECT, util.CreateDictionnaryObject(xObjects), True)
            ' Writing Resources onto the page itself gives it its own entry, which takes
            ' precedence over any inherited from a parent node.
            Me.Add(def.PDF_RESOURCES, util.CreateDictionnaryObject(res), True)
        End If
    End Sub

    Friend Sub SaveContents()
        ' Contents is always rewritten as an array, even when the page first held a single
        ' reference.
        Me.Add(def.PDF_CONTENTS, util.CreateArrayObject(_currentContents), True)
    End Sub

    Friend Sub SaveAnnotations()
        Me.Add(def.PDF_ANNOTS, util.CreateArrayObject(_currentAnnotations), True)
    End Sub

    Friend Sub AddContentIndirectReference(ByVal objectNumber As Long, ByVal generationNumber As Long)
        _currentContents.Add(util.CreateIndirectReferenceObject(objectNumber, generationNumber))
    End Sub

    Friend Sub AddAnnotationIndirectReference(ByVal objectNumber As Long, ByVal generationNumber As Long)
        _currentAnnotations.Add(util.CreateIndirectReferenceObject(objectNumber, generationNumber))
    End Sub

    '----------------------------------
    'Private part
    '----------------------------------

    Private Function GetInheritedAttribute(ByVal attribute As String) As clsPdfBaseObject
        Dim item As clsPdfBaseObject
        item = Me.Item(attribute)
        ' The node's lookup checks this same dictionary again before walking up through its
        ' ancestors.
        If item Is Nothing Then item = _parentPageTree.GetInheritedAttribute(attribute)
        Return item
    End Function

    Private Sub ReadContents()
        If _contentsRead Then Exit Sub
        Dim contents As clsPdfBaseObject
        Dim item As clsPdfBaseObject
        Dim array As List(Of clsPdfBaseObject)
        contents = Me.Item(def.PDF_CONTENTS)
        If Not contents Is Nothing Then
            ' Contents may be an array, or an indirect reference to either a stream or an array;
            ' only indirect-reference elements of an array are kept.
            Select Case contents.Type
                Case def.PdfObjectTypes.ArrayObject
                    array = contents.GetArray
                    For Each item In array
                        If item.Type = def.PdfObjectTypes.IndirectReferenceObject Then _currentContents.Add(item)
                    Next

                Case def.PdfObjectTypes.IndirectReferenceObject
                    Dim referencedObject As clsPdfBaseObject
                    referencedObject = _pdf.GetPdfObjectFromIndirectReferenceObject(contents)
                    referencedObject.ParseChildObjects()
                    ' A referenced object whose only child is an array is treated as a list of
                    ' references; anything else, such as a stream, is kept as the single reference
                    ' itself.
                    If referencedObject.ChildsCount = 1 And referencedObject.Child(0).Type = def.PdfObjectTypes.ArrayObject Then
                        array = referencedObject.Child(0).GetArray
                        For Each item In array
                            If item.Type = def.PdfObjectTypes.IndirectReferenceObject Then _currentContents.Add(item)
                        Next
                    Else
                        _currentContents.Add(contents)
                    End If
            End Select
        End If
        _contentsRead = True
    End Sub

    Private Sub ReadAnnotations()
        If _annotationsRead Then Exit Sub
        Dim annotsArray As List(Of clsPdfBaseObject)
        Dim item As clsPdfBaseObject
        Dim annots As clsPdfBaseObject
        annots = Me.Item(def.PDF_ANNOTS)
        If Not annots Is Nothing Then
            ' Annots may be a direct array or a reference to one; direct annotation dictionaries
            ' in it are not kept.
            annotsArray = util.GetPdfArrayFromDirectOrIndirectReference(annots, _pdf)
            If Not annotsArray Is Nothing Then
                For Each item In annotsArray
                    If item.Type = def.PdfObjectTypes.IndirectReferenceObject Then _currentAnnotations.Add(item)
                Next
            End If
        End If
        _annotationsRead = True
    End Sub
End Class
#End Region
