Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Replaces the tokens in definition text with values from the current data row.
''' </summary>
Friend Class rdState

    '''<summary>Each "@Data.Column~" token becomes the Column attribute of the data node. With no
    '''node, or no such attribute, the token becomes "". The other arguments are taken as the
    '''callers pass them.</summary>
    Public Function sReplaceTokens(ByVal sText As String, ByVal bOption1 As Boolean, ByVal xmlDataNode As XmlNode, ByVal sOption As String, ByVal bOption2 As Boolean, ByVal oOption1 As Object, ByVal bOption3 As Boolean, ByVal bOption4 As Boolean, ByVal oOption2 As Object) As String
        Return Regex.Replace(sText, "@Data\.([^~]+)~", Function(m As Match) If(xmlDataNode?.Attributes(m.Groups(1).Value)?.Value, ""))
    End Function

    '''<summary>The folder of the running program.</summary>
    Public Shared Function sGetPhysicalPath() As String
        Return AppContext.BaseDirectory
    End Function

End Class
