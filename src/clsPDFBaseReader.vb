' Tokenizes raw PDF bytes into clsPdfBaseObject values, reading from a BinaryReader's stream or
' from an in-memory byte array. GetObject skips whitespace and picks one Get routine by the first
' byte. Each routine pulls bytes through GetByte, which moves the shared position one step in the
' current Orientation and sets Eof at the end. Routines that read one delimiter too far step back,
' so the next GetObject call starts on that delimiter. The keywords endobj, stream, endstream,
' true and false are turned into bytes once in init. They are matched byte by byte, mostly from
' their second byte, because the dispatching byte has already been consumed.
Imports System.IO

Friend Class clsPDFBaseReader
  Private _binReader As BinaryReader
  Private _buffer() As Byte
  ''' <summary>
  ''' Position used only for buffer input; file input keeps its position in the underlying stream,
  ''' which ReaderPosition reads and writes directly.
  ''' </summary>
  Private _readerPosition As Long
  ''' <summary>
  ''' Set by GetByte when a read is tried at Length, and recomputed each time ReaderPosition is
  ''' assigned.
  ''' </summary>
  Private _eof As Boolean
  Private _size As Long
  Private _readerType As def.ReaderTypes
  Private _orientation As def.ReadOrientations

  ''' <summary>
  ''' Byte forms of the keyword strings from def, filled by init and compared against the input one
  ''' byte at a time.
  ''' </summary>
  Private _endobj() As Byte
  Private _stream() As Byte
  Private _endstream() As Byte
  Private _true() As Byte
  Private _false() As Byte

  ''' <summary>
  ''' The stream length is cached in _size here, and init then moves the stream to position 0
  ''' through ReaderPosition.
  ''' </summary>
  Sub New(ByVal reader As BinaryReader)
    _readerType = def.ReaderTypes.FileReaderType
    _binReader = reader
    _size = _binReader.BaseStream.Length
    init()
  End Sub

  ''' <summary>
  ''' The array is read in place; positions index straight into it.
  ''' </summary>
  Sub New(ByVal buffer() As Byte)
    _readerType = def.ReaderTypes.BufferReaderType
    _buffer = buffer
    _size = _buffer.Length
    init()
  End Sub

  Public Property Orientation() As def.ReadOrientations
    Get
      Return _orientation
    End Get
    Set(ByVal Value As def.ReadOrientations)
      _orientation = Value
    End Set
  End Property

  Public ReadOnly Property Eof() As Boolean
    Get
      Return _eof
    End Get
  End Property

  Public ReadOnly Property Length() As Long
    Get
      Return _size
    End Get
  End Property

  Public Property ReaderPosition() As Long
    Get
      Select Case _readerType
        Case def.ReaderTypes.BufferReaderType
          Return _readerPosition
        Case def.ReaderTypes.FileReaderType
          Return _binReader.BaseStream.Position
      End Select
    End Get
    Set(ByVal Value As Long)
      Select Case _readerType
        Case def.ReaderTypes.BufferReaderType
          _readerPosition = Value
        Case def.ReaderTypes.FileReaderType
          _binReader.BaseStream.Position = Value
      End Select
      ' Eof follows from the new position, so any rewind into the data clears it again. A position
      ' exactly equal to Length leaves Eof False until GetByte tries to read there.
      If ReaderPosition > Length Then
        _eof = True
      Else
        _eof = False
      End If
    End Set
  End Property

  ''' <summary>
  ''' Returns Nothing only when the end is reached while skipping whitespace. An unrecognised first
  ''' byte, or a keyword that fails to match, yields an object still typed UnknownObject, which
  ''' GetPdfDictionnary treats as a stop.
  ''' </summary>
  Public Function GetObject() As clsPdfBaseObject
    Dim o As clsPdfBaseObject = Nothing
    Dim b As Byte
    b = SkipWhiteSpace()
    If Not _eof Then
      o = New clsPdfBaseObject
      Select Case b
        Case Asc("%")
          GetCommentObject(o)
        Case Asc("(")
          GetLiteralString(o)
        Case Asc("/")
          GetNameObject(o)
        Case Asc("[")
          GetArrayObject(o)
        Case Asc("<")
          GetHexStringOrDictionnaryObject(o)
        ' The sign or first digit is stored here because GetNumericObject starts at the following
        ' byte. The combined routine then decides whether "12 0 R" or "12 0 obj" follows.
        Case Asc("0"), Asc("1"), Asc("2"), Asc("3"), Asc("4"), Asc("5"), Asc("6"), Asc("7"), Asc("8"), Asc("9"), Asc("-"), Asc("+")
          o.AddValue(b)
          GetNumericObjectOrIndirectReferenceOrIndirectObject(o)
        Case Asc("s")
          GetStreamObject(o)
        Case Asc("t")
          GetBooleanTrueObject(o)
        Case Asc("f")
          GetBooleanFalseObject(o)
      End Select
    End If
    Return o
  End Function

  ''' <summary>
  ''' Returns the next token bounded by whitespace or a delimiter, or an empty string at the end. In
  ''' backward mode characters are prepended, so the word still reads left to right.
  ''' </summary>
  Public Function GetWord() As String
    Dim s As String = ""
    Dim b As Byte

    Select Case Orientation
      Case def.ReadOrientations.Forward
        b = SkipWhiteSpace()
        If Not Eof Then
          s = s & Convert.ToChar(b)
          b = GetByte()
          Do Until Eof Or IsPdfWhiteSpace(b) Or IsPdfDelimiter(b)
            s = s & Convert.ToChar(b)
            b = GetByte()
          Loop
          ' A delimiter ends the word but belongs to the next token, so the position steps back
          ' onto it.
          If IsPdfDelimiter(b) Then
            ReaderPosition = ReaderPosition - 1
          End If
        End If
      Case def.ReadOrientations.Backward
        b = SkipWhiteSpace()
        If ReaderPosition > 0 Then
          s = Convert.ToChar(b) & s
          b = GetByte()
          Do Until ReaderPosition <= 0 Or IsPdfWhiteSpace(b) Or IsPdfDelimiter(b)
            s = Convert.ToChar(b) & s
            b = GetByte()
          Loop
          If IsPdfDelimiter(b) Then
            ReaderPosition = ReaderPosition + 1
          End If
        End If
    End Select

    Return s
  End Function

