#Region "ClsPdfDocumentInformation class (read/write document information dictionary)"
''' <summary>
''' Wraps the document information dictionary. Every public setter stores its value and marks the
''' dictionary modified so the change is written out.
''' </summary>
Public Class ClsPdfDocumentInformation

    Inherits clsPdfDictionnary

    Friend Sub New(ByVal dict As Hashtable)
        MyBase.New(dict)
    End Sub

    ''' <summary>
    ''' Starts with no entries.
    ''' </summary>
    Friend Sub New()
    End Sub

    'The date and time the document was most recently modified, in human-readable form
    'Read only
    Public ReadOnly Property GetModificationDate() As String
        Get
            Return ModificationDate
        End Get
    End Property

    'The date and time the document was most recently modified, in human-readable form
    'Write only
    Public WriteOnly Property SetModificationDate() As Date
        Set(ByVal Value As Date)
            ' The Date is first turned into a PDF date string by util.CreatePdfDate and is kept
            ' only in that string form.
            ModificationDate = util.CreatePdfDate(Value)
            Modified()
        End Set
    End Property

    'The date and time the document was originally created, in human-readable form
    'Read only
    Public ReadOnly Property CreationDate() As String
        Get
            ' Read through GetDate rather than GetString, like ModDate. There is no setter, so the
            ' creation date is never changed here.
            Return GetDate(def.PDF_CREATIONDATE)
        End Get
    End Property

    'The name of the application that produced the document
    'Read/write
    Public Property Producer() As String
        Get
            Return GetString(def.PDF_PRODUCER)
        End Get
        Set(ByVal Value As String)
            ' Stored as a literal string object and flagged as modified. Creator, Keywords,
            ' Subject, Title and Author follow the same pattern.
            Add(def.PDF_PRODUCER, util.CreateLiteralStringObject(Value), True)
            Modified()
        End Set
    End Property

    'The name of the application that created the original document
    'Read/write
    Public Property Creator() As String
        Get
            Return GetString(def.PDF_CREATOR)
        End Get
        Set(ByVal Value As String)
            Add(def.PDF_CREATOR, util.CreateLiteralStringObject(Value), True)
            Modified()
        End Set
    End Property

    'Keywords associated with the document
    'Read/write
    Public Property Keywords() As String
        Get
            Return GetString(def.PDF_KEYWORDS)
        End Get
        Set(ByVal Value As String)
            Add(def.PDF_KEYWORDS, util.CreateLiteralStringObject(Value), True)
            Modified()
        End Set
    End Property

    'The subject of the document
    'Read/write
    Public Property Subject() As String
        Get
            Return GetString(def.PDF_SUBJECT)
        End Get
        Set(ByVal Value As String)
            Add(def.PDF_SUBJECT, util.CreateLiteralStringObject(Value), True)
            Modified()
        End Set
    End Property

    'The document’s title
    'Read/write
    Public Property Title() As String
        Get
            Return GetString(def.PDF_TITLE)
        End Get
        Set(ByVal Value As String)
            Add(def.PDF_TITLE, util.CreateLiteralStringObject(Value), True)
            Modified()
        End Set
    End Property

    'The name of the person who created the document
    'Read/write
    Public Property Author() As String
        Get
            Return GetString(def.PDF_AUTHOR)
        End Get
        Set(ByVal Value As String)
            Add(def.PDF_AUTHOR, util.CreateLiteralStringObject(Value), True)
            Modified()
        End Set
    End Property

    'The date and time the document was most recently modified, in human-readable form
    Friend Property ModificationDate() As String
        Get
            Return GetDate(def.PDF_MODDATE)
        End Get
        Set(ByVal Value As String)
            ' Unlike the public setters this one does not call Modified. SetModificationDate does
            ' that after storing.
            Add(def.PDF_MODDATE, util.CreateLiteralStringObject(Value), True)
        End Set
    End Property
End Class
#End Region
