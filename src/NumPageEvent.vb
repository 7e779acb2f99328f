' Draws a small gray italic "Page N" footer at the bottom right of each PDF page. GenererPDF
' registers it on the writer, and iTextSharp calls OnEndPage as each page is finished.
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Public Class NumPageEvent
    Inherits PdfPageEventHelper

    Private police As iTextSharp.text.Font = FontFactory.GetFont("Arial", 9, iTextSharp.text.Font.ITALIC, BaseColor.GRAY)

    Public Overrides Sub OnEndPage(ByVal writer As PdfWriter, ByVal document As Document)
        Dim cb As PdfContentByte = writer.DirectContent

        Dim texte As String = "Page " & writer.PageNumber.ToString()

        ' Coordonnées : bas droite
        Dim x As Single = document.PageSize.Width - document.RightMargin
        ' The footer sits halfway into the bottom margin, below the page content.
        Dim y As Single = document.BottomMargin / 2

        ' Alignement à droite
        ColumnText.ShowTextAligned(
            cb,
            PdfContentByte.ALIGN_RIGHT,
            New Phrase(texte, police),
            x,
            y,
            0)
    End Sub
End Class
