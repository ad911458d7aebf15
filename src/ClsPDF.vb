Option Explicit On

Imports System.IO

''' <summary>
''' Cette classe represente un fichier PDF
''' </summary>
''' <remarks></remarks>
Public Class ClsPDF

#Region "Proprietes"
    'le fichier pdf
    Private _pdfFile As FileInfo

    'la version du pdf
    Private _version As String

    'le lecteur de fichers
    Private _binReader As BinaryReader

    'boolean indiquant si le fichier est linearise ou non
    Private _linearized As Boolean

    'le dictionnaire de linearisation
    'nothing si le pdf n'est pas linearise
    Private _linearizedDictionnary As clsPdfDictionnary

    'position de l'objet de linearisation dans le fichier
    Private _linearizedPosition As Long

    'la table des objets presents dans le fichier
    Private _xrefTable As Hashtable = New Hashtable

    'le trailer
    'si le fichier est lineariser, c'est celui indique dans le premier xref
    Private _trailerDictionnary As clsPdfDictionnary

    'the catalog dictionnary
    Private _catalogDictionnary As clsPdfDictionnary

    'the document information
    Private _documentInformation As ClsPdfDocumentInformation

    'le lecteur de pdf
    Private _pdfReader As ClsPdfReader

    'le dictionnaire de chiffrement (Encrypt) si present
    Private _encryptionDictionnary As clsPdfEncryption

    Private _pageTree As clsPDFPageTree
    Private _pageCount As Long

    'next free object number
    Private _nextFreeObjectNumber As Long

    'private pdf writer
    Private _pdfWriter As ClsPdfWriter

    'long integer for the last xref table pointer
    Private _lastXrefTable As Long

    'image list
    Private _images As List(Of ClsImage) = New List(Of ClsImage)

    'positions des noeuds de l'arbre des pages deja lus
    Private _visitedPageNodes As Dictionary(Of Long, Boolean) = New Dictionary(Of Long, Boolean)

#End Region

    ''' <summary>
    ''' Cree un nouveau ClsPDF a partir d'un fichier pdf existant sur le disque
    ''' </summary>
    ''' <param name="fichierPath">chemin du fichier</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal fichierPath As String)

        'on defini le fichier
        _pdfFile = New FileInfo(fichierPath)

        'on ouvre le fichier
        _binReader = New BinaryReader(File.Open(fichierPath, FileMode.Open, FileAccess.Read))

        'on crée le lecteur de pdf
        _pdfReader = New ClsPdfReader(_binReader)

        'on verifie que le fichier est bien un fichier pdf
        If Not IsFilePDF() Then
            Close()
            Err.Raise(513, , "The file is not a PDF")
        End If
        'on verifie si le pdf est lineariser
        _linearized = isPDFLinearized()

        'on initialise le trailer
        _trailerDictionnary = New clsPdfDictionnary

        'on lit toutes les tables de sections croisees a partir du bas (les dernieres d'abord) pour avoir
        'la table de section croisee principale
        If Not _pdfReader.ReadBottomCrossReferenceTable(_xrefTable) Then
            Close()
            Err.Raise(513, , "Error while reading the cross-reference table")
        End If

        'trailer
        AddToTrailer(_pdfReader.ReadTrailer(_pdfReader.Reader.ReaderPosition).GetPdfDictionnary)

        'sauvegarde de la position du dernier pointeur xref pour la mise a jour
        _lastXrefTable = _pdfReader.LastXrefTablePosition

        'on remonte le trailer tant qu'il y a un pointeur vers une table xref precedente
        Dim pos As clsPdfBaseObject
        Dim trailerDict As clsPdfDictionnary
        Dim visitedXrefPositions As New Dictionary(Of Long, Boolean)
        visitedXrefPositions(_lastXrefTable) = True
        pos = _trailerDictionnary.Item(def.PDF_PREV)

        While Not pos Is Nothing
            'une table deja lue termine le parcours
            If visitedXrefPositions.ContainsKey(pos.GetLong) Then
                Exit While
            End If
            visitedXrefPositions(pos.GetLong) = True

            'on lit la table de section croisee precedente
            _pdfReader.Reader.ReaderPosition = pos.GetLong

            _pdfReader.ReadCrossReferenceTable(_xrefTable)
            'on lit le trailer
            trailerDict = _pdfReader.ReadTrailer(_pdfReader.Reader.ReaderPosition).GetPdfDictionnary
            pos = trailerDict.Item(def.PDF_PREV)

            AddToTrailer(trailerDict)
        End While

        'on lit le dernier numero d'objet libre
        _nextFreeObjectNumber = GetNextFreeObject()

        'on lit le catalogue
        ReadCatalog()

        'on lit toutes les pages
        ReadAllPageTree(_catalogDictionnary.Item(def.PDF_PAGES))

        'on lit le dictionnaire de chiffrement si present
        ReadEncryptionDictionnary()

        'on lit le dictionnaire de propriete du document
        ReadDocumentInformation()

    End Sub

