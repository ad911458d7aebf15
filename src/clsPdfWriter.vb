' Appends new PDF objects to a copy of an existing PDF, building an incremental update in a
' temporary file. The constructor copies every byte of the source stream first, so each object
' written afterwards lands at the end, and its recorded offset is an absolute position in the
' finished file. Each public Write overload frames one indirect object between
' BeginWriteIndirectObject and EndWriteIndirectObject, which records it in _objectsWritten.
' WriteXRef then builds a cross-reference section from that list, and WriteTrailer must follow it,
' because startxref reuses the position WriteXRef saved.
Imports System
Imports System.IO
Imports System.Collections.Generic

Friend Class ClsPdfWriter
    Private _tmpFileName As String
    Private _binWriter As BinaryWriter

    Private _nextFreeObjectNumber As Long       'This is the next free object number after a read (after the last object number of the PDFs we read)
    Private _objectAllocatedCount As Long       'This the number of object allocated by the user (the first one will be _nextFreeObjectNumber)
    ''' <summary>
    ''' Holds every indirect object framed by EndWriteIndirectObject, with its start offset and
    ''' numbers; WriteXRef sorts this list and turns it into xref entries.
    ''' </summary>
    Private _objectsWritten As List(Of clsPdfBaseObject) = New List(Of clsPdfBaseObject)
    ''' <summary>
    ''' Offset of the xref keyword. Only WriteXRef sets it, and only when at least one object was
    ''' written; WriteTrailer emits it after startxref, so it stays 0 if nothing was written.
    ''' </summary>
    Private _updateXrefPosition As Long

    Private _documentInfo As ClsPdfDocumentInformation

    Sub New(ByVal binReader As BinaryReader, ByVal nextFreeObject As Long)
        'Create temp file
        _tmpFileName = System.IO.Path.GetTempFileName
        ' GetTempFileName has already created an empty file, so Append simply opens it for writing
        ' at its end.
        Dim f As FileStream = New FileStream(_tmpFileName, FileMode.Append, FileAccess.Write)
        _binWriter = New BinaryWriter(f)
        _nextFreeObjectNumber = nextFreeObject
        ' The allocated count starts at zero; WriteTrailer adds it to the original xref count to
        ' get the new Size.
        _objectAllocatedCount = 0

        'Write the header and page objects in the temp file
        CopyToStream(binReader)
    End Sub

    Public ReadOnly Property FileName() As String
        Get
            Return _tmpFileName
        End Get
    End Property

    Public Sub WriteXRef()
        ' With no written objects nothing is emitted, and _updateXrefPosition keeps its previous
        ' value.
        If _objectsWritten.Count > 0 Then
            'Sort list
            _objectsWritten.Sort()

            'Save internal position
            _updateXrefPosition = _binWriter.BaseStream.Position

            'Write xref 
            Write(def.PDF_XREF)
            Write(ControlChars.CrLf)

            ' The loop walks runs of consecutive object numbers and emits one xref subsection per
            ' run. It compares neighbours, so it depends on the list being ordered by object
            ' number. Example: written objects 10, 11, 12 and 15 give subsection 10 3 for indexes
            ' 0 to 2 and subsection 15 1 for index 3.
            Dim i As Integer = 0
            Dim startIndex As Integer = 0
            While (i < _objectsWritten.Count)
                'look for the next
                If (i + 1) < _objectsWritten.Count Then
                    ' A gap of exactly 1 continues the run; any other difference, including two
                    ' entries with the same number, closes the run at i.
                    If (_objectsWritten(i + 1).ObjectNumber - _objectsWritten(i).ObjectNumber) = 1 Then
                        'it is the next contiguous object
                        'so search for the next one
                        i = i + 1
                    Else
                        'xref bloc ends
                        WriteXRef(startIndex, i)
                        ' The next run begins at the element after the one that closed the
                        ' previous run.
                        i = i + 1
                        startIndex = i
                    End If
                Else
                    'xref bloc ends
                    WriteXRef(startIndex, i)
                    ' The last element always closes the final run, so the loop ends here.
                    Exit While
                End If
            End While

        End If
    End Sub

    ''' <summary>
    ''' Writes the trailer for the update section. The caller's trailer dictionary gets a new Size
    ''' and a Prev pointing to the earlier xref, then startxref gives the offset WriteXRef saved.
    ''' Example: an xrefCount of 20 plus 3 allocated objects gives Size 23.
    ''' </summary>
    Public Sub WriteTrailer(ByVal lastXrefPosition As Long, ByVal xrefCount As Integer, ByRef currentTrailer As clsPdfDictionnary)
        Write(def.PDF_TRAILER)
        Write(ControlChars.CrLf)

        'Add Prev to currentTrailer
        currentTrailer.Add(def.PDF_SIZE, CreateNumericObject(xrefCount + _objectAllocatedCount), True)
        ' Prev links this section to the earlier cross-reference section, so readers can follow
        ' the chain back.
        currentTrailer.Add(def.PDF_PREV, CreateNumericObject(lastXrefPosition), True)

        WriteDictionnary(currentTrailer)
        Write(ControlChars.CrLf)

        Write(def.PDF_STARTXREF)
        Write(ControlChars.CrLf)
        ' This is only meaningful after WriteXRef has run on this writer.
        Write(_updateXrefPosition.ToString)
        Write(ControlChars.CrLf)
        Write(def.PDF_EOF)
    End Sub

    ''' <summary>
    ''' Images are written with generation 0; the dictionary comes first and the stream data follows
    ''' it inside the same obj ... endobj frame.
    ''' </summary>
    Public Sub Write(ByVal image As ClsImage, ByVal objectNumber As Long)
        Dim indirectImageObj As clsPdfBaseObject = BeginWriteIndirectObject(objectNumber, 0)
        WriteDictionnary(image.Dictionnary)
        Write(image.Stream.StreamObject)
        EndWriteIndirectObject(indirectImageObj)
    End Sub

    ''' <summary>
    ''' Uses the page's own object and generation numbers instead of a caller-supplied number.
    ''' </summary>
    Public Sub Write(ByVal pageInformation As ClsPdfPageInformation)
        Dim indirectPageObj As clsPdfBaseObject = BeginWriteIndirectObject(pageInformation.ObjectNumber, pageInformation.GenerationNumber)
        WriteDictionnary(pageInformation)
        EndWriteIndirectObject(indirectPageObj)
    End Sub

    Public Sub Write(ByVal documentInfo As ClsPdfDocumentInformation)
        ' The information object is kept in _documentInfo as well as written.
        _documentInfo = documentInfo
        Dim indirectInfoObj As clsPdfBaseObject = BeginWriteIndirectObject(documentInfo.ObjectNumber, documentInfo.GenerationNumber)
        WriteDictionnary(documentInfo)
        EndWriteIndirectObject(indirectInfoObj)
    End Sub

    Public Sub Write(ByVal annotation As ClsPdfAnnotation, ByVal objectNumber As Long)
        Dim indirectAnnotObj As clsPdfBaseObject = BeginWriteIndirectObject(objectNumber, 0)
        WriteDictionnary(annotation)
        EndWriteIndirectObject(indirectAnnotObj)
    End Sub

    Public Sub Write(ByVal stream As clsPdfStreamObject, ByVal objectNumber As Long)
        Dim indirectObj As clsPdfBaseObject = BeginWriteIndirectObject(objectNumber, 0)
        WriteDictionnary(stream.Dictionnary)
        Write(stream.StreamObject)
        EndWriteIndirectObject(indirectObj)
    End Sub

    ''' <summary>
    ''' Closing the writer flushes buffered bytes and releases the temp file; do this before reading
    ''' the file named by FileName.
    ''' </summary>
    Public Sub Close()
        _binWriter.Close()
    End Sub

    ''' <summary>
    ''' Hands out consecutive numbers starting at the nextFreeObject given to the constructor (e.g.
    ''' 25, then 26, then 27) and counts them for the trailer Size.
    ''' </summary>
    Friend Function AllocateObjectNumber() As Long
        Dim newObjectNumber As Long = _nextFreeObjectNumber
        _nextFreeObjectNumber += 1
        _objectAllocatedCount += 1

        Return newObjectNumber
    End Function

    ''' <summary>
    ''' Copies the whole source from offset 0 in 2048-byte blocks. ReadBytes returns an empty array
    ''' at end of stream, which ends the loop. Nothing from the source is parsed or changed.
    ''' </summary>
    Private Sub CopyToStream(ByVal binReader As BinaryReader)

        binReader.BaseStream.Position = 0
        Dim buffer As Byte()
        buffer = binReader.ReadBytes(2048)

        While buffer.Length > 0
            _binWriter.Write(buffer)
            buffer = binReader.ReadBytes(2048)
        End While
    End Sub

    ''' <summary>
    ''' Each Char goes through BinaryWriter.Write(Char), which encodes it with the writer's
    ''' encoding. ASCII keywords therefore take one byte each, and recorded stream positions match
    ''' the text written.
    ''' </summary>
    Private Sub Write(ByVal s As String)
        For Each c As Char In s
            _binWriter.Write(c)
        Next
    End Sub

    ''' <summary>
    ''' Emits &lt;&lt; /key value ... &gt;&gt;, where each value is dispatched by
    ''' Write(clsPdfBaseObject), whose writers add their own leading spaces or delimiters. Keys
    ''' appear in the order HashTable.Keys enumerates them.
    ''' </summary>
    Private Sub WriteDictionnary(ByVal dictionnary As clsPdfDictionnary)
        Write("<<")
        For Each key As String In dictionnary.HashTable.Keys
            Write("/")
            Write(key)
            Write(" ")
            Write(dictionnary.Item(key))
        Next
        Write(">>")
    End Sub

    Private Sub WriteLiteralString(ByVal literalStringObj As clsPdfBaseObject)
        Write("(")
        ' A Nothing value still yields an empty literal ().
        If Not literalStringObj.Value Is Nothing Then
            _binWriter.Write(literalStringObj.Value)
        End If
        Write(")")
    End Sub

    ''' <summary>
    ''' Spaces on both sides keep the number from merging with neighbouring tokens.
    ''' </summary>
    Private Sub WriteNumericObject(ByVal numericObj As clsPdfBaseObject)
        Write(" ")
        _binWriter.Write(numericObj.Value)
        Write(" ")
    End Sub

    ''' <summary>
    ''' Emits the reference as object number, generation and R (e.g. 12 0 R), taken from the
    ''' ObjectNumber and GenerationNumber properties, not from Value.
    ''' </summary>
    Private Sub WriteIndirectReferenceObject(ByVal indirectReferenceObj As clsPdfBaseObject)
        Write(indirectReferenceObj.ObjectNumber.ToString)
        Write(" ")
        Write(indirectReferenceObj.GenerationNumber.ToString)
        Write(" R")
        Write(" ")
    End Sub

    ''' <summary>
    ''' The leading space separates the name from a preceding token.
    ''' </summary>
    Private Sub WriteNameObject(ByVal nameObject As clsPdfBaseObject)
        Write(" /")
        Write(nameObject.GetString)
    End Sub

    ''' <summary>
    ''' Any subtype other than TrueObject or FalseObject writes nothing.
    ''' </summary>
    Private Sub WriteBooleanObject(ByVal booleanObject As clsPdfBaseObject)
        Select Case booleanObject.SubType
            Case def.PdfObjectSubTypes.TrueObject
                Write(" ")
                Write(def.PDF_TRUE)
            Case def.PdfObjectSubTypes.FalseObject
                Write(" ")
                Write(def.PDF_FALSE)
            Case Else
                'Nothing to do
        End Select
    End Sub

    ''' <summary>
    ''' Elements are written recursively through Write(clsPdfBaseObject); a Nothing array still
    ''' yields [].
    ''' </summary>
    Private Sub WriteArrayObject(ByVal arrayObject As clsPdfBaseObject)
        Dim objArray As List(Of clsPdfBaseObject) = arrayObject.GetArray

        Write("[")
        If Not objArray Is Nothing Then
            For Each obj As clsPdfBaseObject In objArray
                Write(obj)
            Next
        End If
        Write("]")
    End Sub

    ''' <summary>
    ''' The Value bytes go between the angle brackets unchanged; no hex conversion happens here.
    ''' </summary>
    Private Sub WriteHexadecimalStringObject(ByVal hexadecimalStringObject As clsPdfBaseObject)
        Write("<")
        _binWriter.Write(hexadecimalStringObject.Value)
        Write(">")
    End Sub

    ''' <summary>
    ''' Stream data is written as raw bytes between the stream and endstream keywords, each framed
    ''' by CRLF.
    ''' </summary>
    Private Sub WriteStreamObject(ByVal streamObject As clsPdfBaseObject)

        Write(ControlChars.CrLf)
        Write(def.PDF_STREAM) 'Se termina con Chr(10)
        Write(ControlChars.CrLf)
        _binWriter.Write(streamObject.Value)
        Write(ControlChars.CrLf)
        Write(def.PDF_ENDSTREAM) 'Se termina con Chr(10)
        Write(ControlChars.CrLf)
    End Sub

    ''' <summary>
    ''' Dispatches on Type, then SubType. Types without a case here (unknown, null, indirect object,
    ''' comment) and string subtypes other than literal or hexadecimal produce no output.
    ''' </summary>
    Private Sub Write(ByVal obj As clsPdfBaseObject)
        Select Case obj.Type
            Case def.PdfObjectTypes.StringObject
                Select Case obj.SubType
                    Case def.PdfObjectSubTypes.LiteralStringObject
                        WriteLiteralString(obj)
                    Case def.PdfObjectSubTypes.HexadecimalStringObject
                        WriteHexadecimalStringObject(obj)
                End Select

            Case def.PdfObjectTypes.NumericObject
                WriteNumericObject(obj)

            Case def.PdfObjectTypes.IndirectReferenceObject
                WriteIndirectReferenceObject(obj)

            Case def.PdfObjectTypes.NameObject
                WriteNameObject(obj)

            Case def.PdfObjectTypes.ArrayObject
                WriteArrayObject(obj)

            Case def.PdfObjectTypes.DictionaryObject
                WriteDictionnary(obj.GetPdfDictionnary)

            Case def.PdfObjectTypes.StreamObject
                WriteStreamObject(obj)

            Case def.PdfObjectTypes.BooleanObject
                WriteBooleanObject(obj)

        End Select

    End Sub

    ''' <summary>
    ''' Records the offset before the obj header is written, so the xref entry points at the first
    ''' digit of the object number.
    ''' </summary>
    Private Function BeginWriteIndirectObject(ByVal objectNumber As Long, ByVal generationNumber As Long) As clsPdfBaseObject
        'here we write the standard wording for an object start
        Dim indirectObj As clsPdfBaseObject = CreateIndirectObject(objectNumber, generationNumber)

        'Mark position
        indirectObj.Position = _binWriter.BaseStream.Position

        Write(objectNumber.ToString)
        Write(" ")
        Write(generationNumber.ToString)
        Write(" ")
        Write(def.PDF_OBJ)
        Write(ControlChars.CrLf)

        Return indirectObj
    End Function

    ''' <summary>
    ''' Must be paired with BeginWriteIndirectObject; only objects passed here end up in the xref
    ''' section.
    ''' </summary>
    Private Sub EndWriteIndirectObject(ByVal indirectObject As clsPdfBaseObject)
        'here we write the standard wording for an object end
        Write(" ")
        Write(def.PDF_ENDOBJ)
        Write(ControlChars.CrLf)

        _objectsWritten.Add(indirectObject)
    End Sub

    ''' <summary>
    ''' Writes one xref subsection: the first object number and the entry count, then a fixed-width
    ''' entry per object. The offset padded to 10 digits and the generation to 5, plus a space, n
    ''' and CRLF, give the 20-byte entry PDF expects; e.g. offset 1234 with generation 0 becomes
    ''' 0000001234 00000 n.
    ''' </summary>
    Private Sub WriteXRef(ByVal startIndex As Integer, ByVal endIndex As Integer)
        'Write first object number and count
        Write(_objectsWritten(startIndex).ObjectNumber.ToString)
        Write(" ")
        Write((_objectsWritten(endIndex).ObjectNumber - _objectsWritten(startIndex).ObjectNumber + 1).ToString)
        Write(ControlChars.CrLf)
        For i As Integer = startIndex To endIndex
            Write(_objectsWritten(i).Position.ToString.PadLeft(10, "0"c))
            Write(" ")
            Write(_objectsWritten(i).GenerationNumber.ToString.PadLeft(5, "0"c))
            Write(" n")
            Write(ControlChars.CrLf)
        Next
    End Sub

End Class