#Region "read object"

  ''' <summary>
  ''' GetObject already consumed the leading "f", so matching starts at index 1 of the keyword. On a
  ''' mismatch the sub exits before setting the type, leaving UnknownObject.
  ''' </summary>
  Private Sub GetBooleanFalseObject(ByVal pdfObject As clsPdfBaseObject)
    Dim b As Byte
    Dim i As Integer
    i = 1
    b = GetByte()
    Do Until Eof
      If b <> _false(i) Then
        Exit Sub
      End If
      i += 1
      If i = _false.Length Then
        Exit Do
      End If
      b = GetByte()
    Loop
    pdfObject.Type = def.PdfObjectTypes.BooleanObject
    pdfObject.SubType = def.PdfObjectSubTypes.FalseObject
  End Sub

  ''' <summary>
  ''' Same matching as for false, starting after the "t" that GetObject consumed.
  ''' </summary>
  Private Sub GetBooleanTrueObject(ByVal pdfObject As clsPdfBaseObject)
    Dim b As Byte
    Dim i As Integer
    i = 1
    b = GetByte()
    Do Until Eof
      If b <> _true(i) Then
        Exit Sub
      End If
      i += 1
      If i = _true.Length Then
        Exit Do
      End If
      b = GetByte()
    Loop
    pdfObject.Type = def.PdfObjectTypes.BooleanObject
    pdfObject.SubType = def.PdfObjectSubTypes.TrueObject
  End Sub

  ''' <summary>
  ''' Checks the rest of the stream keyword after the "s" read by GetObject, then stores every
  ''' following byte as stream data. This includes the line break right after the keyword, and
  ''' reading ends at endstream or at the end of input.
  ''' </summary>
  Private Sub GetStreamObject(ByRef pdfObject As clsPdfBaseObject)
    Dim b As Byte

    'revisa que sea un stream válido
    Dim i As Integer
    i = 1
    b = GetByte()
    Do Until Eof
      If b <> _stream(i) Then
        Exit Sub
      End If
      i += 1
      If i = _stream.Length Then
        Exit Do
      End If
      b = GetByte()
    Loop


    pdfObject.Type = def.PdfObjectTypes.StreamObject

    'esta parte es distinta a las otras porque
    'se acepta en algunos casos que no vengan los "endstream" al final
    b = GetByte()
    Do Until Eof
      ' Only an "e" can begin endstream, so the look-ahead runs only then. If it fails,
      ' EndStreamObject has already put the position back to just after this "e", which is stored
      ' as ordinary data.
      If b = Asc("e") Then
        If EndStreamObject() Then
          Exit Do
        Else
          pdfObject.AddValue(b)
        End If
      Else
        pdfObject.AddValue(b)
      End If
      b = GetByte()
    Loop
  End Sub

  ''' <summary>
  ''' Matches the rest of endstream after an "e" already read. On success the whole keyword is
  ''' consumed; otherwise the position is restored so no data byte is skipped.
  ''' </summary>
  Private Function EndStreamObject() As Boolean
    Dim b As Byte
    Dim bFound As Boolean = False
    Dim i As Integer

    i = 1
    Dim previousPosition As Long = ReaderPosition

    b = GetByte()
    Do Until Eof
      If b <> _endstream(i) Then
        Exit Do
      End If
      i += 1
      If i = _endstream.Length Then
        bFound = True
        Exit Do
      End If
      b = GetByte()
    Loop
    If Not bFound Then
      ReaderPosition = previousPosition
    End If
    Return bFound
  End Function

  ''' <summary>
  ''' Collects the body between "n g obj" and endobj into the value. The value is cleared first so
  ''' that the object number digits stored earlier are dropped, and the sub returns as soon as the
  ''' last keyword byte is read.
  ''' </summary>
  Private Sub GetIndirectObject(ByRef pdfObject As clsPdfBaseObject)
    Dim b As Byte
    Dim l As Long
    Dim i As Integer
    pdfObject.Type = def.PdfObjectTypes.IndirectObject
    pdfObject.ClearValue()

    i = 0
    b = GetByte()
    Do Until Eof
      ' A partial keyword match rewinds and copies the matched bytes into the value. Matching then
      ' starts again from the first keyword byte, at the byte that broke the match.
      If b = _endobj(i) Then
        l = ReaderPosition
        b = GetByte()
        i += 1

        Do Until b <> _endobj(i) Or Eof
          b = GetByte()
          i += 1
          If i = _endobj.Length Then Exit Sub
        Loop

        ' Example: with "end " in the body, i is 3 here, so the three bytes "end" are copied and
        ' the space is read next by the outer loop.
        ReaderPosition = l - 1
        Do Until ReaderPosition >= l - 1 + i
          b = GetByte()
          pdfObject.AddValue(b)
        Loop
        i = 0
      Else
        pdfObject.AddValue(b)
      End If
      b = GetByte()
    Loop
  End Sub

  ''' <summary>
  ''' A number may be the first of three tokens, so two words are read ahead. "n g R" becomes a
  ''' reference and "n g obj" opens an indirect object; otherwise the position is restored and the
  ''' words are parsed later as separate objects.
  ''' </summary>
  Private Sub GetNumericObjectOrIndirectReferenceOrIndirectObject(ByRef pdfObject As clsPdfBaseObject)
    Dim position As Long
    Dim possibleGenerationNumber As String
    Dim possibleObjectKey As String

    GetNumericObject(pdfObject)
    position = ReaderPosition

    possibleGenerationNumber = GetWord()
    possibleObjectKey = GetWord()

    If possibleObjectKey = def.PDF_REFERENCE Then
      pdfObject.Type = def.PdfObjectTypes.IndirectReferenceObject
      ' The value keeps the object number digits, for example "5" from "5 0 R".
      ' AddValue(clsPdfBaseObject) later writes these digits before " 0 R".
      pdfObject.ObjectNumber = pdfObject.GetLong
      pdfObject.GenerationNumber = Convert.ToInt64(possibleGenerationNumber)
    ElseIf possibleObjectKey = def.PDF_OBJ Then
      pdfObject.ObjectNumber = pdfObject.GetLong
      pdfObject.GenerationNumber = Convert.ToInt64(possibleGenerationNumber)
      GetIndirectObject(pdfObject)
    Else
      ReaderPosition = position
    End If
  End Sub


  ''' <summary>
  ''' Reading stops at the first whitespace byte, so the value holds the comment text only up to its
  ''' first space or line break.
  ''' </summary>
  Private Sub GetCommentObject(ByRef pdfObject As clsPdfBaseObject)
    Dim b As Byte
    pdfObject.Type = def.PdfObjectTypes.CommentObject
    b = GetByte()
    Do Until Eof Or IsPdfWhiteSpace(b)
      pdfObject.AddValue(b)
      b = GetByte()
    Loop
  End Sub

  ''' <summary>
  ''' Signs and points are accepted in any position. The first other byte is stepped back over so
  ''' the caller sees it, while at the end of input nothing is stepped back. Example: for "-1.5/"
  ''' GetObject stored "-" and this adds "1.5".
  ''' </summary>
  Private Sub GetNumericObject(ByRef pdfObject As clsPdfBaseObject)
    Dim b As Byte
    pdfObject.Type = def.PdfObjectTypes.NumericObject
    b = GetByte()

    Do Until Eof
      Select Case b
        Case Asc("-"), Asc("+"), Asc("."), Asc("0"), Asc("1"), Asc("2"), Asc("3"), Asc("4"), Asc("5"), Asc("6"), Asc("7"), Asc("8"), Asc("9")
          pdfObject.AddValue(b)
        Case Else
          ReaderPosition = ReaderPosition - 1
          Exit Do
      End Select
      b = GetByte()
    Loop
  End Sub

  ''' <summary>
  ''' The caller consumed the opening "&lt;&lt;". Depth counts doubled brackets only, so single
  ''' "&lt;" and "&gt;" of hex strings are kept as plain bytes. Example: "&lt;&lt;/A&lt;&lt;/B
  ''' 1&gt;&gt;&gt;&gt;" stores "/A&lt;&lt;/B 1&gt;&gt;".
  ''' </summary>
  Private Sub GetDictionnaryObject(ByRef pdfObject As clsPdfBaseObject)
    Dim b As Byte
    Dim subValueLevel As Integer

    subValueLevel = 1
    pdfObject.Type = def.PdfObjectTypes.DictionaryObject

    ' se recorre el diccionario buscando la correspondencia entre los dos '>'
    Do While subValueLevel > 0 And Not Eof
      b = GetByte()
      If b = Asc("<") And PeekByte() = Asc("<") Then
        pdfObject.AddValue(b)
        pdfObject.AddValue(b)
        subValueLevel += 1
        ' PeekByte left the second bracket unread, so it is skipped here.
        ReaderPosition = ReaderPosition + 1
      ElseIf b = Asc(">") And PeekByte() = Asc(">") Then
        subValueLevel -= 1
        ReaderPosition = ReaderPosition + 1
        If subValueLevel > 0 Then
          pdfObject.AddValue(b)
          pdfObject.AddValue(b)
        End If
      ElseIf subValueLevel > 0 Then
        pdfObject.AddValue(b)
      End If
    Loop
  End Sub

  ''' <summary>
  ''' GetObject consumed the first "&lt;". A second "&lt;" means a dictionary; otherwise the byte
  ''' just read is the first hex digit, and digits are stored up to the closing "&gt;", which is
  ''' consumed.
  ''' </summary>
  Private Sub GetHexStringOrDictionnaryObject(ByRef pdfObject As clsPdfBaseObject)
    Dim b As Byte

    b = GetByte()

    If Not Eof Then
      If b = Asc("<") Then
        GetDictionnaryObject(pdfObject)
      Else
        pdfObject.Type = def.PdfObjectTypes.StringObject
        pdfObject.SubType = def.PdfObjectSubTypes.HexadecimalStringObject

        Do Until Eof Or b = Asc(">")
          pdfObject.AddValue(b)
          b = GetByte()
        Loop
      End If
    End If
  End Sub

  ''' <summary>
  ''' Stores the raw bytes up to the matching ']', which GetArray parses later. Nested arrays stay
  ''' inside this value with their brackets. The outer ']' is consumed and not stored.
  ''' </summary>
  Private Sub GetArrayObject(ByRef pdfObject As clsPdfBaseObject)
    Dim b As Byte
    Dim subValueLevel As Integer = 1

    pdfObject.Type = def.PdfObjectTypes.ArrayObject
    b = GetByte()
    Do Until Eof
      If b = Asc("[") Then subValueLevel += 1
      If b = Asc("]") Then subValueLevel -= 1
      If subValueLevel = 0 Then Exit Do
      pdfObject.AddValue(b)
      b = GetByte()
    Loop
  End Sub

  Private Sub GetNameObject(ByRef pdfObject As clsPdfBaseObject)
    Dim b As Byte
    pdfObject.Type = def.PdfObjectTypes.NameObject
    b = GetByte()
    Do Until Eof Or IsPdfWhiteSpace(b) Or IsPdfDelimiter(b)
      ' no se incluye el primer caracter pues ya está en el objeto padre
      pdfObject.AddValue(b)
      b = GetByte()
    Loop
    If IsPdfDelimiter(b) Then
      ReaderPosition = ReaderPosition - 1
    End If
  End Sub

  ''' <summary>
  ''' Balanced parentheses are counted so that inner pairs stay in the value. An escaped one, as
  ''' in "\)", is not counted. The outer pair is not stored.
  ''' </summary>
  Private Sub GetLiteralString(ByRef pdfObject As clsPdfBaseObject)
    Dim b As Byte
    Dim subValueLevel As Integer
    subValueLevel = 1
    pdfObject.Type = def.PdfObjectTypes.StringObject
    pdfObject.SubType = def.PdfObjectSubTypes.LiteralStringObject
    Do While subValueLevel > 0 And Not Eof
      b = GetByte()
      If b = Asc("(") Then
        subValueLevel += 1
        pdfObject.AddValue(b)
      ElseIf b = Asc(")") Then
        subValueLevel = subValueLevel - 1
        If subValueLevel > 0 Then
          pdfObject.AddValue(b)
        End If
      ElseIf b = Asc("\") Then
        pdfObject.AddValue(b)
        pdfObject.AddValue(GetByte())
      Else
        pdfObject.AddValue(b)
      End If
    Loop
  End Sub

  Private Function IsPdfWhiteSpace(ByVal b As Byte) As Boolean
    If b = 0 Or b = 9 Or b = 10 Or b = 12 Or b = 13 Or b = 32 Then
      Return True
    Else
      Return False
    End If
  End Function

  Private Function IsPdfDelimiter(ByVal b As Byte) As Boolean
    If b = Asc("(") Or b = Asc(")") Or b = Asc("<") Or b = Asc(">") Or b = Asc("[") Or b = Asc("]") Or b = Asc("{") Or b = Asc("}") Or b = Asc("/") Or b = Asc("%") Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Reads one byte, then steps back by one in the current direction. At the end of the input
  ''' nothing was read, so the position stays and Eof stays set.
  ''' </summary>
  Private Function PeekByte() As Byte
    Select Case Orientation
      Case def.ReadOrientations.Forward
        PeekByte = GetByte()
        If Not Eof Then ReaderPosition = ReaderPosition - 1
      Case def.ReadOrientations.Backward
        PeekByte = GetByte()
        ReaderPosition = ReaderPosition + 1
    End Select
  End Function

  ''' <summary>
  ''' At Length nothing is read, Eof is set and the function returns 0, the default Byte. A backward
  ''' file read steps back two places because ReadByte has already advanced one.
  ''' </summary>
  Private Function GetByte() As Byte
    If ReaderPosition = Length Then
      _eof = True
    Else
      Select Case _readerType

        Case def.ReaderTypes.BufferReaderType
          Select Case Orientation
            Case def.ReadOrientations.Forward
              GetByte = _buffer(ReaderPosition)
              ReaderPosition += 1
            Case def.ReadOrientations.Backward
              GetByte = _buffer(ReaderPosition)
              ReaderPosition -= 1
          End Select
        Case def.ReaderTypes.FileReaderType
          Select Case Orientation
            Case def.ReadOrientations.Forward
              GetByte = _binReader.ReadByte
            Case def.ReadOrientations.Backward
              GetByte = _binReader.ReadByte
              ReaderPosition = ReaderPosition - 2
          End Select
      End Select
    End If
  End Function

  ''' <summary>
  ''' Returns the first non-whitespace byte, already consumed. At the end it returns the last byte
  ''' read, so callers test Eof before using it. In backward mode the loop also stops at position 0.
  ''' </summary>
  Private Function SkipWhiteSpace() As Byte
    Dim b As Byte
    Select Case Orientation
      Case def.ReadOrientations.Forward
        b = GetByte()
        Do Until Eof Or Not IsPdfWhiteSpace(b)
          b = GetByte()
        Loop
        SkipWhiteSpace = b
      Case def.ReadOrientations.Backward
        b = GetByte()
        Do While ReaderPosition > 0 And IsPdfWhiteSpace(b)
          b = GetByte()
        Loop
        SkipWhiteSpace = b
    End Select
  End Function

#End Region

  ''' <summary>
  ''' Assigning ReaderPosition here also rewinds the stream in file mode. The keyword arrays must be
  ''' built before any Get routine runs.
  ''' </summary>
  Private Sub init()
    Orientation = def.ReadOrientations.Forward
    ReaderPosition = 0
    _eof = False
    StringToByteArray(def.PDF_ENDOBJ, _endobj)
    StringToByteArray(def.PDF_STREAM, _stream)
    StringToByteArray(def.PDF_ENDSTREAM, _endstream)
    StringToByteArray(def.PDF_TRUE, _true)
    StringToByteArray(def.PDF_FALSE, _false)
  End Sub

  ''' <summary>
  ''' Each character becomes one byte; Convert.ToByte throws for characters above 255.
  ''' </summary>
  Private Sub StringToByteArray(ByVal s As String, ByRef b() As Byte)
    Dim c As Char
    Dim i As Integer
    ReDim b(s.Length - 1)
    i = 0
    For Each c In s
      b(i) = Convert.ToByte(c)
      i += 1
    Next
  End Sub

End Class
