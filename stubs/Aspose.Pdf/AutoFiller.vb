' Stand-in for Aspose.PDF's Facades.AutoFiller: fills one copy of a PDF form per data row with
' iTextSharp.LGPLv2.Core and appends the copies into one file.
Imports iTextSharp.text.pdf

Namespace Aspose.Pdf.Facades

    Public Class AutoFiller

        Private mTable As DataTable

        Public Property InputFileName As String
        Public Property OutputFileName As String
        '''<summary>The fields left unflattened; when Nothing, all are flattened.</summary>
        Public Property UnFlattenFields As String()

        Public Sub ImportDataTable(ByVal table As DataTable)
            mTable = table
        End Sub

        Public Sub Save()
            Dim copier As New PdfCopyFields(New FileStream(OutputFileName, FileMode.Create))
            Dim frm As Form
            Dim buffer As MemoryStream

            For Each row As DataRow In mTable.Rows
                frm = New Form(InputFileName)
                For Each column As DataColumn In mTable.Columns
                    frm.FillField(column.ColumnName, If(IsDBNull(row(column)), "", row(column)))
                Next
                If IsNothing(UnFlattenFields) Then
                    frm.FlattenAllFields()
                Else
                    For Each sFieldName As String In frm.FieldNames
                        If Array.IndexOf(UnFlattenFields, sFieldName) = -1 Then frm.FlattenField(sFieldName)
                    Next
                End If
                buffer = New MemoryStream
                frm.subWrite(buffer)
                copier.AddDocument(New PdfReader(buffer.ToArray()))
            Next
            copier.Close()
        End Sub

    End Class

End Namespace
