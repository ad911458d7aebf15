' Holds one PDF object: its type and subtype, its raw bytes without outer delimiters, and its
' object and generation numbers. Readers fill the value byte by byte through AddValue. The Get
' properties decode it on demand, re-reading the bytes with a new clsPDFBaseReader for arrays,
' dictionaries and child lists. The AddValue overloads for objects and dictionaries work the other
' way, writing PDF syntax with delimiters back into a value. Objects sort by object number through
' CompareTo.
Imports System.Collections.Generic

Friend Class clsPdfBaseObject
  Implements IComparable(Of clsPdfBaseObject)

  Private _type As def.PdfObjectTypes
  Private _subType As def.PdfObjectSubTypes
  Private _childs As New List(Of clsPdfBaseObject)
  ''' <summary>
  ''' Set by ParseChildObjects so that the value is split into children only once.
  ''' </summary>
  Private _childsParsed As Boolean
  ''' <summary>
  ''' Raw bytes without the outer delimiters; Nothing stands for an empty value.
  ''' </summary>
  Private _value() As Byte
  ''' <summary>
  ''' Index of the last byte in _value, not the byte count: after one byte it is 0.
  ''' </summary>
  Private _count As Integer
  Private _objectNumber As Long
  Private _generationNumber As Long
  ''' <summary>
  ''' -1 until a caller assigns a position.
  ''' </summary>
  Private _position As Long

  Sub New()
    _type = def.PdfObjectTypes.UnknownObject
    _subType = def.PdfObjectSubTypes.NoSubType
    _childsParsed = False
    _position = -1
  End Sub

  Sub New(ByVal type As def.PdfObjectTypes, ByVal subtype As def.PdfObjectSubTypes)
    _type = type
    _subType = subtype
    _childsParsed = False
    _position = -1
  End Sub

