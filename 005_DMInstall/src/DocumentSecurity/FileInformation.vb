Namespace DocumentSecurity
Public Class FileInformation
    Inherits InfomationLoaderBaseCollection

    Public Password As String

    ''' <summary>
    ''' Serialises the file-level header section. For example, password abc, flags A and B and
    ''' property Title=X give #FILEDATA|PASSWORD=abc|FLAGS^A^B|PROPERTIES^Title=X. Values must not
    ''' contain #, | or ^, because the loader splits on these.
    ''' </summary>
    Public Function GetFileData() As String
        Dim sData As String = "#FILEDATA"
        sData += "|PASSWORD=" & Password
        sData += "|FLAGS"
        For i As Integer = 1 To Flags.Count
            sData += "^" & Flags(i)
        Next
        sData += "|PROPERTIES"
        For Each item As DocumentProperty In Properties
            sData += "^" + item.Name + "=" + item.Value
        Next
        Return sData
    End Function

End Class
End Namespace
