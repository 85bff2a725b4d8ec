' Stand-in for Aspose.PDF's Facades.FormFieldFacade: the caption of one form field.
Namespace Aspose.Pdf.Facades

    Public Class FormFieldFacade

        Private msCaption As String

        Friend Sub New(ByVal sCaption As String)
            msCaption = sCaption
        End Sub

        '''<summary>The field's own partial name (its /T).</summary>
        Public ReadOnly Property Caption() As String
            Get
                Return msCaption
            End Get
        End Property

    End Class

End Namespace
