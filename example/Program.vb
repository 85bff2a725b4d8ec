''' <summary>
''' The library's example: "fields template.pdf True|False" prints a template's field list,
''' "make definition.xml data.xml" writes the PDF that the definition names.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        Dim xmlDefinition As New XmlDocument
        Dim xmlData As New XmlDocument

        Try
            Select Case args(0)
                Case "fields"
                    Call New rdPdfTemplate().xmlGetPdfFormFields(args(1), CBool(args(2))).Save(Console.Out)
                    Console.WriteLine()
                Case "make"
                    xmlDefinition.Load(args(1))
                    xmlData.Load(args(2))
                    Call New rdPdfTemplate().subMakePdf(xmlDefinition.DocumentElement, xmlData)
                Case Else
                    Throw New Exception("Usage: fields <template.pdf> <True|False> | make <definition.xml> <data.xml>")
            End Select
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function

End Module