#Region "properties"
  Public ReadOnly Property Count() As Long
    Get
      Return _count
    End Get
  End Property

  Public Property Position() As Long
    Get
      Return _position
    End Get
    Set(ByVal Value As Long)
      _position = Value
    End Set
  End Property

  Public Property Value() As Byte()
    Get
      Return _value
    End Get
    Set(ByVal Value As Byte())
      _value = Value
    End Set
  End Property

  Public ReadOnly Property ChildsCount() As Integer
    Get
      Return _childs.Count
    End Get
  End Property


  Public Property ObjectNumber() As Long
    Get
      Return _objectNumber
    End Get
    Set(ByVal Value As Long)
      _objectNumber = Value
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

  Public Property SubType() As def.PdfObjectSubTypes
    Get
      Return _subType
    End Get
    Set(ByVal Value As def.PdfObjectSubTypes)
      _subType = Value
    End Set
  End Property

  Public Property [Type]() As def.PdfObjectTypes
    Get
      Return _type
    End Get
    Set(ByVal Value As def.PdfObjectTypes)
      _type = Value
    End Set
  End Property

  ''' <summary>
  ''' Literal strings and names are encoded with the literal-string escapes of
  ''' LiteralStringValue(String).
  ''' </summary>
  Public WriteOnly Property SetString() As String
    Set(ByVal Value As String)
      Select Case Type
        Case def.PdfObjectTypes.StringObject
          If SubType = def.PdfObjectSubTypes.LiteralStringObject Then
            LiteralStringValue(Value)
          ElseIf SubType = def.PdfObjectSubTypes.HexadecimalStringObject Then
          End If
        Case def.PdfObjectTypes.NameObject
          LiteralStringValue(Value)
      End Select
    End Set
  End Property

  ''' <summary>
  ''' Comments and names are returned byte for byte, literal strings with their escapes decoded, and
  ''' hex strings as character codes; any other type gives an empty string.
  ''' </summary>
  Public ReadOnly Property GetString() As String
    Get
      Dim s As String = ""
      Select Case Type
        Case def.PdfObjectTypes.CommentObject
          s = StringValue()
        Case def.PdfObjectTypes.NameObject
          s = StringValue()
        Case def.PdfObjectTypes.StringObject
          If SubType = def.PdfObjectSubTypes.LiteralStringObject Then
            s = LiteralStringValue()
          ElseIf SubType = def.PdfObjectSubTypes.HexadecimalStringObject Then
            s = HexadecimalStringValue()
          End If
        Case Else
          s = ""
      End Select
      Return s
    End Get
  End Property

  Public ReadOnly Property GetDate() As String
    Get
      Return util.PdfDateToString(GetString)
    End Get
  End Property

  ''' <summary>
  ''' Only a four-element array fills the rectangle, in the order llx, lly, urx, ury. Any other
  ''' shape, or an exception while reading the numbers, gives a new empty rectangle.
  ''' </summary>
  Public ReadOnly Property GetRectangle() As def.PdfRectangle
    Get
      Dim r As New def.PdfRectangle()
      Try
        If Type = def.PdfObjectTypes.ArrayObject Then
          Dim oa As List(Of clsPdfBaseObject) = GetArray
          If oa.Count = 4 Then
            r = New def.PdfRectangle()
            r.llx = oa.Item(0).GetDouble
            r.lly = oa.Item(1).GetDouble
            r.urx = oa.Item(2).GetDouble
            r.ury = oa.Item(3).GetDouble
          End If
        End If
      Catch ex As Exception
        r = New def.PdfRectangle
      End Try
      Return r
    End Get
  End Property

  ''' <summary>
  ''' Re-parses the stored bytes on each call. Returns Nothing, not an empty list, when the object
  ''' is not an array or has no bytes. Example: the value "0 0 612 792" gives four numeric objects.
  ''' </summary>
  Public ReadOnly Property GetArray() As List(Of clsPdfBaseObject)
    Get
      Dim a As List(Of clsPdfBaseObject) = Nothing

      If Type = def.PdfObjectTypes.ArrayObject And Not IsNothing(_value) Then
        a = New List(Of clsPdfBaseObject)
        Dim o As clsPdfBaseObject
        Dim r As New clsPDFBaseReader(_value)
        Do Until r.Eof
          o = r.GetObject
          ' After the last number the reader is not yet at Eof, so one more GetObject returns
          ' Nothing and ends the loop without adding it.
          If IsNothing(o) Then Exit Do
          a.Add(o)
        Loop
      End If
      Return a
    End Get
  End Property

  ''' <summary>
  ''' For any type other than NumericObject the property returns 0, the default Double.
  ''' </summary>
  Public ReadOnly Property GetDouble() As Double
    Get
      If Type = def.PdfObjectTypes.NumericObject Then
        Return DoubleValue()
      End If
    End Get
  End Property

  ''' <summary>
  ''' For a reference, the value holds the object number digits, so this returns the object number.
  ''' </summary>
  Public ReadOnly Property GetLong() As Long
    Get
      If Type = def.PdfObjectTypes.NumericObject Or Type = def.PdfObjectTypes.IndirectReferenceObject Then
        Return LongValue()
      End If
    End Get
  End Property

  ''' <summary>
  ''' Reads name keys and values in turn from the stored bytes. Parsing stops at a key that is not a
  ''' name, or at a missing or unknown value. A repeated key keeps its first value because Add
  ''' ignores duplicates. Other types give an empty dictionary.
  ''' </summary>
  Public ReadOnly Property GetPdfDictionnary() As clsPdfDictionnary
    Get
      Dim d As New clsPdfDictionnary
      If Type = def.PdfObjectTypes.DictionaryObject And Not IsNothing(_value) Then
        Dim sKey As String
        Dim o As clsPdfBaseObject
        Dim r As New clsPDFBaseReader(_value)
        Do Until r.Eof
          o = r.GetObject
          If IsNothing(o) Then
            'se previene de que incluso habiendo error en la descodificación del diccionario
            'por la razón que fuese, devuelve lo que es capaz de descodificar
            Exit Do
          ElseIf o.Type <> def.PdfObjectTypes.NameObject Then
            Exit Do
          End If
          sKey = o.GetString
          o = r.GetObject
          If IsNothing(o) OrElse o.Type = def.PdfObjectTypes.UnknownObject Then Exit Do
          d.Add(sKey, o)
        Loop
      End If
      Return d
    End Get
  End Property
#End Region

  ''' <summary>
  ''' Only object numbers are compared, so two objects with the same number and different
  ''' generations compare as equal.
  ''' </summary>
  Public Function CompareTo(ByVal other As clsPdfBaseObject) As Integer Implements System.IComparable(Of clsPdfBaseObject).CompareTo
    If ObjectNumber = other.ObjectNumber Then
      Return 0
    ElseIf ObjectNumber > other.ObjectNumber Then
      Return 1
    Else
      Return -1
    End If
  End Function

  Public Function Child(ByVal index As Integer) As clsPdfBaseObject
    Child = _childs.Item(index)
  End Function

  Public Function Child() As List(Of clsPdfBaseObject)
    Child = _childs
  End Function


  Public Sub ClearValue()
    _value = Nothing
  End Sub


  ''' <summary>
  ''' Writes each entry as "/key " followed by its value in PDF syntax, without an enclosing
  ''' "&lt;&lt;" and "&gt;&gt;". The order follows the Hashtable enumeration, not the order of
  ''' insertion.
  ''' </summary>
  Public Sub AddValue(ByVal dictionnary As clsPdfDictionnary)
    Dim key As String

    For Each key In dictionnary.HashTable.Keys
      AddValue("/" & key & " ")
      AddValue(dictionnary.Item(key))
    Next
  End Sub

  ''' <summary>
  ''' Stored values lack their delimiters, so they are added again here. A reference is written as
  ''' "&lt;number&gt; &lt;generation&gt; R", and a boolean as true or false.
  ''' </summary>
  Public Sub AddValue(ByVal obj As clsPdfBaseObject)
    Dim b As Byte

    If obj.Type = def.PdfObjectTypes.DictionaryObject Then
      AddValue("<<")
    ElseIf obj.Type = def.PdfObjectTypes.NameObject Then
      AddValue("/")
    ElseIf obj.Type = def.PdfObjectTypes.ArrayObject Then
      AddValue("[")
    ElseIf obj.Type = def.PdfObjectTypes.StringObject Then
      AddValue(If(obj.SubType = def.PdfObjectSubTypes.HexadecimalStringObject, "<", "("))
    ElseIf obj.Type = def.PdfObjectTypes.BooleanObject Then
      ' Booleans store no value bytes, so the keyword itself is written here.
      AddValue(If(obj.SubType = def.PdfObjectSubTypes.TrueObject, def.PDF_TRUE, def.PDF_FALSE))
    End If

    ' Empty strings, arrays and dictionaries have no value, only their delimiters.
    If Not IsNothing(obj.Value) Then
      For Each b In obj.Value
        AddValue(b)
      Next
    End If

    If obj.Type = def.PdfObjectTypes.IndirectReferenceObject Then
      AddValue(" " & obj.GenerationNumber & " R")
    ElseIf obj.Type = def.PdfObjectTypes.DictionaryObject Then
      AddValue(">>")
    ElseIf obj.Type = def.PdfObjectTypes.ArrayObject Then
      AddValue("]")
    ElseIf obj.Type = def.PdfObjectTypes.StringObject Then
      AddValue(If(obj.SubType = def.PdfObjectSubTypes.HexadecimalStringObject, ">", ")"))
    End If
  End Sub

  ''' <summary>
  ''' When _value is Nothing, after ClearValue or on first use, the index starts again at 0;
  ''' otherwise the array grows by one element.
  ''' </summary>
  Public Sub AddValue(ByVal b As Byte)
    If IsNothing(_value) Then
      _count = 0
    Else
      _count += 1
    End If
    ReDim Preserve _value(_count)
    _value(_count) = b
  End Sub

  ''' <summary>
  ''' Each character must fit in one byte, so Convert.ToByte throws for characters above 255.
  ''' </summary>
  Public Sub AddValue(ByVal s As String)
    Dim c As Char
    For Each c In s
      AddValue(Convert.ToByte(c))
    Next
  End Sub

  Public Sub AddValue(ByVal number As Long)
    AddValue(number.ToString)
  End Sub

  ''' <summary>
  ''' Formatted with def.CultureUS rather than the current culture, matching DoubleValue, which
  ''' parses with the same culture.
  ''' </summary>
  Public Sub AddValue(ByVal number As Double)
    AddValue(number.ToString(def.CultureUS))
  End Sub

  Public Sub AddChild(ByVal obj As clsPdfBaseObject)
    _childs.Add(obj)
  End Sub

  ''' <summary>
  ''' Splits the value into top-level objects on the first call only. Children added through
  ''' AddChild before that call stay ahead of the parsed ones.
  ''' </summary>
  Public Sub ParseChildObjects()
    If Not _childsParsed Then
      Dim obj As clsPdfBaseObject
      Dim r As New clsPDFBaseReader(_value)

      Do Until r.Eof
        obj = r.GetObject
        If Not IsNothing(obj) Then AddChild(obj)
      Loop
      _childsParsed = True
    End If

  End Sub

  ''' <summary>
  ''' The loop variable is also advanced inside the body, so each pass uses two digits, and a final
  ''' odd digit is padded with "0". Example: "414" gives "A" and then "@". Any conversion failure,
  ''' such as whitespace between digits, returns the raw digits.
  ''' </summary>
  Private Function HexadecimalStringValue() As String
    Dim s As String = ""
    Dim hex As String
    Dim i, num As Integer
    Dim str As String = StringValue()

    Try
      For i = 0 To str.Length - 1
        hex = str.Substring(i, 1)
        i += 1
        If i = str.Length Then
          hex = hex & "0"
        Else
          hex = hex & str.Substring(i, 1)
        End If
        num = Convert.ToInt32(hex, 16)
        s = s & Convert.ToChar(num)
      Next
    Catch ex As Exception
      s = str
    End Try

    Return s
  End Function

  ''' <summary>
  ''' Clears the value, then writes each character with PDF escapes. Characters with codes from 128
  ''' up are written as a backslash and their octal code, for example code 233 becomes "\351".
  ''' </summary>
  Private Sub LiteralStringValue(ByVal value As String)
    Dim c As Char

    ClearValue()
    For Each c In value

      If Asc(c) < 128 Then
        Select Case c
          Case ControlChars.Lf
            AddValue("\n")
          Case ControlChars.Cr
            AddValue("\r")
          Case ControlChars.Tab
            AddValue("\t")
          Case ControlChars.Back
            AddValue("\b")
          Case ControlChars.FormFeed
            AddValue("\f")
          Case "("
            AddValue("\(")
          Case ")"
            AddValue("\)")
          Case "\"
            AddValue("\\")
          Case Else
            AddValue(c)
        End Select
      Else
        ' se escribe el codigo octal correspondiente 
        AddValue("\")
        AddValue(Oct(Asc(c)))
      End If
    Next
  End Sub

  ''' <summary>
  ''' Escapes are decoded in one pass from left to right: octal escapes of one to three digits,
  ''' e.g. "\101" gives "A", and named escapes, e.g. "\n" gives a line feed.
  ''' </summary>
  Private Function LiteralStringValue() As String
    Dim i, j As Integer
    Dim num As Integer
    Dim sNum, s, str As String
    str = StringValue()

    s = ""
    For i = 0 To str.Length - 1
      If str.Chars(i) = "\"c Then
        sNum = ""
        ' j may reach str.Length, so an octal escape that ends the string is decoded too.
        For j = i + 1 To str.Length
          ' A doubled backslash gives one backslash and is skipped, so the second backslash is not
          ' taken as the start of an escape.
          If j = i + 1 AndAlso j < str.Length AndAlso str.Chars(j) = "\"c Then
            s = s & "\"
            i += 1
            Exit For
          ElseIf j = str.Length OrElse sNum.Length = 3 OrElse str.Chars(j) < "0"c OrElse str.Chars(j) > "7"c Then
            If sNum.Length > 0 And sNum.Length <= 3 Then
              num = Convert.ToInt32(sNum, 8)
              s = s & Convert.ToChar(num)
              ' Moves back to the first character after the digits, so the loop step goes on from
              ' there.
              i = j - 1
              Exit For
            ElseIf j < str.Length Then
              ' A named escape gives its control character. Before any other character, as in
              ' "\(" or "\q", the backslash is dropped, as PDF asks.
              Select Case str.Chars(j)
                Case "n"c : s = s & ControlChars.Lf
                Case "r"c : s = s & ControlChars.Cr
                Case "t"c : s = s & ControlChars.Tab
                Case "b"c : s = s & ControlChars.Back
                Case "f"c : s = s & ControlChars.FormFeed
                Case Else : s = s & str.Chars(j)
              End Select
              i = j
              Exit For
            Else
              ' A backslash that ends the string is dropped.
              Exit For
            End If
          Else
            sNum = sNum & str.Chars(j)
          End If
        Next
      Else
        s = s & str.Chars(i)
      End If
    Next

    LiteralStringValue = s
  End Function

  ''' <summary>
  ''' Each byte maps to the character with the same code, 0 to 255, with no text encoding applied.
  ''' </summary>
  Private Function StringValue() As String
    Dim s As String = ""
    Dim b As Byte
    If Not IsNothing(_value) Then
      For Each b In _value
        s = s & Convert.ToChar(b)
      Next
    End If
    Return s
  End Function

  ''' <summary>
  ''' Convert.ToInt64 throws FormatException for text such as "1.5" or an empty value.
  ''' </summary>
  Private Function LongValue() As Long
    Return Convert.ToInt64(StringValue())
  End Function

  Private Function DoubleValue() As Double
    Return Double.Parse(StringValue(), def.CultureUS)
  End Function

End Class
