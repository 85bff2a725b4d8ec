' Stand-in for Aspose.PDF's License. It holds no key and accepts none: every licence is refused,
' so every page that Form.Save and AutoFiller.Save write carries the evaluation line.
Imports iTextSharp.text.pdf

Namespace Aspose.Pdf

    Public Class License

        Private Const EvaluationLine As String = "Evaluation copy: no licence applied"

        '''<summary>Refuses every licence; the library stays unlicensed.</summary>
        Public Sub SetLicense(ByVal licenseStream As Stream)
        End Sub

        '''<summary>Writes the evaluation line at the foot of every page.</summary>
        Friend Shared Sub subStampEvaluationLine(ByVal stamper As PdfStamper)
            Dim font As BaseFont = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.WINANSI, BaseFont.NOT_EMBEDDED)
            Dim cb As PdfContentByte

            For nPage As Integer = 1 To stamper.Reader.NumberOfPages
                cb = stamper.GetOverContent(nPage)
                cb.BeginText()
                cb.SetFontAndSize(font, 8)
                cb.ShowTextAligned(PdfContentByte.ALIGN_LEFT, EvaluationLine, 10, 10, 0)
                cb.EndText()
            Next
        End Sub

    End Class

End Namespace
