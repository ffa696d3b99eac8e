' Extracts the plain text of a PDF file with iTextSharp, page by page in page order.
Option Strict On
Option Explicit On
Imports System.IO
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.parser

Namespace Services.Search
Public Class ITextSharpController

    Public Shared Function GetText(ByVal pdfPath As String) As String
        Dim text As String
        Using reader As New PdfReader(pdfPath)
            Using pdfString As StringWriter = New StringWriter()
                ' iTextSharp numbers pages from 1, so the loop runs from 1 through NumberOfPages,
                ' and each page's text is followed by a line break.
                Dim currentPageIndex As Integer = 1
                While currentPageIndex <= reader.NumberOfPages
                    pdfString.WriteLine(PdfTextExtractor.GetTextFromPage(reader, currentPageIndex, New SimpleTextExtractionStrategy()))
                    currentPageIndex += 1
                End While
                text = pdfString.ToString()
            End Using
        End Using
        Return text
    End Function

End Class
End Namespace
