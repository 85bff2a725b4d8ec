' Fills a PDF form template through Aspose.Pdf Facades, using values from an XML data source and
' an XML form definition whose PdfFormField elements carry Name, Value, Format and Flatten
' attributes. subMakePdf collects those elements, subInitialize resolves the template and output
' filenames and the mode, and then the mode picks a path. "OneForm" fills one Form directly with
' FillField. "OneFormPerDataRow" builds a DataTable with one row per data element and hands it to
' AutoFiller. In both paths, FieldProcessor maps each definition name to matching form fields,
' including copies, and sGetFieldValue turns each field's suffix into an XPath into the data. The
' fields pdfForm, xmlFormFields, dtFormData and mUnFlattenedFields are shared, so subMakePdf must
' set them before subFillForm and subFillFields read them.
Imports System.Xml
Imports Aspose.Pdf
Imports Aspose.Pdf.Facades
Imports System.IO
Imports System.Text
Imports System.Data

Public Class rdPdfTemplate

    Private evl As New rdScriptEvaluator
    Private st As New rdState
    Private xmlFormFields As XmlNodeList = Nothing
    Private pdfForm As Form = Nothing
    Private dtFormData As DataTable = Nothing
    Private dccColumns As DataColumnCollection = Nothing
    Private dcrRows As DataRowCollection = Nothing
    ''' <summary>
    ''' Used only in "OneFormPerDataRow". It starts as every form field name, and names of fields to
    ''' flatten are removed from it. Whatever remains becomes AutoFiller.UnFlattenFields.
    ''' </summary>
    Private mUnFlattenedFields As ArrayList = Nothing
    Private mbFlattenFields As Boolean = False
    ''' <summary>
    ''' Default mode, replaced only when the PdfFormMode attribute is non-empty.
    ''' </summary>
    Private msPdfFormMode As String = "OneForm"
    Private msPdfFormInputFilename As String
    Private msPdfFormOutputFilename As String

    ''' <summary>
    ''' Builds the license XML in memory and passes it to Aspose.Pdf.License as a stream, so no
    ''' license file is read from disk.
    ''' </summary>
    Public Sub New()
        Dim sLicenseString As String = "<?xml version=""1.0"" encoding=""utf-8""?><License>YOUR_ASPOSE_PDF_LICENSE_HERE</License>"
        Dim startMemoryStream As MemoryStream
        Dim by1 As Byte() = Encoding.UTF8.GetBytes(sLicenseString)

        startMemoryStream = New MemoryStream(by1)

        Dim startStreamReader As New StreamReader(startMemoryStream, Encoding.UTF7)

        Dim license As New Aspose.Pdf.License

        license.SetLicense(startStreamReader.BaseStream)


    End Sub

    ''' <summary>
    ''' Returns sorted, de-duplicated friendly names as &lt;PdfFormFields&gt;&lt;PdfFormField
    ''' Name="..."/&gt;...&lt;/PdfFormFields&gt;. The template is opened only to read its field
    ''' names and is closed before the XML is built.
    ''' </summary>
    Public Function xmlGetPdfFormFields(ByVal sPdfFormFilename As String, ByVal bPreserveCopies As Boolean) As XmlDocument
        Dim xmlDocument As New XmlDocument
        Dim arrFormFields As ArrayList
        Dim fp As FieldProcessor
        Dim formExtractor As Form
        Dim i As Integer
        Dim xmlFormField As XmlElement

        subSetInputFormFilename(sPdfFormFilename)
        formExtractor = New Form(msPdfFormInputFilename)

        fp = New FieldProcessor(formExtractor.FieldNames)
        arrFormFields = New ArrayList(fp.arrGetFriendlyFieldNames(bPreserveCopies))
        formExtractor.Close()

        xmlDocument.LoadXml("<PdfFormFields />")

        For i = 0 To arrFormFields.Count - 1
            xmlFormField = xmlDocument.DocumentElement.AppendChild(xmlDocument.CreateElement("PdfFormField"))
            xmlFormField.SetAttribute("Name", arrFormFields(i))
        Next

        xmlGetPdfFormFields = xmlDocument

    End Function

    Public Sub subMakePdf(ByVal xmlFormDefinition As XmlElement, ByVal xmlDataSource As XmlDocument)
        ' An XPath starting with "//" searches the whole owner document, not just the descendants
        ' of xmlFormDefinition.
        xmlFormFields = xmlFormDefinition.SelectNodes("//PdfForm/PdfFormField")

        subInitialize(xmlFormDefinition)

        ' The comparison is case-sensitive, so a value such as "oneform" throws.
        Select Case msPdfFormMode
            Case "OneForm"
                subCreateSinglePdfForm(xmlDataSource)
            Case "OneFormPerDataRow"
                subCreateMergedPdfForm(xmlDataSource)
            Case Else
                Throw New Exception("Invalid PdfFormMode.  Must be ""OneForm"" or ""OneFormPerDataRow"".")
        End Select

    End Sub

    Private Sub subInitialize(ByVal xmlFormDefinition As XmlElement)
        Dim xmlPdfForm As XmlElement

        xmlPdfForm = xmlFormDefinition.SelectSingleNode("//PdfForm")
        subSetInputFormFilename(xmlPdfForm.GetAttribute("PdfFormTemplateFilename"))
        ' The output name comes from the owner document's root element, not from PdfForm. If the
        ' value returned by st.sReplaceTokens is empty, the method stops here.
        msPdfFormOutputFilename = st.sReplaceTokens(xmlFormDefinition.OwnerDocument.DocumentElement.GetAttribute("PdfFormOutputFilename"), False, Nothing, "", False, Nothing, False, False, Nothing)
        If msPdfFormOutputFilename.Length = 0 Then
            Throw New Exception("Invalid PDF output filename.  Please report this error.")
        End If

        ' Flattening of all fields is on only when the processed attribute equals exactly "True".
        mbFlattenFields = (st.sReplaceTokens(xmlPdfForm.GetAttribute("FlattenFields"), False, Nothing, "", False, Nothing, False, False, Nothing) = "True")
        If xmlPdfForm.GetAttribute("PdfFormMode") <> "" Then
            msPdfFormMode = st.sReplaceTokens(xmlPdfForm.GetAttribute("PdfFormMode"), False, Nothing, "", False, Nothing, False, False, Nothing)
        End If

    End Sub

    '''<summary>Set Form input filename.</summary>
    Private Sub subSetInputFormFilename(ByVal sFormLocation As String)
        Dim sFormFilename As String

        msPdfFormInputFilename = st.sReplaceTokens(sFormLocation, False, Nothing, "", False, Nothing, False, False, Nothing)
        ' A path that does not exist as given is retried through rdSupportFile.getLocalPath as a
        ' template support file. The method throws only when neither path exists.
        If Not File.Exists(msPdfFormInputFilename) Then
            sFormFilename = rdSupportFile.getLocalPath(msPdfFormInputFilename, rdState.sGetPhysicalPath, rdSupportFile.SupportFileType.Template, Path.DirectorySeparatorChar, "")

            If File.Exists(sFormFilename) Then
                msPdfFormInputFilename = sFormFilename
            Else
                Throw New Exception("PdfFormTemplateFilename """ & msPdfFormInputFilename & """ does not exist.")
            End If

        End If

    End Sub

    '''<summary>Create a single pdf file.</summary>
    Private Sub subCreateSinglePdfForm(ByVal xmlDataSource As XmlDocument)

        ' Opened with both input and output names, so Save writes the filled copy and leaves the
        ' template unchanged.
        pdfForm = New Form(msPdfFormInputFilename, msPdfFormOutputFilename)
        subFillForm(xmlDataSource.DocumentElement)

        ' Global flattening runs after filling. subFillForm ignores per-field Flatten in this
        ' case.
        If mbFlattenFields Then pdfForm.FlattenAllFields()

        pdfForm.Save()
    End Sub

    Private Sub subCreateMergedPdfForm(ByVal xmlDataSource As XmlDocument)
        Dim sFieldName As String
        Dim xelDataSourceRow As XmlElement
        Dim afMergedDocuments As AutoFiller

        mUnFlattenedFields = New ArrayList
        dtFormData = New DataTable("FormData")
        dccColumns = dtFormData.Columns
        ' An empty data source would give AutoFiller a table with no rows, so the method rejects
        ' it here.
        If xmlDataSource.DocumentElement.ChildNodes.Count = 0 Then
            Throw New Exception("OneFormPerDataRow is selected and the data source is empty.")
        End If
        dcrRows = dtFormData.Rows
        pdfForm = New Form(msPdfFormInputFilename)

        ' Populate the data table's columns
        For Each sFieldName In pdfForm.FieldNames
            mUnFlattenedFields.Add(sFieldName)
            dccColumns.Add(sFieldName, GetType(String))
        Next

        For Each xelDataSourceRow In xmlDataSource.DocumentElement.ChildNodes
            ' Each child except rdDataLayers adds a row first, because subFillFields always writes
            ' to the last row of the table.
            If xelDataSourceRow.Name <> "rdDataLayers" Then
                dcrRows.Add(dtFormData.NewRow)
                subFillForm(xelDataSourceRow)
            End If
        Next
        ' In this mode pdfForm only supplies field names, and it is closed before AutoFiller reads
        ' the same template.
        pdfForm.Close()

        ' When FlattenFields is on, UnFlattenFields is left unset, so the removals made per row
        ' have no effect on the output.
        If mbFlattenFields Then mUnFlattenedFields = Nothing

        afMergedDocuments = New AutoFiller()
        afMergedDocuments.InputFileName = msPdfFormInputFilename
        afMergedDocuments.OutputFileName = msPdfFormOutputFilename
        If Not IsNothing(mUnFlattenedFields) Then
            afMergedDocuments.UnFlattenFields = mUnFlattenedFields.ToArray(GetType(String))
        End If

        afMergedDocuments.ImportDataTable(dtFormData)
        afMergedDocuments.Save()

    End Sub

    Private Sub subFillForm(ByVal xmlData As XmlElement)
        Dim pf As PdfFormField
        Dim xmlFormField As XmlElement
        Dim i As Integer
        Dim ffField As FormFieldFacade

        ' Runs once per definition field for each data element, so in "OneFormPerDataRow" each row
        ' repeats this loop.
        For Each xmlFormField In xmlFormFields

            pf = New PdfFormField
            pf.Name = xmlFormField.GetAttribute("Name")
            pf.Value = xmlFormField.GetAttribute("Value")
            If xmlFormField.GetAttribute("Format") <> "" Then
                pf.Format = xmlFormField.GetAttribute("Format")
            End If

            ' A field's own Flatten attribute is honoured only when global flattening is off.
            If xmlFormField.GetAttribute("Flatten") = "True" AndAlso Not mbFlattenFields Then
                pf.IsFlattened = True
            Else
                pf.IsFlattened = False
            End If
            subFillFields(pf, xmlData)

            If pf.IsFlattened Then
                If msPdfFormMode = "OneForm" Then
                    ' Flattens only the first form field whose facade Caption equals the
                    ' definition name. Copies that match by name pattern alone stay unflattened
                    ' here.
                    For i = 0 To pdfForm.FieldNames.Length - 1
                        ffField = pdfForm.GetFieldFacade(pdfForm.FieldNames(i))
                        If ffField.Caption = pf.Name Then
                            pdfForm.FlattenField(pdfForm.FieldNames(i))
                            Exit For
                        End If
                    Next
                Else
                    ' subFillFields has taken the matching form fields out of the list.
                    ' ArrayList.Remove does nothing when the name is already gone, so
                    ' repeating this for each row is harmless.
                    mUnFlattenedFields.Remove(pf.Name)
                End If
            End If
        Next

    End Sub

    Private Sub subFillFields(ByVal pf As PdfFormField, ByVal xmlData As XmlElement)
        Dim fp As FieldProcessor
        Dim sKey As String

        ' A new FieldProcessor is needed for each call, because subProcessField inserts the name
        ' into its pattern strings. Reusing one would put a second name into the same patterns.
        fp = New FieldProcessor(pdfForm.FieldNames)
        fp.subProcessField(pf.Name)

        For Each sKey In fp.FieldList.Keys
            If msPdfFormMode = "OneForm" Then
                pdfForm.FillField(sKey, sGetFieldValue(fp.FieldList(sKey), pf, xmlData))
            Else
                dtFormData.Rows(dtFormData.Rows.Count - 1).Item(sKey) = sGetFieldValue(fp.FieldList(sKey), pf, xmlData)
                If pf.IsFlattened Then mUnFlattenedFields.Remove(sKey)
            End If
        Next
    End Sub

    Private Function sGetFieldValue(ByVal sFieldSuffix As String, ByVal pf As PdfFormField, ByVal xmlData As XmlElement) As String
        Dim sXPath As String = Nothing
        Dim sValue As String = Nothing
        Dim xnod As XmlNode = Nothing

        ' A suffix with no dot, such as " " for the field itself, points at the data root's first
        ' child in "OneForm" and at the row element itself in "OneFormPerDataRow". A dotted suffix
        ' is turned into a path instead.
        If sFieldSuffix.IndexOf(".") = -1 And msPdfFormMode = "OneForm" Then
            sXPath = "./*[1]"
        ElseIf sFieldSuffix.IndexOf(".") = -1 And msPdfFormMode = "OneFormPerDataRow" Then
            sXPath = "."
        Else
            sXPath = sGetXPath(sFieldSuffix, xmlData)
        End If

        If Not IsNothing(sXPath) Then
            xnod = xmlData.SelectSingleNode(sXPath)
        End If

        ' xnod is the context node passed to st.sReplaceTokens. If the result starts with "=", the
        ' rest is evaluated by evl.Eval, and any exception makes the value "???".
        sValue = st.sReplaceTokens(pf.Value, False, xnod, "", False, Nothing, False, False, Nothing)
        If sValue.StartsWith("=") Then
            Try
                sValue = evl.Eval(sValue.Substring(1), Nothing, -1)
            Catch ex As Exception
                sValue = "???"
            End Try
        End If

        ' pf.Format stays Nothing unless the Format attribute was non-empty, so formatting is
        ' optional.
        If Not IsNothing(pf.Format) Then
            sValue = rdUtility.sFormatValue(sValue, pf.Format, True, False)
        End If

        sGetFieldValue = sValue

    End Function

    Private Function sGetXPath(ByVal sFieldSuffix As String, ByVal xmlData As XmlElement) As String
        Dim nNode As Integer
        Dim arrIndex As ArrayList = Nothing
        Dim sXPath As String = String.Empty

        arrIndex = arrGetIndexArray(sFieldSuffix)

        For Each nNode In arrIndex
            sXPath = sXPath & "/*[" & (nNode + 1) & "]"
        Next

        sXPath = "." & sXPath
        sGetXPath = sXPath

    End Function

    ''' <summary>
    ''' Takes the digits after each dot, starting from the right. For ".1.2", the first pass reads 2
    ''' and leaves ".1", the next reads 1 and leaves "", and the list [2,1] is reversed to [1,2]. A
    ''' segment that is not numeric makes CInt throw.
    ''' </summary>
    Private Function arrGetIndexArray(ByVal sFieldSuffix As String) As ArrayList
        Dim arrFieldSequence As New ArrayList
        Dim nValue As Integer = 0
        Dim nPosition As Integer = 0

        Do While sFieldSuffix.LastIndexOf(".") <> -1
            nPosition = sFieldSuffix.LastIndexOf(".") + 1
            nValue = CInt(sFieldSuffix.Substring(nPosition, sFieldSuffix.Length - nPosition))
            arrFieldSequence.Add(nValue)
            sFieldSuffix = sFieldSuffix.Substring(0, nPosition - 1)
        Loop

        arrFieldSequence.Reverse()

        arrGetIndexArray = arrFieldSequence

    End Function

End Class
