Imports System.IO
Imports System.Text

''' <summary>
''' Writes small PDF files with a classic cross-reference table.
''' </summary>
Friend Module TestPdf
    Friend ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Friend Const Catalog As String = "<< /Type /Catalog /Pages 2 0 R >>"
    Friend Const OnePageTree As String = "<< /Type /Pages /Kids [3 0 R] /Count 1 /MediaBox [0 0 200 200] >>"
    Friend Const OnePage As String = "<< /Type /Page /Parent 2 0 R >>"

    ''' <summary>
    ''' Every file made by TempFile, which PdfTests.Dispose deletes after each test.
    ''' </summary>
    Friend ReadOnly TempFiles As New List(Of String)

    Friend Function TempFile() As String
        Dim path = IO.Path.GetTempFileName()
        TempFiles.Add(path)
        Return path
    End Function

    ''' <summary>
    ''' objects(i) becomes object i + 1; trailer holds the trailer entries other than /Size.
    ''' </summary>
    Friend Function Build(trailer As String, ParamArray objects As String()) As String
        Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i = 0 To objects.Length - 1
            offsets.Add(sb.Length)
            sb.Append($"{i + 1} 0 obj{vbLf}{objects(i)}{vbLf}endobj{vbLf}")
        Next
        Dim xref = sb.Length
        sb.Append($"xref{vbLf}0 {objects.Length + 1}{vbLf}0000000000 65535 f {vbLf}")
        For Each offset In offsets
            sb.Append($"{offset:D10} 00000 n {vbLf}")
        Next
        sb.Append($"trailer{vbLf}<< /Size {objects.Length + 1} {trailer} >>{vbLf}startxref{vbLf}{xref}{vbLf}%%EOF{vbLf}")
        Dim path = TempFile()
        File.WriteAllText(path, sb.ToString(), Latin1)
        Return path
    End Function

    ''' <summary>
    ''' Two pages: page 1 under an inner Pages node, with a content stream and one annotation;
    ''' page 2 with its own Rotate, UserUnit and MediaBox. The root node holds MediaBox and Rotate.
    ''' </summary>
    Friend Function Sample(Optional withInfo As Boolean = True) As String
        Return Build(If(withInfo, "/Root 1 0 R /Info 7 0 R", "/Root 1 0 R"),
            Catalog,
            "<< /Type /Pages /Kids [3 0 R 5 0 R] /Count 2 /MediaBox [0 0 612 792] /Rotate 90 >>",
            "<< /Type /Pages /Parent 2 0 R /Kids [4 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 3 0 R /Contents 6 0 R /Resources << /ProcSet [/PDF] /Name (Main) /Tag <41> /Note () /Shading << >> /Pattern 9 2 R /Flag true >> /Annots [8 0 R] >>",
            "<< /Type /Page /Parent 2 0 R /Rotate 180 /UserUnit 2 /MediaBox [0 0 300 400] >>",
            "<< /Length 9 >>" & vbLf & "stream" & vbLf & "q 0 0 m Q" & vbLf & "endstream",
            "<< /Title (Report \(draft\)) /Author (Ann) /Subject (Tests) /Keywords (pdf vb) /Creator (Writer) /Producer (Maker) /CreationDate (D:20200102030405) >>",
            "<< /Type /Annot /Subtype /Text /Rect [10 10 20 20] /Contents (Old) >>")
    End Function
End Module
