''' <summary>
''' One PdfFormField element of a form definition: the field name, its value text, an optional
''' format and whether the field is flattened after filling.
''' </summary>
Friend Class PdfFormField
    Public Property Name As String
    Public Property Value As String
    '''<summary>Nothing unless the definition gives a Format.</summary>
    Public Property Format As String = Nothing
    Public Property IsFlattened As Boolean
End Class
