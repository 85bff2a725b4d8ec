Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Xunit

''' <summary>
''' Exercises rdPdfTemplate end to end, both listing a template's field names and making filled PDFs
''' from a definition and data. Each test writes a one-page template with sMakeTemplate, runs
''' subMake the way a caller loads XML, then reopens the output with PdfReader to check field
''' values, which fields remain, or page text through sPageText. xUnit builds a new instance per
''' test, so each test gets its own temp folder in msFolder.
''' </summary>
Public Class rdPdfTemplateTests

    Private msFolder As String = Directory.CreateTempSubdirectory().FullName

    <Fact>
    Public Sub ListsFriendlyFieldNames()
        Dim sTemplate As String = sMakeTemplate(Path.Combine(msFolder, "t.pdf"), "Name", "Name_1", "f[0].p[0].Addr[0]", "f[0].p[0].Addr[1]", "f[0].p[0].City[0]", "f[0].p[0].OldCity[1]")
        Dim sNames = Function(bPreserveCopies As Boolean) New rdPdfTemplate().xmlGetPdfFormFields(sTemplate, bPreserveCopies).SelectNodes("/PdfFormFields/PdfFormField/@Name").Cast(Of XmlNode).Select(Function(n) n.Value)

        ' With True, the suffixed copy Name_1 and the bracketed indexes fold into one sorted entry
        ' per base name.
        Assert.Equal({"Addr", "City", "Name", "OldCity"}, sNames(True))
        ' With False each copy stays; a lone [0] index is dropped (City), while Addr's two copies
        ' and OldCity's [1] keep a ".n" suffix.
        Assert.Equal({"Addr.0", "Addr.1", "City", "Name", "Name_1", "OldCity.1"}, sNames(False))
    End Sub

    <Fact>
    Public Sub FillsOneForm()
        Dim sOutput As String = Path.Combine(msFolder, "out.pdf")
        ' Fixes the culture so "#,##0.00" turns 1234.5 into "1,234.50" and the numbers in the IIF
        ' expression parse with a dot.
        CultureInfo.CurrentCulture = New CultureInfo("en-US")
        subMake(<PdfDefinition PdfFormOutputFilename=<%= sOutput %>>
                    <PdfForm PdfFormTemplateFilename=<%= sMakeTemplate(Path.Combine(msFolder, "t.pdf"), "Name", "Name_1", "f[0].p[0].LastName[0]", "Price(USD)", "Amount", "Total", "Note") %> PdfFormMode="OneForm">
                        <PdfFormField Name="Name" Value="@Data.First~"/>
                        <PdfFormField Name="Price(USD)" Value="@Data.Amount~"/>
                        <PdfFormField Name="Amount" Value="@Data.Amount~" Format="#,##0.00" Flatten="True"/>
                        <PdfFormField Name="Total" Value="=IIF(@Data.Amount~ > 1000, 'big', 'small')"/>
                        <PdfFormField Name="Note" Value="=@Data.Amount~ *"/>
                    </PdfForm>
                </PdfDefinition>,
                <Data><Row First="Ada" Amount="1234.5"/><Row First="Alan" Amount="99"/></Data>)

        Dim reader As New PdfReader(sOutput)
        ' OneForm puts each data row into its own copy of a field, so the second row fills Name_1;
        ' the prefixed LastName field matches no definition name and stays "".
        Assert.Equal("Ada", reader.AcroFields.GetField("Name"))
        Assert.Equal("Alan", reader.AcroFields.GetField("Name_1"))
        Assert.Equal("", reader.AcroFields.GetField("f[0].p[0].LastName[0]"))
        Assert.Equal("1234.5", reader.AcroFields.GetField("Price(USD)"))
        Assert.Equal("big", reader.AcroFields.GetField("Total"))
        ' "=1234.5 *" is not a valid expression; the test expects "???" in that field rather than
        ' a failed run.
        Assert.Equal("???", reader.AcroFields.GetField("Note"))
        ' Flatten="True" removes Amount from the field list, and its formatted value shows up as a
        ' parenthesised literal string in the page content.
        Assert.False(reader.AcroFields.Fields.ContainsKey("Amount"))
        Assert.Contains("(1,234.50)", sPageText(reader, 1))
    End Sub

    <Fact>
    Public Sub FillsOneFormPerDataRow()
        Dim sOutput As String = Path.Combine(msFolder, "out.pdf")
        subMake(<PdfDefinition PdfFormOutputFilename=<%= sOutput %>>
                    <PdfForm PdfFormTemplateFilename=<%= sMakeTemplate(Path.Combine(msFolder, "t.pdf"), "Name", "Total") %> PdfFormMode="OneFormPerDataRow" FlattenFields="True">
                        <PdfFormField Name="Name" Value="@Data.First~"/>
                        <PdfFormField Name="Total" Value="=@Data.Amount~ + 1"/>
                    </PdfForm>
                </PdfDefinition>,
                <Data><Row First="Ada" Amount="1"/><rdDataLayers/><Row First="Alan" Amount="2"/></Data>)

        Dim reader As New PdfReader(sOutput)
        ' The rdDataLayers element between the rows is not counted, so two rows give two pages;
        ' Total is Amount + 1, so 1 gives 2 and 2 gives 3.
        Assert.Equal(2, reader.NumberOfPages)
        ' FlattenFields="True" on the PdfForm flattens every field.
        Assert.Empty(reader.AcroFields.Fields)
        Dim sPage1 As String = sPageText(reader, 1)
        Dim sPage2 As String = sPageText(reader, 2)
        Assert.Contains("(Ada)", sPage1)
        Assert.Contains("(2)", sPage1)
        Assert.DoesNotContain("(Alan)", sPage1)
        Assert.Contains("(Alan)", sPage2)
        Assert.Contains("(3)", sPage2)

        ' A per-field flatten reaches the prefixed form field too.
        subMake(<PdfDefinition PdfFormOutputFilename=<%= sOutput %>>
                    <PdfForm PdfFormTemplateFilename=<%= sMakeTemplate(Path.Combine(msFolder, "t.pdf"), "f[0].p[0].Name[0]", "Total") %> PdfFormMode="OneFormPerDataRow">
                        <PdfFormField Name="Name" Value="@Data.First~" Flatten="True"/>
                    </PdfForm>
                </PdfDefinition>,
                <Data><Row First="Ada"/></Data>)
        reader = New PdfReader(sOutput)
        ' Total has no PdfFormField and no Flatten flag, so it stays a live field.
        Assert.Equal({"Total"}, reader.AcroFields.Fields.Keys)
        Assert.Contains("(Ada)", sPageText(reader, 1))
    End Sub

    <Fact>
    Public Sub RejectsBadDefinitionsAndData()
        Dim sTemplate As String = sMakeTemplate(Path.Combine(msFolder, "t.pdf"), "Name")
        Dim sOutput As String = Path.Combine(msFolder, "out.pdf")
        ' Builds a definition with no fields and returns the message; Assert.Throws(Of Exception)
        ' passes only for that exact type, not a subclass.
        Dim sMessage = Function(sTemplateName As String, sOutputName As String, sMode As String, xData As XElement) Assert.Throws(Of Exception)(
            Sub() subMake(<PdfDefinition PdfFormOutputFilename=<%= sOutputName %>>
                              <PdfForm PdfFormTemplateFilename=<%= sTemplateName %> PdfFormMode=<%= sMode %>/>
                          </PdfDefinition>, xData)).Message

        ' OneFormPerPage is not one of the modes the template accepts.
        Assert.Contains("Invalid PdfFormMode", sMessage(sTemplate, sOutput, "OneFormPerPage", <Data><Row/></Data>))
        Assert.Contains("""nowhere.pdf"" does not exist", sMessage("nowhere.pdf", sOutput, "OneForm", <Data><Row/></Data>))
        Assert.Contains("Invalid PDF output filename", sMessage(sTemplate, "", "OneForm", <Data><Row/></Data>))
        ' <Data/> has no rows at all.
        Assert.Contains("data source is empty", sMessage(sTemplate, sOutput, "OneFormPerDataRow", <Data/>))
        ' None of the rejected runs left an output file behind.
        Assert.False(File.Exists(sOutput))
    End Sub

    <Fact>
    Public Sub FindsTemplateInSupportFolder()
        ' A fresh name keeps this template apart from others in the shared _Templates folder under
        ' the build output.
        Dim sName As String = Guid.NewGuid().ToString() & ".pdf"
        Dim sOutput As String = Path.Combine(msFolder, "out.pdf")
        Directory.CreateDirectory(Path.Combine(AppContext.BaseDirectory, "_Templates"))
        sMakeTemplate(Path.Combine(AppContext.BaseDirectory, "_Templates", sName), "Name")

        ' Only a bare file name is given, and no PdfFormMode, so the run relies on the template
        ' being found in _Templates under the program's base directory.
        subMake(<PdfDefinition PdfFormOutputFilename=<%= sOutput %>>
                    <PdfForm PdfFormTemplateFilename=<%= sName %>><PdfFormField Name="Name" Value="@Data.First~"/></PdfForm>
                </PdfDefinition>,
                <Data><Row First="Ada"/></Data>)

        Assert.Equal("Ada", New PdfReader(sOutput).AcroFields.GetField("Name"))
    End Sub

    '''<summary>Loads the definition and data as a caller does and makes the PDF.</summary>
    Private Sub subMake(ByVal xDefinition As XElement, ByVal xData As XElement)
        Dim xmlDefinition As New XmlDocument
        Dim xmlData As New XmlDocument
        ' The XElement literals are turned into XmlDocument objects through their text, because
        ' subMakePdf takes XmlDocument nodes.
        xmlDefinition.LoadXml(xDefinition.ToString())
        xmlData.LoadXml(xData.ToString())
        Call New rdPdfTemplate().subMakePdf(xmlDefinition.DocumentElement, xmlData)
    End Sub

    '''<summary>Writes a one-page template with a text field for each name.</summary>
    Private Function sMakeTemplate(ByVal sPath As String, ByVal ParamArray sFieldNames() As String) As String
        Dim doc As New Document(PageSize.A4)
        Dim writer As PdfWriter = PdfWriter.GetInstance(doc, New FileStream(sPath, FileMode.Create))
        doc.Open()
        doc.Add(New Paragraph("Template"))
        For i As Integer = 0 To sFieldNames.Length - 1
            ' Field i spans y from 700 - 40i to 720 - 40i, so i = 2 gives 620 to 640; each field
            ' is 20 points tall with a 20-point gap below.
            writer.AddAnnotation(New TextField(writer, New Rectangle(50, 700 - i * 40, 300, 720 - i * 40), sFieldNames(i)).GetTextField())
        Next
        ' Closing the document also closes the writer and its FileStream, so the file is complete
        ' before tests read it.
        doc.Close()
        Return sPath
    End Function

    '''<summary>The raw content of a page, with that of the form XObjects it draws, where
    '''flattened fields show their text.</summary>
    Private Function sPageText(ByVal reader As PdfReader, ByVal nPage As Integer, Optional ByVal xobject As PrStream = Nothing) As String
        ' At the top level this is the page dictionary; in a recursive call it is the XObject
        ' stream, whose own dictionary holds its resources.
        Dim content As PdfDictionary = If(xobject, reader.GetPageN(nPage))
        ' Latin1 maps each byte to one character, so literal strings such as "(Ada)" come through
        ' unchanged.
        Dim sText As String = Encoding.Latin1.GetString(If(xobject Is Nothing, reader.GetPageContent(nPage), PdfReader.GetStreamBytes(xobject)))
        Dim xobjects As PdfDictionary = content.GetAsDict(PdfName.Resources)?.GetAsDict(PdfName.Xobject)
        If xobjects IsNot Nothing Then
            For Each key As PdfName In xobjects.Keys
                ' Each XObject's content is appended recursively, so XObjects drawn inside other
                ' XObjects are included too.
                sText &= sPageText(reader, nPage, PdfReader.GetPdfObject(xobjects.Get(key)))
            Next
        End If
        Return sText
    End Function

End Class
