' Provides helper functions for PDF objects. Two resolvers accept either a direct array or
' dictionary or an indirect reference; for a reference, they follow it through ClsPDF and parse
' the target's children. The Create functions wrap plain values into typed clsPdfBaseObject
' instances that ClsPdfWriter later serializes by Type and SubType. Two date functions convert
' between Date and the D: string form.
Imports System
Imports System.Collections.Generic

Friend Module util

#Region "Friend methods"
    ''' <summary>
    ''' A direct array is returned as it is, while a reference is resolved and parsed, and its array
    ''' is taken only when the target has exactly one child. Any other type, or a target with zero
    ''' or several children, gives Nothing.
    ''' </summary>
    Public Function GetPdfArrayFromDirectOrIndirectReference(ByVal obj As clsPdfBaseObject, ByRef pdf As ClsPDF) As List(Of clsPdfBaseObject)
        'if obj is an object reference, returns the object pointed by the reference
        'if the object is a direct object, returns the object
        Dim arrayObject As List(Of clsPdfBaseObject) = Nothing

        Select Case (obj.Type)
            Case def.PdfObjectTypes.ArrayObject
                arrayObject = obj.GetArray

            Case def.PdfObjectTypes.IndirectReferenceObject
                'The array is an indirect reference 
                'Get the referenced object
                obj = pdf.GetPdfObjectFromIndirectReferenceObject(obj)
                ' Children must be parsed before ChildsCount and Child are read.
                obj.ParseChildObjects()
                If obj.ChildsCount = 1 Then
                    arrayObject = obj.Child(0).GetArray
                End If

            Case Else
                arrayObject = Nothing

        End Select

        Return arrayObject
    End Function

    ''' <summary>
    ''' Works like the array resolver, except that a resolved target needs at least one child, and
    ''' only the first child's dictionary is used.
    ''' </summary>
    Public Function GetPdfDictionnaryFromDirectOrIndirectReference(ByVal obj As clsPdfBaseObject, ByRef pdf As ClsPDF) As clsPdfDictionnary
        'if obj is an object reference, returns the object pointed by the reference
        'if the object is a direct object, returns the object
        Dim dictionnary As clsPdfDictionnary = Nothing

        Select Case (obj.Type)
            Case def.PdfObjectTypes.IndirectReferenceObject
                'The dictionnary is an indirect reference 
                'Get the referenced object
                obj = pdf.GetPdfObjectFromIndirectReferenceObject(obj)
                obj.ParseChildObjects()
                ' An object with no children gives Nothing.
                If obj.ChildsCount > 0 Then dictionnary = obj.Child(0).GetPdfDictionnary

            Case def.PdfObjectTypes.DictionaryObject
                'The dictionnary is a direct object 
                'Return it
                dictionnary = obj.GetPdfDictionnary()

            Case Else
                dictionnary = Nothing

        End Select

        Return dictionnary
    End Function

#End Region

#Region "Public methods"
    '- Create objects
    Public Function CreatePdfDate(ByVal d As Date) As String
        ' Produces D:, then the 14 digits from PdfFormatDate, then a fixed -00'00' offset,
        ' whatever the Kind of d.
        Dim s As String
        s = d.ToString(def.PdfFormatDate)
        s = s & "-00'00'"
        s = def.PDF_DATE_IDENTIFIER & s
        Return s
    End Function

    Public Function PdfDateToString(ByVal pdfDate As String) As String
        ' Strings without the D: prefix are returned unchanged.
        If pdfDate.StartsWith(def.PDF_DATE_IDENTIFIER) Then
            Dim d As Date
            Try
                ' Replace removes every occurrence of D:, not only the prefix; the cleaned string
                ' is also what the Catch returns.
                pdfDate = pdfDate.Replace(def.PDF_DATE_IDENTIFIER, "")

                Dim y As Integer
                Dim m As Integer
                Dim day As Integer
                Dim h As Integer
                Dim min As Integer
                Dim s As Integer

                ' Fixed offsets: the year sits at 0 for 4 digits, followed by month, day, hour,
                ' minute and second in 2-digit pairs. At least 14 characters are needed, and
                ' anything after them is ignored.
                y = CInt(pdfDate.Substring(0, 4))
                m = CInt(pdfDate.Substring(4, 2))
                day = CInt(pdfDate.Substring(6, 2))
                h = CInt(pdfDate.Substring(8, 2))
                min = CInt(pdfDate.Substring(10, 2))
                s = CInt(pdfDate.Substring(12, 2))

                d = New Date(y, m, day, h, min, s)
                ' Formatted with the current culture's long date and long time patterns, joined by
                ' space, colon, space.
                Return d.ToLongDateString & " : " & d.ToLongTimeString

            Catch ex As Exception
                ' A string too short for Substring, non-numeric digits and an invalid date all
                ' land here and return the string without D:.
                Return pdfDate
            End Try
        Else
            Return pdfDate
        End If
    End Function

    Public Function CreateRectangleObject(ByVal rectangle As def.PdfRectangle) As clsPdfBaseObject
        Return CreateRectangleObject(rectangle.llx, rectangle.lly, rectangle.urx, rectangle.ury)
    End Function

    ''' <summary>
    ''' Uses the Double overload of CreateNumericObject for all four corners.
    ''' </summary>
    Public Function CreateRectangleObject(ByVal llx As Double, ByVal lly As Double, ByVal urx As Double, ByVal ury As Double) As clsPdfBaseObject
        Dim childObj As clsPdfBaseObject

        Dim objList As New List(Of clsPdfBaseObject)
        childObj = CreateNumericObject(llx)
        objList.Add(childObj)
        childObj = CreateNumericObject(lly)
        objList.Add(childObj)
        childObj = CreateNumericObject(urx)
        objList.Add(childObj)
        childObj = CreateNumericObject(ury)
        objList.Add(childObj)

        Return CreateArrayObject(objList)
    End Function

    Public Function CreateArrayObject(ByVal objectList As List(Of clsPdfBaseObject)) As clsPdfBaseObject
        Dim arrayObj As clsPdfBaseObject = New clsPdfBaseObject(def.PdfObjectTypes.ArrayObject, def.PdfObjectSubTypes.NoSubType)

        Dim obj As clsPdfBaseObject
        For Each obj In objectList
            arrayObj.AddValue(obj)
            ' A space value follows each element, including the last.
            arrayObj.AddValue(" ")
        Next

        Return arrayObj
    End Function

    Public Function CreateStreamObject() As clsPdfBaseObject
        Return New clsPdfBaseObject(def.PdfObjectTypes.StreamObject, def.PdfObjectSubTypes.NoSubType)
    End Function

    ''' <summary>
    ''' The writer emits the stored string after a space and a slash, e.g. DeviceRGB becomes
    ''' /DeviceRGB.
    ''' </summary>
    Public Function CreateNameObject(ByVal s As String) As clsPdfBaseObject
        Dim nameObj As clsPdfBaseObject
        nameObj = New clsPdfBaseObject(def.PdfObjectTypes.NameObject, def.PdfObjectSubTypes.NoSubType)
        nameObj.SetString = s

        Return nameObj
    End Function

    Public Function CreateLiteralStringObject(ByVal s As String) As clsPdfBaseObject
        Dim stringObj As clsPdfBaseObject
        stringObj = New clsPdfBaseObject(def.PdfObjectTypes.StringObject, def.PdfObjectSubTypes.LiteralStringObject)
        stringObj.SetString = s

        Return stringObj
    End Function

    ''' <summary>
    ''' There are Long and Double overloads; Long arguments, such as object numbers and counts, bind
    ''' to the Long version.
    ''' </summary>
    Public Function CreateNumericObject(ByVal number As Double) As clsPdfBaseObject
        Dim numObj As clsPdfBaseObject
        numObj = New clsPdfBaseObject(def.PdfObjectTypes.NumericObject, def.PdfObjectSubTypes.NoSubType)
        numObj.AddValue(number)

        Return numObj
    End Function

    Public Function CreateNumericObject(ByVal number As Long) As clsPdfBaseObject
        Dim numObj As clsPdfBaseObject
        numObj = New clsPdfBaseObject(def.PdfObjectTypes.NumericObject, def.PdfObjectSubTypes.NoSubType)
        numObj.AddValue(number)

        Return numObj
    End Function

    Public Function CreateIndirectReferenceObject(ByVal objectNumber As Long, ByVal generationNumber As Long) As clsPdfBaseObject
        Dim indirectReferenceObj As clsPdfBaseObject = New clsPdfBaseObject(def.PdfObjectTypes.IndirectReferenceObject, def.PdfObjectSubTypes.NoSubType)
        ' The object number goes into Value as well as ObjectNumber, but the writer uses
        ' ObjectNumber and GenerationNumber to print N G R.
        indirectReferenceObj.AddValue(objectNumber)

        indirectReferenceObj.ObjectNumber = objectNumber
        indirectReferenceObj.GenerationNumber = generationNumber

        Return indirectReferenceObj
    End Function

    ''' <summary>
    ''' Carries no value; BeginWriteIndirectObject uses it only to hold the numbers and the offset
    ''' needed for the xref entry.
    ''' </summary>
    Public Function CreateIndirectObject(ByVal objectNumber As Long, ByVal generationNumber As Long) As clsPdfBaseObject
        Dim indirectObj As clsPdfBaseObject = New clsPdfBaseObject(def.PdfObjectTypes.IndirectObject, def.PdfObjectSubTypes.NoSubType)

        indirectObj.ObjectNumber = objectNumber
        indirectObj.GenerationNumber = generationNumber

        Return indirectObj
    End Function

    ''' <summary>
    ''' Returns the plain structure, not a PDF object; pass it to CreateRectangleObject to get an
    ''' array.
    ''' </summary>
    Public Function CreateRectangle(ByVal llx As Double, ByVal lly As Double, ByVal urx As Double, ByVal ury As Double) As def.PdfRectangle
        Dim rectangle As New def.PdfRectangle
        rectangle.llx = llx
        rectangle.lly = lly
        rectangle.urx = urx
        rectangle.ury = ury

        Return rectangle
    End Function

    ''' <summary>
    ''' The writer unwraps this object through GetPdfDictionnary when it dispatches a
    ''' DictionaryObject.
    ''' </summary>
    Public Function CreateDictionnaryObject(ByVal dictionnary As clsPdfDictionnary) As clsPdfBaseObject
        Dim dicObject As clsPdfBaseObject

        dicObject = New clsPdfBaseObject(def.PdfObjectTypes.DictionaryObject, def.PdfObjectSubTypes.NoSubType)
        dicObject.AddValue(dictionnary)

        Return dicObject
    End Function


#End Region
End Module
