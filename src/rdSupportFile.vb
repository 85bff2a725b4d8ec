''' <summary>
''' Locates the library's support files, such as templates, under the program's folder.
''' </summary>
Friend Class rdSupportFile

    Public Enum SupportFileType
        Template
    End Enum

    '''<summary>The path of the file in the support folder for its type ("_Templates"), under
    '''the physical path. The last argument is taken as the callers pass it.</summary>
    Public Shared Function getLocalPath(ByVal sFileName As String, ByVal sPhysicalPath As String, ByVal eFileType As SupportFileType, ByVal cSeparator As Char, ByVal sOption As String) As String
        Return sPhysicalPath.TrimEnd(cSeparator) & cSeparator & "_Templates" & cSeparator & sFileName
    End Function

End Class
