Imports System.Text.RegularExpressions

''' <summary>
''' Maps a template's raw form field names to the data-position suffixes used to fill them. Each
''' instance keeps the field name list it was built with, and subProcessField changes the stored
''' patterns, so one instance serves one field name.
''' </summary>
Friend Class FieldProcessor
    '''<summary>The Regex object used to match form fields that were not copied.</summary>
    Private rePattern1 As Regex = Nothing
    '''<summary>The Regex object used to match copied form fields.</summary>
    Private rePattern2 As Regex = Nothing
    '''<summary>The Regex patterns used to match form fields.</summary>
    Private sFormFieldPatterns() As String = New String() {"^((\.|_)\d+)*$", "^\S+\.((\\\.|_)\d+)*\[\d+]$"}
    '''<summary>An array of Strings containing the PDF form's field names.</summary>
    Private sFormFields() As String = Nothing
    '''<summary>A Hashtable of Strings containing the datarow's processed field
    '''list.</summary>
    Private htProcessedFieldList As Hashtable = Nothing

    '''<summary>The datarow's processed field list.</summary>
    Public ReadOnly Property FieldList() As Hashtable
        Get
            Return htProcessedFieldList
        End Get
    End Property

    '''<summary>Creates the FieldProcessor object.  The field list is passed in.</summary>
    Public Sub New(ByRef sFieldNames() As String)
        Me.sFormFields = sFieldNames
        htProcessedFieldList = New Hashtable

    End Sub

    '''<summary>Return the ArrayList with the friendly field names according to
    '''a given flag.</summary>
    Public Function arrGetFriendlyFieldNames(ByVal bPreserveCopies As Boolean) As ArrayList
        Dim arrFriendlyFormFields As New ArrayList
        Dim reMatch1 As Match
        Dim reMatch2 As Match
        Dim sFormField As String
        Dim sFriendlyFormField As String

        ' Group 1 drops only the last "_n" or ".n" suffix, e.g. "Name_2" gives "Name" and
        ' "Name_1_2" gives "Name_1".
        rePattern1 = New Regex("^(.*)(\.|_)\d+$")
        ' Needs at least two bracketed prefix segments. "form1[0].page1[0].Name[1]" gives
        ' group 2 "Name" and group 3 "1".
        rePattern2 = New Regex("^(.*\[\d+]\.){2}(.*)\[(\d+)]$")

        For Each sFormField In sFormFields
            sFriendlyFormField = Nothing
            reMatch1 = rePattern1.Match(sFormField)
            reMatch2 = rePattern2.Match(sFormField)
            If Not reMatch2.Success Then
                If bPreserveCopies Then
                    If reMatch1.Success Then
                        '  not a copied form field
                        sFriendlyFormField = reMatch1.Groups(1).Value
                    Else
                        '  not a copied field - no need to do anything
                        sFriendlyFormField = sFormField
                    End If
                Else
                    sFriendlyFormField = sFormField
                End If
            Else
                '  Copied form field
                If bPreserveCopies Then
                    sFriendlyFormField = reMatch2.Groups(2).Value
                Else
                    '  Modify remaining copied fields
                    If bIsDuplicatedField(reMatch2.Groups(2).Value) Then
                        ' A repeated name keeps its index, so "Name[0]" and "Name[1]" are
                        ' listed as "Name.0" and "Name.1".
                        sFriendlyFormField = reMatch2.Groups(2).Value & "." & reMatch2.Groups(3).Value
                    Else
                        sFriendlyFormField = reMatch2.Groups(2).Value
                    End If
                End If
            End If

            ' The same friendly name can come from several form fields, so each one is listed
            ' only once.
            If Not arrFriendlyFormFields.Contains(sFriendlyFormField) And Not IsNothing(sFriendlyFormField) Then arrFriendlyFormFields.Add(sFriendlyFormField)
        Next

        'Sort the field names in alphabetical order
        arrFriendlyFormFields.Sort()

        Return arrFriendlyFormFields
    End Function

    '''<summary>Processes the incoming field and adds the matching form fields
    '''to the processed field list.</summary>
    Public Sub subProcessField(ByVal sFieldName As String)
        Dim sFormField As String

        ' Puts the escaped name right after "^". For "Name" the pattern becomes
        ' "^Name((\.|_)\d+)*$", which matches "Name", "Name_1" and "Name.1_2".
        sFormFieldPatterns(0) = sFormFieldPatterns(0).Insert(1, Regex.Escape(sFieldName))
        ' Puts the escaped name after "^\S+\.", so it matches prefixed names such as
        ' "form1[0].Name[0]" or "f[0].Name\.3[0]", but not "form1[0].LastName[0]".
        sFormFieldPatterns(1) = sFormFieldPatterns(1).Insert(6, Regex.Escape(sFieldName))

        rePattern1 = New Regex(sFormFieldPatterns(0))
        rePattern2 = New Regex(sFormFieldPatterns(1))

        For Each sFormField In sFormFields
            ' A name matching pattern 1 is never tested against pattern 2.
            If rePattern1.Match(sFormField).Success Then
                subProcessPattern1Field(sFormField, sFieldName)
            ElseIf rePattern2.Match(sFormField).Success Then
                subProcessPattern2Field(sFormField, sFieldName)
            End If
        Next
    End Sub

    '''<summary>Processes the incoming pattern 1 field and adds it to the
    '''processed field list.  Pattern 1 is the
    '''"field_name_1" type (Copy of "field_name").</summary>
    Private Sub subProcessPattern1Field(ByVal sFormFieldName As String, ByVal sDefFieldName As String)

        If sFormFieldName = sDefFieldName Then
            ' A value of " " has no ".", so sGetFieldValue reads the default node instead of
            ' an indexed one.
            htProcessedFieldList.Add(sFormFieldName, " ")
        Else
            Dim sFieldSuffix As String
            sFieldSuffix = sFormFieldName.Replace(sDefFieldName, "")
            ' "Name_1_2" gives the suffix "_1_2", which is stored as ".1.2". Hashtable.Add
            ' throws if the same form field name occurs twice.
            htProcessedFieldList.Add(sFormFieldName, sFieldSuffix.Replace("_", "."))
        End If

    End Sub

    '''<summary>Processes the incoming pattern 2 field and adds it to the
    '''processed field list.  Pattern 2 is the
    '''"field_name[0]" type (Copy of "field_name")</summary>
    Private Sub subProcessPattern2Field(ByVal sFormFieldName As String, ByVal sDefFieldName As String)
        Dim reIndexPattern As New Regex("^\S+" & Regex.Escape(sDefFieldName) & "\[(\d+)]$")
        Dim reSuffixPattern As New Regex("^\S+(" & Regex.Escape(sDefFieldName) & "((\\\.|_)\d+)+)\[\d+]$")

        If reSuffixPattern.Match(sFormFieldName).Success Then
            Dim sCopyName As String
            ' "f[0].Name\.3[0]" gives group 1 "Name\.3". That becomes "Name.3" and then the
            ' suffix ".3".
            sCopyName = reSuffixPattern.Match(sFormFieldName).Groups(1).Value.Replace("\.", ".")
            htProcessedFieldList.Add(sFormFieldName, sCopyName.Replace(sDefFieldName, "").Replace("_", "."))
        ElseIf reIndexPattern.Match(sFormFieldName).Success Then
            Dim sIndex As String
            sIndex = reIndexPattern.Match(sFormFieldName).Groups(1).Value
            If bIsDuplicatedField(sDefFieldName) Then
                ' "Name[0]" gives ".0", which selects the first data child. Without a "[1]"
                ' copy the field gets the default " ".
                htProcessedFieldList.Add(sFormFieldName, "." & sIndex)
            Else
                htProcessedFieldList.Add(sFormFieldName, " ")
            End If
        End If

    End Sub

    Private Function bIsDuplicatedField(ByVal sFieldName As String) As Boolean
        Dim sCopyEnding As String
        sCopyEnding = "." & sFieldName & "[1]"

        '  Find out if there is a "field[1]" type field name in the form
        '  to find out if the first field is a copy.  In this pattern type
        '  the first field has "[0]" on the field name, and the second
        '  and last would end with the same name and "[1]"
        For Each sFormField As String In sFormFields
            ' True when any field ends with "." and the name plus "[1]", e.g. "Name" when
            ' "f[0].Name[1]" exists, but not when only "f[0].LastName[1]" does.
            If sFormField.EndsWith(sCopyEnding) Then
                Return True
            End If
        Next

        Return False

    End Function

End Class
