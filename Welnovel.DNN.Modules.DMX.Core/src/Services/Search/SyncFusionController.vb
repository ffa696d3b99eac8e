' Extracts a PDF file's text with Syncfusion, one line per page in page order.
Imports Syncfusion.Pdf.Parsing

Namespace Services.Search
    Public Class SyncFusionController
        Public Shared Function GetText(ByVal pdfPath As String) As String

            Dim Document As New PdfLoadedDocument(pdfPath)

            Try
                Dim StrBuilder As New System.Text.StringBuilder
                For Each page As Syncfusion.Pdf.PdfPageBase In Document.Pages
                    StrBuilder.AppendLine(page.ExtractText())
                Next
                Return StrBuilder.ToString()
            Finally
                ' The document is closed here even if page extraction throws.
                Document.Close(True)
            End Try

        End Function
    End Class
End Namespace
