''' <summary>
''' Formats field values.
''' </summary>
Friend Class rdUtility

    '''<summary>A value that reads as a number or a date is formatted with the given format
    '''(such as "Currency", "Short Date" or "#,##0.00"); any other value comes back unchanged.
    '''The last two arguments are taken as the callers pass them.</summary>
    Public Shared Function sFormatValue(ByVal sValue As String, ByVal sFormat As String, ByVal bOption1 As Boolean, ByVal bOption2 As Boolean) As String
        If IsNumeric(sValue) Then
            Return Format(CDbl(sValue), sFormat)
        ElseIf IsDate(sValue) Then
            Return Format(CDate(sValue), sFormat)
        End If
        Return sValue
    End Function

End Class