#Region "Proprietes visibles"
    ''' <summary>
    ''' renvoie le fichier PDF
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FileInfo() As FileInfo
        Get
            Return _pdfFile
        End Get
    End Property

    ''' <summary>
    ''' Les informations sur le page
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property PageInformation(ByVal pageNumber As Integer) As ClsPdfPageInformation
        Get
            Return _pageTree.GetPageInformation(pageNumber)
        End Get
    End Property

    ''' <summary>
    ''' Les informations du document
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DocumentInformation() As ClsPdfDocumentInformation
        Get
            Return _documentInformation
        End Get
    End Property

    ''' <summary>
    ''' Renvoie les informations de chiffrement
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EncryptionInformation() As clsPdfEncryption
        Get
            Return _encryptionDictionnary
        End Get
    End Property

    ''' <summary>
    ''' Le fichier pdf est-il chiffre?
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsEncrypt() As Boolean
        Get
            Return _trailerDictionnary.ContainsKey(def.PDF_ENCRYPT)
        End Get
    End Property

    ''' <summary>
    ''' La version du fichier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Version() As String
        Get
            Return _version
        End Get
    End Property

    ''' <summary>
    ''' Renvoie vrai si le fichier est lineariser
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsLinearized() As Boolean
        Get
            Return _linearized
        End Get
    End Property

    ''' <summary>
    ''' Renvoie le nombre de page
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PageCount() As Long
        Get
            Return _pageCount
        End Get
    End Property

    ''' <summary>
    ''' Ferme le PDF
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        If Not _binReader Is Nothing Then
            _binReader.Close()
            _binReader = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sauvegarde le PDF dans un autre fichier
    ''' </summary>
    ''' <param name="filePath"></param>
    ''' <remarks></remarks>
    Public Sub Save(ByVal filePath As String)
        Try
            WritePdfChanges()
            CopyTo(filePath)
        Catch ex As Exception
            Err.Raise(513, , "Error while saving the PDF file")
        End Try
    End Sub

    ''' <summary>
    ''' Sauvegarde le PDF
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Save()
        Try
            WritePdfChanges()
            CopyTo(_pdfFile.FullName)
        Catch ex As Exception
            Err.Raise(513, , "Error while saving the PDF file")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Les images du document
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property Images() As List(Of ClsImage)
        Get
            Return _images
        End Get
    End Property
    ''' <summary>
    ''' Renvoie une image du document
    ''' </summary>
    ''' <param name="imageName">Le nom de l'image</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetImage(ByVal imageName As String) As ClsImage
        Dim img As ClsImage = Nothing
        For Each img In _images
            If img.Name = imageName Then
                Return img
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Renvoie l'objet PDF a partir d'un objet de type indirectObject
    ''' </summary>
    ''' <param name="indirectObject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetPdfObjectFromIndirectReferenceObject(ByVal indirectObject As clsPdfBaseObject) As clsPdfBaseObject

        If indirectObject.Type <> PdfObjectTypes.IndirectReferenceObject Then
            Return Nothing

        End If
        'on cherche la position de l'objet
        _pdfReader.Reader.ReaderPosition = GetPdfObjectPosition(indirectObject)

        Return _pdfReader.Reader.GetObject()
    End Function

    ''' <summary>
    ''' ecrit les modifications apportes avec un writer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WritePdfChanges()

        'on verifie que le pdf n'est pas chiffrer
        If IsEncrypt() Then
            Err.Raise(513, , "The PDF is encrypted, changes are prohibited")
        End If

        'on initialise l'ecrivain pdf
        _pdfWriter = New ClsPdfWriter(_binReader, _nextFreeObjectNumber)

        'on verifie si l'objet document information existe, sinon on le creer
        If _documentInformation Is Nothing Then
            _documentInformation = New ClsPdfDocumentInformation()
        End If
        _documentInformation.SetModificationDate = Now

        'sans objet Info dans le fichier, on lui donne un nouveau numero et le trailer le reference
        If _documentInformation.ObjectNumber = -1 Then
            _documentInformation.ObjectNumber = _pdfWriter.AllocateObjectNumber
            _documentInformation.GenerationNumber = 0
            _trailerDictionnary.Add(def.PDF_INFO, CreateIndirectReferenceObject(_documentInformation.ObjectNumber, 0), True)
        End If

        'on ecrit le document information
        _pdfWriter.Write(_documentInformation)

        'on parcourt toutes les images pour les ecrire
        For Each img As ClsImage In _images
            Dim imgNum As Long = _pdfWriter.AllocateObjectNumber
            _pdfWriter.Write(img, imgNum)
            img.Stream.StreamObject.ObjectNumber = imgNum
            img.Stream.StreamObject.GenerationNumber = 0
        Next

        'on parcourt tous les objets de la pageTree pour voir les objects modifiés et ajoutés
        Dim pageInfo As ClsPdfPageInformation
        'on récupère la liste des pages modifiées
        Dim listPagesModified As List(Of ClsPdfPageInformation)

        listPagesModified = _pageTree.GetPagesModified()

        'on parcourt la liste des pages modifiées
        For Each pageInfo In listPagesModified
            'on traite les annotations ajoutées
            If pageInfo.AddedAnnotations.Count > 0 Then
                'on parcourt les annotations
                For Each annot As ClsPdfAnnotation In pageInfo.AddedAnnotations
                    Dim indObjNum As Long = _pdfWriter.AllocateObjectNumber
                    _pdfWriter.Write(annot, indObjNum)

                    pageInfo.AddAnnotationIndirectReference(indObjNum, 0)
                Next

                'on ecrit la liste des annotations
                pageInfo.SaveAnnotations()
            End If

            'on traite les images
            If pageInfo.AddedImageNames.Count > 0 Then

                'on sauvegarde le dictionnaire des images
                pageInfo.SaveImages()

                'on sauvegarde les streams
                Dim stream As clsPdfStreamObject
                For Each stream In pageInfo.AddedStreams
                    Dim indObjNum As Long = _pdfWriter.AllocateObjectNumber
                    _pdfWriter.Write(stream, indObjNum)

                    pageInfo.AddContentIndirectReference(indObjNum, 0)
                Next

                'on sauvegarde la liste des streams
                pageInfo.SaveContents()

            End If

            'on ecrit la page
            _pdfWriter.Write(pageInfo)
        Next

        'on ecrit la table des classiques des sections croisees et le trailer
        _pdfWriter.WriteXRef()

        _pdfWriter.WriteTrailer(_lastXrefTable, _xrefTable.Count, _trailerDictionnary)

        'on ferme le writer
        _pdfWriter.Close()

        'on ferme le lecteur
        Me.Close()

    End Sub

    ''' <summary>
    ''' copie le fichier temporaire vers un autre fichier
    ''' </summary>
    ''' <param name="filePath"></param>
    ''' <remarks></remarks>
    Private Sub CopyTo(ByVal filePath As String)
        Dim oldFile As New System.IO.FileInfo(_pdfWriter.FileName)

        oldFile.CopyTo(filePath, True)
        Try
            oldFile.Delete()
        Catch ex As Exception
            'on ignore l'erreur à la suppression du fichier
        End Try

        _pdfWriter = Nothing
    End Sub

    ''' <summary>
    ''' Ajoute un dictionnaire au trailer
    ''' </summary>
    ''' <param name="trailerDict"></param>
    ''' <remarks></remarks>
    Private Sub AddToTrailer(ByVal trailerDict As clsPdfDictionnary)

        Dim key As String
        For Each key In trailerDict.HashTable.Keys
            _trailerDictionnary.Add(key, trailerDict.Item(key), False)
        Next
    End Sub

    Private Sub ReadEncryptionDictionnary()
        'on verifie si le pdf est chiffrer
        If IsEncrypt() Then

            Dim obj As clsPdfBaseObject

            'on cherche l'objet Encrypt du trailer
            obj = _trailerDictionnary.Item(def.PDF_ENCRYPT)

            If Not obj Is Nothing Then
                'on lit l'objet
                obj = GetPdfObjectFromIndirectReferenceObject(obj)

                'on parse les enfants de l'objet (les objets indirects sont dans des donjects indirects)
                obj.ParseChildObjects()

                'si l'objet ne possede qu'un seul enfant et que cette object est un dictionnaire
                If obj.ChildsCount = 1 Then
                    'on lit le dictionnaire de chiffrement
                    _encryptionDictionnary = New clsPdfEncryption(obj.Child(0).GetPdfDictionnary.HashTable)
                End If
            End If
        End If
    End Sub

    Private Sub ReadDocumentInformation()
        'on initialise l'objet à nothing
        _documentInformation = Nothing

        Dim obj As clsPdfBaseObject

        'on cherche l'objet Info du trailer
        obj = _trailerDictionnary.Item(def.PDF_INFO)

        'si Info n'est pas nothing
        If Not obj Is Nothing Then
            'on lit l'objet
            obj = GetPdfObjectFromIndirectReferenceObject(obj)

            'on parse les enfants de l'objet (les objets indirects sont dans des donjects indirects)
            obj.ParseChildObjects()

            'si l'objet ne possede qu'un seul enfant et que cette object est un dictionnaire
            If obj.ChildsCount = 1 Then
                'on lit le dictionnaire de documentInformation
                _documentInformation = New ClsPdfDocumentInformation(obj.Child(0).GetPdfDictionnary.HashTable)
                _documentInformation.ObjectNumber = obj.ObjectNumber
                _documentInformation.GenerationNumber = obj.GenerationNumber
            End If
        End If

        'si document information n'est pas reconnu, on le creer
        If _documentInformation Is Nothing Then
            _documentInformation = New ClsPdfDocumentInformation()
        End If
    End Sub

    ''' <summary>
    ''' Renvoie vrai si le fichier est lineariser
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function isPDFLinearized() As Boolean
        Dim linearized As Boolean = False

        _linearizedDictionnary = Nothing

        Try
            'on lit l'objet de linearisation
            '0 0 obj

            'une version pdf peut avoir des commentaires

            Dim obj As clsPdfBaseObject
            obj = _pdfReader.Reader.GetObject()

            'on traite les commentaires
            If obj.Type = PdfObjectTypes.CommentObject Then
                obj = _pdfReader.Reader.GetObject()
            End If

            If obj.Type = PdfObjectTypes.IndirectObject Then
                obj.ParseChildObjects()
                If obj.ChildsCount > 0 AndAlso obj.Child(0).Type = PdfObjectTypes.DictionaryObject Then
                    Dim dict As clsPdfDictionnary

                    dict = obj.Child(0).GetPdfDictionnary
                    'on regarde si une clef Linearized existe
                    If dict.ContainsKey(def.PDF_LINEARIZED) Then
                        _linearizedDictionnary = dict
                        linearized = True
                        'on sauvegarde la position
                        _linearizedPosition = _pdfReader.Reader.ReaderPosition
                    End If
                End If
            End If

        Catch ex As Exception
            linearized = False
            _linearizedDictionnary = Nothing
        End Try

        Return linearized
    End Function

#Region "Gestion du Catalogue"
    ''' <summary>
    ''' Lit toutes les pages
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <remarks></remarks>
    Private Sub ReadAllPageTree(ByVal obj As clsPdfBaseObject)
        Try
            Dim pageNumber As Integer = 0
            _pageTree = New clsPDFPageTree()
            _pageTree.Parent = Nothing
            _pageTree.ObjectNumber = obj.ObjectNumber
            _pageTree.GenerationNumber = obj.GenerationNumber

            _visitedPageNodes.Clear()
            _visitedPageNodes(GetPdfObjectPosition(obj)) = True

            ReadPages(GetPdfObjectFromIndirectReferenceObject(obj), _pageTree, pageNumber)

            _pageCount = _pageTree.PageInformationDictionnary.Item(def.PDF_COUNT).GetLong()
        Catch ex As Exception
            Close()
            Err.Raise(513, , "Error reading pages' definition")
        End Try
    End Sub

    Private Sub ReadPages(ByVal obj As clsPdfBaseObject, ByRef pageTree As clsPDFPageTree, ByRef pageNumber As Integer)

        If obj.Type = PdfObjectTypes.IndirectObject Then
            obj.ParseChildObjects()
            If obj.ChildsCount = 1 Then
                'on initialise le page tree
                pageTree.PageInformationDictionnary = New ClsPdfPageInformation(obj.Child(0).GetPdfDictionnary.HashTable, Me)

                'on cherche le sous-objet Kids
                Dim kidsObject As clsPdfBaseObject
                Dim kids As List(Of clsPdfBaseObject)

                kidsObject = pageTree.PageInformationDictionnary.Item(def.PDF_KIDS)

                kids = kidsObject.GetArray

                ReadPages(kids, pageTree, pageNumber)
            End If
        End If


    End Sub

    Private Sub ReadPages(ByVal pagesList As List(Of clsPdfBaseObject), ByRef pageTree As clsPDFPageTree, ByRef pageNumber As Integer)

        Dim infoPages As clsPDFPageTree
        Dim pageDictionnary As clsPdfDictionnary
        Dim pageObject As clsPdfBaseObject
        Dim typeName As clsPdfBaseObject


        For Each p As clsPdfBaseObject In pagesList

            If p.Type = PdfObjectTypes.IndirectReferenceObject Then

                'un noeud ne peut apparaitre qu'une seule fois dans l'arbre
                Dim nodePosition As Long = GetPdfObjectPosition(p)
                If _visitedPageNodes.ContainsKey(nodePosition) Then
                    Err.Raise(513, , "Error reading pages' definition")
                End If
                _visitedPageNodes(nodePosition) = True

                'on lit l'objet correspondant
                pageObject = GetPdfObjectFromIndirectReferenceObject(p)

                'on parse les objets enfnats
                pageObject.ParseChildObjects()

                'on recupere le dictionnaire principal
                pageDictionnary = pageObject.Child(0).GetPdfDictionnary

                'on recupere le type de page (Pages ou Page)
                typeName = pageDictionnary.Item(def.PDF_TYPE)

                Select Case typeName.GetString
                    Case def.PDF_PAGES 'c'est une page tree

                        infoPages = New clsPDFPageTree()
                        infoPages.ObjectNumber = p.ObjectNumber
                        infoPages.GenerationNumber = p.GenerationNumber
                        pageTree.AddChild(infoPages)

                        'on lit les pages
                        ReadPages(pageObject, infoPages, pageNumber)

                    Case def.PDF_PAGE 'c'est une page leaf
                        infoPages = New clsPDFPageTree()
                        pageTree.AddChild(infoPages)

                        infoPages.PageInformationDictionnary = New ClsPdfPageInformation(pageDictionnary.HashTable, Me)

                        infoPages.PageInformationDictionnary.ObjectNumber = p.ObjectNumber
                        infoPages.PageInformationDictionnary.GenerationNumber = p.GenerationNumber

                        pageNumber += 1
                        infoPages.PageNumber = pageNumber
                End Select


            End If

        Next
    End Sub
    ''' <summary>
    ''' Lit le catalogue
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadCatalog()
        Try
            Dim obj As clsPdfBaseObject
            'on lit le dictionnaire principal
            obj = _trailerDictionnary.Item(def.PDF_ROOT)

            _catalogDictionnary = _pdfReader.ReadCatalog(GetPdfObjectPosition(obj))

            If _catalogDictionnary Is Nothing Then
                Err.Raise(513, , "Error while reading the catalog object")
            End If

        Catch ex As Exception
            Close()
            Err.Raise(513, , "Error while reading the catalog object")
        End Try
    End Sub

#End Region

#Region "ObjectNavigator"

    ''' <summary>
    ''' Renvoie l'objet correspondant a un numero de l'objet
    ''' (attention la differente entre un objet et un objet indirect)
    ''' </summary>
    ''' <param name="objectNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetPdfObjectFromObjectNumber(ByVal objectNumber As Long) As clsPdfBaseObject

        Dim reference As ClsPdfXref
        Dim obj As clsPdfBaseObject = Nothing
        Dim pos As Long

        reference = GetPdfObjectXref(objectNumber)

        If Not reference Is Nothing Then
            pos = reference.Offset
            _pdfReader.Reader.ReaderPosition = pos
            obj = _pdfReader.Reader.GetObject()
        End If


        Return obj
    End Function

    Private Function GetPdfObjectPosition(ByVal obj As clsPdfBaseObject) As Long

        Return GetPdfObjectXref(obj).Offset()
    End Function

    ''' <summary>
    ''' Renvoie la ligne du xref correspondante à l'objet indirect indiqué
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetPdfObjectXref(ByVal obj As clsPdfBaseObject) As ClsPdfXref

        Dim reference As ClsPdfXref

        If obj.Type() <> PdfObjectTypes.IndirectReferenceObject Then
            reference = Nothing
        End If

        reference = GetPdfObjectXref(obj.GetLong())
        Return reference

    End Function

    Private Function GetPdfObjectXref(ByVal objectNumber As Long) As ClsPdfXref

        If _xrefTable.ContainsKey(objectNumber) Then
            Return TryCast(_xrefTable(objectNumber), ClsPdfXref)
        Else
            Return Nothing
        End If

    End Function
#End Region


    Private Function IsFilePDF() As Boolean
        Dim isPDF As Boolean = False

        'le fichier est un PDF si le premier objet est un commentaire de version
        '%PDF-1.7 par ex.
        Dim obj As clsPdfBaseObject

        obj = _pdfReader.Reader.GetObject()

        If obj.Type() = PdfObjectTypes.CommentObject Then
            _version = obj.GetString()
            isPDF = _version.StartsWith(def.PDF_TOKEN)
        End If

        Return isPDF
    End Function

    ''' <summary>
    ''' Renvoie le numero du prochain numero d'objet libre
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetNextFreeObject() As Long
        Dim maxNumber As Long = -1
        Dim key As Long

        For Each key In _xrefTable.Keys
            If key > maxNumber Then
                maxNumber = key
            End If
        Next

        Return maxNumber + 1
    End Function

End Class
