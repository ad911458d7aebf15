''' <summary>
''' Reads the tail structures of a PDF file through a wrapped base reader.
''' ReadBottomCrossReferenceTable scans backward from the end for startxref, jumps to the offset it
''' names and reads xref subsections into a hashtable keyed by object number until the trailer
''' keyword. ReadBottomTrailer scans backward for the last trailer keyword and parses the dictionary
''' after it, while ReadCatalog parses an indirect object at a given offset. Every call moves the
''' shared reader position and orientation; the public methods other than ReadTrailer catch errors
''' and return Nothing or False.
''' </summary>
Class ClsPdfReader

    Private _pdfReader As clsPDFBaseReader
    ''' <summary>
    ''' Offset read after the startxref keyword; it is only stored when the keyword and a number
    ''' were found.
    ''' </summary>
    Private _startXref As Long
    ''' <summary>
    ''' Equals _startXref once the bottom table has been located, so later reads know where the
    ''' newest table sits; 0 before that.
    ''' </summary>
    Private _lastXrefTablePosition As Long


    Public Sub New(ByVal binReader As IO.BinaryReader)
        _pdfReader = New clsPDFBaseReader(binReader)
    End Sub

    Public ReadOnly Property LastXrefTablePosition() As Long
        Get
            Return _lastXrefTablePosition
        End Get
    End Property

    Public ReadOnly Property Reader() As clsPDFBaseReader
        Get
            Return _pdfReader
        End Get
    End Property

    Public Function ReadCatalog(ByVal position As Long) As clsPdfDictionnary
        Dim catalogRef As clsPdfBaseObject
        Dim catalogDictionnary As clsPdfDictionnary = Nothing

        Try
            Reader.ReaderPosition = position
            catalogRef = Reader.GetObject()
            ' Only an indirect object with exactly one child yields a dictionary; any other shape,
            ' or any error, returns Nothing.
            If catalogRef.Type = def.PdfObjectTypes.IndirectObject Then
                catalogRef.ParseChildObjects()
                If catalogRef.ChildsCount = 1 Then
                    catalogDictionnary = catalogRef.Child(0).GetPdfDictionnary
                End If
            End If
        Catch ex As Exception
            catalogDictionnary = Nothing
        End Try

        Return catalogDictionnary
    End Function

    Public Function ReadBottomTrailer() As clsPdfDictionnary
        Dim trailer As clsPdfBaseObject
        Dim trailerDictionnary As clsPdfDictionnary = Nothing
        Dim trailerPosition As Long

        Try
            ' Errors here, including ReadTrailer's check that the object is a dictionary, are
            ' caught and give Nothing.
            trailerPosition = GetTrailerPosition()
            trailer = ReadTrailer(trailerPosition)
            trailerDictionnary = trailer.GetPdfDictionnary
        Catch ex As Exception
            trailerDictionnary = Nothing
        End Try

        Return trailerDictionnary
    End Function


    Public Function ReadBottomCrossReferenceTable(ByRef xrefTable As Hashtable) As Boolean
        Dim flag As Boolean = False

        Try
            _startXref = GetStartXrefPosition()
            If _startXref <> -1 Then
                _lastXrefTablePosition = _startXref
                'Set the position to 1 caracter before the xref position
                _pdfReader.ReaderPosition = _startXref - 1
                flag = ReadCrossReferenceTable(xrefTable)
            End If
        Catch ex As Exception
            flag = False
        End Try

        Return flag
    End Function

    Public Function ReadCrossReferenceTable(ByRef xrefTable As Hashtable) As Boolean
        Dim s As String
        Dim flag As Boolean = False
        Dim previous As Long
        Dim previousPos As Long

        Try
            previous = _pdfReader.ReaderPosition
            s = _pdfReader.GetWord
            ' Any first word other than xref returns False without adding entries.
            If s = def.PDF_XREF Then
                ' Subsections follow each other, each with a "first count" header; after each one
                ' the next word is peeked and the position restored if it is not trailer, so "xref
                ' 0 3 ... 10 2 ..." reads two subsections.
                While _pdfReader.Eof = False
                    Me.ReadCrossReferenceTable(_pdfReader.ReaderPosition, xrefTable)
                    previousPos = _pdfReader.ReaderPosition
                    s = _pdfReader.GetWord
                    If s = def.PDF_TRAILER Then
                        Exit While
                    Else
                        _pdfReader.ReaderPosition = previousPos
                    End If
                End While
                ' True is also returned when the end of file is reached without a trailer keyword.
                flag = True
            End If
        Catch ex As Exception
            flag = False
        End Try

        Return flag
    End Function

    Public Function ReadTrailer(ByVal position As Long) As clsPdfBaseObject
        Dim trailer As clsPdfBaseObject
        _pdfReader.ReaderPosition = position
        trailer = _pdfReader.GetObject()
        If trailer.Type <> def.PdfObjectTypes.DictionaryObject Then
            Err.Raise(513, , "Error while reading the trailer")
        End If
        Return trailer
    End Function

    Private Sub ReadCrossReferenceTable(ByVal position As Long, ByRef xrefTable As Hashtable)
        Dim firstNumber As Long
        Dim quantity As Long
        Dim item As clsPdfBaseObject

        ' One character is stepped back here, the same convention ReadBottomCrossReferenceTable
        ' uses before calling the public overload.
        _pdfReader.ReaderPosition = position - 1

        'Get the first object number of this section
        item = _pdfReader.GetObject()
        If item.Type <> def.PdfObjectTypes.NumericObject Then Err.Raise(513, , "Error while reading a cross-reference table")
        firstNumber = item.GetLong

        'Get the number of cross-reference entries
        item = _pdfReader.GetObject()
        If item.Type <> def.PdfObjectTypes.NumericObject Then Err.Raise(513, , "Error while reading a cross-reference table")
        quantity = item.GetLong

        'Get all the cross-reference entries
        ReadCrossReferenceTableEntries(firstNumber, quantity, xrefTable)
    End Sub

    Private Sub ReadCrossReferenceTableEntries(ByVal firstNumber As Long, ByVal quantity As Long, ByRef xrefTable As Hashtable)
        Dim s As String
        Dim item As ClsPdfXref

        ' Each entry is three words: offset, generation and an f or n marker; numbers run on from
        ' the header, so "5 2" gives objects 5 and 6.
        While quantity > 0
            item = New ClsPdfXref

            'Get the object number
            item.ObjectNumber = firstNumber
            firstNumber = firstNumber + 1

            'Get the file position
            s = _pdfReader.GetWord
            ' A non-numeric word makes CType throw, which the public caller turns into False.
            item.Offset = CType(s, Long)

            'Get the generation number
            s = _pdfReader.GetWord
            item.GenerationNumber = CType(s, Long)

            'Get the f or n letter
            s = _pdfReader.GetWord
            Select Case s
                Case Is = def.PDF_FREEOBJECT
                    item.Free = True
                Case Is = def.PDF_USEDOBJECT
                    item.Free = False
                Case Else
                    Err.Raise(513, , "Error while reading a cross-reference table")
            End Select

            ' The first entry read for an object number wins; later ones with the same number
            ' never overwrite it.
            If Not xrefTable.ContainsKey(item.ObjectNumber) Then xrefTable.Add(item.ObjectNumber, item)
            quantity = quantity - 1
        End While
    End Sub

    Private Function GetTrailerPosition() As Long
        Dim s As String = ""
        Dim trailerPosition As Long = -1

        'First we go at the end of the file
        _pdfReader.ReaderPosition = _pdfReader.Length - 1
        _pdfReader.Orientation = def.ReadOrientations.Backward
        Try
            Try
                While s <> def.PDF_TRAILER
                    s = _pdfReader.GetWord()
                    If _pdfReader.ReaderPosition <= 0 Then Exit Try
                End While
                ' Steps forward past the keyword by its length plus 2 so the forward read starts
                ' after it.
                _pdfReader.ReaderPosition += s.Length + 2
                trailerPosition = _pdfReader.ReaderPosition
            Catch ex As Exception
            End Try
        Finally
            ' Forward orientation is restored even on error, since every other read assumes it.
            _pdfReader.Orientation = def.ReadOrientations.Forward
        End Try

        Return trailerPosition
    End Function

    Private Function GetStartXrefPosition() As Long
        Dim s As String = ""
        Dim item As clsPdfBaseObject
        Dim position As Long = -1

        'First we go at the end of the file
        _pdfReader.ReaderPosition = _pdfReader.Length - 1
        _pdfReader.Orientation = def.ReadOrientations.Backward
        Try
            Try
                While s <> def.PDF_STARTXREF
                    s = _pdfReader.GetWord()
                    If _pdfReader.ReaderPosition <= 0 Then Exit Try
                End While
                ' Orientation is switched before parsing the number because GetObject must read
                ' forward.
                _pdfReader.Orientation = def.ReadOrientations.Forward
                _pdfReader.ReaderPosition += s.Length + 2
                item = _pdfReader.GetObject
                ' A non-numeric value after startxref leaves -1, and ReadBottomCrossReferenceTable
                ' then returns False.
                If item.Type = def.PdfObjectTypes.NumericObject Then
                    position = item.GetLong
                End If
            Catch ex As Exception
            End Try
        Finally
            _pdfReader.Orientation = def.ReadOrientations.Forward
        End Try

        Return position
    End Function
End Class
