''' <summary>
''' Holds one cross-reference table entry: the object number, its byte offset in the file, its
''' generation number and whether the entry is free. The properties are plain field accessors with
''' no checks, so any value is accepted.
''' </summary>
Friend Class ClsPdfXref
    Private _objectNumber As Long
    Private _offset As Long
    Private _generationNumber As Long
    ''' <summary>
    ''' True corresponds to an f entry in an xref table and False to an n entry.
    ''' </summary>
    Private _free As Boolean

    Public Property ObjectNumber() As Long
        Get
            Return _objectNumber
        End Get
        Set(ByVal Value As Long)
            _objectNumber = Value
        End Set
    End Property

    Public Property Free() As Boolean
        Get
            Return _free
        End Get
        Set(ByVal Value As Boolean)
            _free = Value
        End Set
    End Property

    Public Property GenerationNumber() As Long
        Get
            Return _generationNumber
        End Get
        Set(ByVal Value As Long)
            _generationNumber = Value
        End Set
    End Property

    Public Property Offset() As Long
        Get
            Return _offset
        End Get
        Set(ByVal Value As Long)
            _offset = Value
        End Set
    End Property
End Class
