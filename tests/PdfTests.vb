Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Each test builds its PDFs with Build or Sample, or writes them with Saved, so it can reopen them
''' from disk and check what survived the write. Every such path lands in the shared TempFiles list,
''' and xUnit calls Dispose after each test.
''' </summary>
Public Class PdfTests
    Implements IDisposable

    ''' <summary>
    ''' The list is cleared after deleting, so the next test starts empty. File.Delete does not
    ''' throw for a path that is already gone, which matters after the encrypted-save test deletes
    ''' its own target.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each path In TempFiles
            File.Delete(path)
        Next
        TempFiles.Clear()
    End Sub

    ''' <summary>
    ''' Reopening the returned path with a new ClsPDF checks what Save actually wrote, not the
    ''' in-memory state of the saved object.
    ''' </summary>
    Private Shared Function Saved(pdf As ClsPDF) As String
        Dim path = TempFile()
        pdf.Save(path)
        Return path
    End Function

    ''' <summary>
    ''' The path comes from GetTempFileName, so it ends in .tmp whatever the image format is.
    ''' </summary>
    Private Shared Function SavedBitmap(format As ImageFormat) As String
        Dim path = TempFile()
        Using bitmap As New Bitmap(200, 100)
            bitmap.Save(path, format)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' ThrowsAny accepts any exception type, and the assertion fails if nothing is thrown. The
    ''' tests then compare the returned message word for word.
    ''' </summary>
    Private Shared Function Fails(action As Action) As String
        Return Assert.ThrowsAny(Of Exception)(action).Message
    End Function

    <Fact>
    Public Sub OpensAPdf()
        Dim pdf As New ClsPDF(Sample())
        Assert.Equal("PDF-1.4", pdf.Version)
        Assert.Equal(2L, pdf.PageCount)
        Assert.False(pdf.IsLinearized)
        Assert.False(pdf.IsEncrypt)

        Dim text = TempFile()
        File.WriteAllText(text, "just some text")
        ' A plain text file without the PDF header must be rejected in the constructor.
        Assert.Equal("The file is not a PDF", Fails(Sub() pdf = New ClsPDF(text)))
    End Sub

    <Fact>
    Public Sub DetectsALinearizedFile()
        ' Object 1 is the linearization dictionary and the trailer points /Root at object 2. The
        ' page count still comes from the page tree's /Count 1.
        Dim pdf As New ClsPDF(Build("/Root 2 0 R", "<< /Linearized 1 >>",
            "<< /Type /Catalog /Pages 3 0 R >>", "<< /Type /Pages /Kids [4 0 R] /Count 1 >>", "<< /Type /Page /Parent 3 0 R >>"))
        Assert.True(pdf.IsLinearized)
        Assert.Equal(1L, pdf.PageCount)
    End Sub

    <Fact>
    Public Sub ReadsTheDocumentInformation()
        Dim info = New ClsPDF(Sample()).DocumentInformation
        Assert.Equal("Report (draft)", info.Title)
        Assert.Equal("Ann", info.Author)
        Assert.Equal("Tests", info.Subject)
        Assert.Equal("pdf vb", info.Keywords)
        Assert.Equal("Writer", info.Creator)
        Assert.Equal("Maker", info.Producer)
        Dim created As New Date(2020, 1, 2, 3, 4, 5)
        ' The raw value is D:20200102030405. The expected text is built with the same
        ' current-culture long date and long time formats, so the test passes under any culture.
        Assert.Equal(created.ToLongDateString & " : " & created.ToLongTimeString, info.CreationDate)

        ' Escapes, and an unclosed dictionary whose last key has no value.
        info = New ClsPDF(Build("/Root 1 0 R /Info 4 0 R", Catalog, OnePageTree, OnePage,
            "<< /Title (C:\\new\\file) /Author (Zo\351) /Subject (\3511) /Creator (\8\q) /Keywords")).DocumentInformation
        ' Each doubled backslash in the literal string reads as one backslash.
        Assert.Equal("C:\new\file", info.Title)
        ' \351 is an octal escape: 3×64 + 5×8 + 1 = 233, which Latin-1 reads as é.
        Assert.Equal("Zoé", info.Author)
        ' An octal escape takes at most three digits, so \3511 is é followed by a literal 1.
        Assert.Equal("é1", info.Subject)
        ' Backslashes before characters that are not known escapes are dropped.
        Assert.Equal("8q", info.Creator)
        ' The dictionary has no closing >> and its last key has no value, which still reads as an
        ' empty Keywords string.
        Assert.Equal("", info.Keywords)
    End Sub

    <Fact>
    Public Sub SavesTheDocumentInformationElsewhereAndInPlace()
        Dim pdf As New ClsPDF(Sample())
        ' The parentheses in this title must be escaped on write, or the reopened string would end
        ' early.
        pdf.DocumentInformation.Title = "New (title) :)"
        pdf.DocumentInformation.Author = "Bob"
        Dim other = Saved(pdf)
        Dim reopened As New ClsPDF(other)
        Assert.Equal("New (title) :)", reopened.DocumentInformation.Title)
        Assert.Equal("Bob", reopened.DocumentInformation.Author)
        Assert.Equal("Maker", reopened.DocumentInformation.Producer)
        Assert.NotEqual("", reopened.DocumentInformation.GetModificationDate)
        ' Save sets a modification date, and the getter returns it converted rather than as raw D:
        ' text.
        Assert.False(reopened.DocumentInformation.GetModificationDate.StartsWith("D:"))

        Dim path = Sample()
        pdf = New ClsPDF(path)
        pdf.DocumentInformation.Subject = "In place"
        ' Save with no argument writes back over the file the object was opened from.
        pdf.Save()
        Assert.Equal("In place", New ClsPDF(path).DocumentInformation.Subject)
    End Sub

    <Fact>
    Public Sub SavesASecondUpdateOnTopOfTheFirst()
        Dim pdf As New ClsPDF(Sample())
        pdf(2).Rotation = PageRotationTypes.Rotation_90
        pdf.DocumentInformation.Title = "First"
        ' The second ClsPDF opens a file that Save already wrote, and then Save writes it again.
        ' The rotation from the first round must survive the second.
        pdf = New ClsPDF(Saved(pdf))
        pdf.DocumentInformation.Title = "Second"
        pdf = New ClsPDF(Saved(pdf))
        Assert.Equal("Second", pdf.DocumentInformation.Title)
        Assert.Equal(PageRotationTypes.Rotation_90, pdf(2).Rotation)
        Assert.Equal(2L, pdf.PageCount)
    End Sub

    <Fact>
    Public Sub ReadsPageInformation()
        Dim pdf As New ClsPDF(Sample())
        ' Page 1 and its parent, object 3, have no MediaBox, so 612 comes from the root node's [0
        ' 0 612 792]. Page 2 uses its own box: 300 − 0 = 300.
        Assert.Equal(612.0, pdf(1).Width)
        Assert.Equal(300.0, pdf(2).Width)
        ' Page 1 inherits /Rotate 90 from the root, while page 2's own /Rotate 180 takes
        ' precedence. UserUnit is 1.0 when absent.
        Assert.Equal(PageRotationTypes.Rotation_90, pdf(1).Rotation)
        Assert.Equal(PageRotationTypes.Rotation_180, pdf(2).Rotation)
        Assert.Equal(1.0, pdf(1).UserUnit)
        Assert.Equal(2.0, pdf(2).UserUnit)

        ' The inline annotation holds a nested array, [0 0 1 [3 2]], before /MediaBox. The page's
        ' own 300-wide box must still be found and must override the tree's 200.
        pdf = New ClsPDF(Build("/Root 1 0 R", Catalog, OnePageTree,
            "<< /Type /Page /Parent 2 0 R /Annots [<< /Subtype /Link /Border [0 0 1 [3 2]] >>] /MediaBox [0 0 300 400] >>"))
        Assert.Equal(300.0, pdf(1).Width)
    End Sub

    <Fact>
    Public Sub ReadsObjectsFromAFile()
        ' The first GetObject reads through endobj and yields one boolean child. The second
        ' returns the stream bytes, including the line feeds on either side of "a e b".
        Dim reader As New clsPDFBaseReader(New BinaryReader(New MemoryStream(Latin1.GetBytes(
            "1 0 obj" & vbLf & "true" & vbLf & "endobj" & vbLf & "stream" & vbLf & "a e b" & vbLf & "endstream"))))
        Dim first = reader.GetObject
        first.ParseChildObjects()
        Assert.Equal(1, first.ChildsCount)
        Assert.Equal(PdfObjectTypes.BooleanObject, first.Child(0).Type)
        Assert.Equal(vbLf & "a e b" & vbLf, Latin1.GetString(reader.GetObject.Value))
    End Sub

    <Fact>
    Public Sub SavesAPageRotation()
        Dim pdf As New ClsPDF(Sample())
        ' Page 1's rotation was inherited before this change. Page 2 must keep its own 180.
        pdf(1).Rotation = PageRotationTypes.Rotation_270
        pdf = New ClsPDF(Saved(pdf))
        Assert.Equal(PageRotationTypes.Rotation_270, pdf(1).Rotation)
        Assert.Equal(PageRotationTypes.Rotation_180, pdf(2).Rotation)
    End Sub

    <Fact>
    Public Sub ErasesAPage()
        Dim pdf As New ClsPDF(Sample())
        pdf(1).EraseContent()
        pdf = New ClsPDF(Saved(pdf))
        Assert.False(pdf(1).ContainsKey("Contents"))
        Assert.False(pdf(1).ContainsKey("Annots"))
        ' Erasing removes Contents and Annots, but the inherited MediaBox still gives width 612.
        Assert.Equal(612.0, pdf(1).Width)
    End Sub

    <Fact>
    Public Sub AddsATextAnnotation()
        Dim note As New ClsPdfAnnotation(AnnotationTypes.Text)
        note.Contents = "Look here"
        ' The four numbers come back as Rect llx, lly, urx, ury.
        note.Location(50, 60, 70, 80)
        note.SetCharacteristic = AnnotationFlags.Print Or AnnotationFlags.NoZoom
        Assert.True(note.HasCharacteristic(AnnotationFlags.Print))
        Assert.False(note.HasCharacteristic(AnnotationFlags.Hidden))

        Dim pdf As New ClsPDF(Sample())
        pdf(1).AddAnnotation(note)
        pdf = New ClsPDF(Saved(pdf))
        ' The existing annotation, object 8, stays first and the new one is appended. Entries may
        ' be references, so each is resolved through the helper.
        Dim annots = pdf(1).Item("Annots").GetArray
        Assert.Equal(2, annots.Count)
        Assert.Equal("Old", GetPdfDictionnaryFromDirectOrIndirectReference(annots(0), pdf).GetString("Contents"))
        Dim added = GetPdfDictionnaryFromDirectOrIndirectReference(annots(1), pdf)
        Assert.Equal("Look here", added.GetString("Contents"))
        Assert.Equal("Text", added.GetString("Subtype"))
        Dim rect = added.GetRectangle("Rect")
        Assert.Equal({50.0, 60.0, 70.0, 80.0}, {rect.llx, rect.lly, rect.urx, rect.ury})
    End Sub

    <Fact>
    Public Sub AddsAJpegImage()
        Dim jpeg = SavedBitmap(ImageFormat.Jpeg)
        Dim image As New ClsImage(jpeg)

        Dim pdf As New ClsPDF(Sample())
        pdf(1).AddImage(image, 50, 60, 50, 50)
        Dim path = Saved(pdf)
        Dim text = File.ReadAllText(path, Latin1)
        ' The bitmap is 200 by 100, and the content stream draws it with a 100 by 50 matrix placed
        ' at 50, 60.
        Assert.Contains($" q 100 0 0 50 50 60 cm /{image.Name} Do Q ", text)
        pdf = New ClsPDF(path)
        Dim resources = pdf(1).Item("Resources").GetPdfDictionnary
        Assert.True(resources.Item("XObject").GetPdfDictionnary.ContainsKey(image.Name))
        ' All the pre-existing resource entries must survive the save: a literal string, the hex
        ' string <41> read as "A", an empty string, an empty dictionary, a reference keeping
        ' generation 2, and a boolean.
        Assert.Equal("Main", resources.GetString("Name"))
        Assert.Equal("A", resources.GetString("Tag"))
        Assert.Equal(PdfObjectTypes.StringObject, resources.Item("Note").Type)
        Assert.Equal(PdfObjectTypes.DictionaryObject, resources.Item("Shading").Type)
        Assert.Equal(2L, resources.Item("Pattern").GenerationNumber)
        Assert.Equal(PdfObjectSubTypes.TrueObject, resources.Item("Flag").SubType)
        Dim contents = pdf(1).Item("Contents").GetArray
        Assert.Equal(2, contents.Count)
        ' Contents becomes a two-element array that starts with the original stream, object 6.
        Assert.Equal(6L, contents(0).ObjectNumber)

        ' Every stream's /Length must reach exactly to its end-of-line and endstream.
        Dim lengths As New List(Of Long)
        ' The file is read as Latin-1, so each character is one byte and Substring offsets equal
        ' the byte counts that /Length gives.
        For Each m As Match In Regex.Matches(text, "/Length\s+(\d+)[^>]*>>\s*stream\r?\n")
            Dim length = CInt(m.Groups(1).Value)
            Assert.Matches("^\r?\nendstream", text.Substring(m.Index + m.Length + length))
            lengths.Add(length)
        Next
        Assert.Equal(3, lengths.Count)
        ' Three streams are written, and one of them has exactly the JPEG file's size.
        Assert.Contains(New FileInfo(jpeg).Length, lengths)
    End Sub

    <Fact>
    Public Sub RefusesImagesThatAreNotJpeg()
        Dim png = SavedBitmap(ImageFormat.Png)
        Dim image As ClsImage
        Assert.Equal("Image format not supported", Fails(Sub() image = New ClsImage(png)))
        ' A PNG and a missing file fail with different messages.
        Assert.Equal("Invalid image file or file does not exist", Fails(Sub() image = New ClsImage(png & ".missing")))
    End Sub

    <Fact>
    Public Sub ReadsAnEncryptedPdfAndRefusesToSaveIt()
        ' /P is −44, whose low byte is 11010100. The bit worth 4 (print) is set and the bit worth
        ' 8 (modify) is clear.
        Dim pdf As New ClsPDF(Build("/Root 1 0 R /Encrypt 4 0 R", Catalog, OnePageTree, OnePage,
            "<< /Filter /Standard /V 1 /R 2 /O <00> /U <00> /P -44 >>"))
        Assert.True(pdf.IsEncrypt)
        Assert.Equal("Standard", pdf.EncryptionInformation.Filter)
        Assert.True(pdf.EncryptionInformation.HasUserRights)
        Assert.True(pdf.EncryptionInformation.UserRight(UserAccess.CanPrint))
        Assert.False(pdf.EncryptionInformation.UserRight(UserAccess.CanModifyContent))

        Dim target = TempFile()
        ' The target is deleted first, so File.Exists being false shows that the failed Save did
        ' not create it.
        File.Delete(target)
        Assert.Equal("Error while saving the PDF file", Fails(Sub() pdf.Save(target)))
        Assert.False(File.Exists(target))
    End Sub

    <Fact>
    Public Sub SavesAPdfThatHasNoInformationDictionary()
        Dim pdf As New ClsPDF(Sample(withInfo:=False))
        ' Without an /Info entry, fields read as empty, and setting one makes Save write a new
        ' dictionary.
        Assert.Equal("", pdf.DocumentInformation.Title)
        pdf.DocumentInformation.Title = "T2"
        ' Rotation_0 set on page 2 must be written, replacing its own 180.
        pdf(2).Rotation = PageRotationTypes.Rotation_0
        pdf = New ClsPDF(Saved(pdf))
        Assert.Equal("T2", pdf.DocumentInformation.Title)
        Assert.Equal(PageRotationTypes.Rotation_0, pdf(2).Rotation)
    End Sub
End Class
