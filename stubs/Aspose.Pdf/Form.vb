' Stand-in for Aspose.PDF's Facades.Form: reads, fills and flattens a PDF form's fields with
' iTextSharp.LGPLv2.Core, and writes the result on Save.
Imports iTextSharp.text.pdf

Namespace Aspose.Pdf.Facades

    Public Class Form

        Private mReader As PdfReader
        Private msOutputFile As String
        Private msFieldNames() As String
        Private mValues As New Dictionary(Of String, String)
        Private mFlattenedFields As New List(Of String)
        Private mbFlattenAll As Boolean = False

        Public Sub New(ByVal inputFile As String)
            mReader = New PdfReader(inputFile)
            msFieldNames = New List(Of String)(mReader.AcroFields.Fields.Keys).ToArray()
        End Sub

        Public Sub New(ByVal inputFile As String, ByVal outputFile As String)
            Me.New(inputFile)
            msOutputFile = outputFile
        End Sub

        '''<summary>The full names of all the form's fields.</summary>
        Public ReadOnly Property FieldNames() As String()
            Get
                Return msFieldNames
            End Get
        End Property

        Public Function GetFieldFacade(ByVal fieldName As String) As FormFieldFacade
            Return New FormFieldFacade(mReader.AcroFields.GetFieldItem(fieldName).GetMerged(0).GetAsString(PdfName.T).ToUnicodeString())
        End Function

        Public Sub FillField(ByVal fieldName As String, ByVal value As String)
            mValues(fieldName) = value
        End Sub

        Public Sub FlattenField(ByVal fieldName As String)
            mFlattenedFields.Add(fieldName)
        End Sub

        Public Sub FlattenAllFields()
            mbFlattenAll = True
        End Sub

        '''<summary>Releases the input form without saving.</summary>
        Public Sub Close()
            mReader.Close()
        End Sub

        Public Sub Save()
            subWrite(New FileStream(msOutputFile, FileMode.Create))
        End Sub

        '''<summary>Writes the filled form to the stream and closes it.</summary>
        Friend Sub subWrite(ByVal output As Stream)
            Dim stamper As New PdfStamper(mReader, output)

            For Each kvp As KeyValuePair(Of String, String) In mValues
                stamper.AcroFields.SetField(kvp.Key, kvp.Value)
            Next
            ' Named fields are flattened alone; with none named, FormFlattening flattens all.
            If Not mbFlattenAll Then
                For Each sFieldName As String In mFlattenedFields
                    stamper.PartialFormFlattening(sFieldName)
                Next
            End If
            stamper.FormFlattening = mbFlattenAll OrElse mFlattenedFields.Count > 0
            License.subStampEvaluationLine(stamper)
            stamper.Close()
        End Sub

    End Class

End Namespace
