Imports pdflib

''' <summary>
''' Prints a PDF's version, page count, document information and each page's width and rotation.
''' Given a second path, adds a text annotation to page 1 and saves the result there.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim pdf As New ClsPDF(args(0))
        Dim info = pdf.DocumentInformation
        Console.WriteLine($"Version: {pdf.Version}")
        Console.WriteLine($"Pages: {pdf.PageCount}")
        Console.WriteLine($"Title: {info.Title}")
        Console.WriteLine($"Author: {info.Author}")
        Console.WriteLine($"Subject: {info.Subject}")
        Console.WriteLine($"Keywords: {info.Keywords}")
        Console.WriteLine($"Creator: {info.Creator}")
        Console.WriteLine($"Producer: {info.Producer}")
        Console.WriteLine($"Created: {info.CreationDate}")
        For page = 1 To CInt(pdf.PageCount)
            Console.WriteLine($"Page {page}: width {pdf(page).Width}, rotation {CInt(pdf(page).Rotation)}")
        Next

        If args.Length > 1 Then
            Dim note As New ClsPdfAnnotation(AnnotationTypes.Text)
            note.Contents = "Annotated with pdflib"
            pdf(1).AddAnnotation(note)
            pdf.Save(args(1))
            Console.WriteLine($"Saved: {args(1)}")
        Else
            pdf.Close()
        End If
    End Sub
End Module
