Namespace DocumentSecurity
Public Class IMGDocument
    Private Shared LastDOCID As String = ""
    Private Shared sTemp As String = ""
    Private Shared ReadOnly UIDLock As New Object
    Public Shared Function CreateUID() As String
        Dim DocumentCOM As New IMGDocument
        SyncLock UIDLock
            Do While LastDOCID = sTemp
                sTemp = S_TO_NS(Environment.MachineName) & "." & Now.ToOADate.ToString & "." & Timer.ToString

                sTemp = Replace(sTemp, ".", "_")
                Dim tempArray() As String = sTemp.Split("_"c)
                sTemp = ""
                For i As Integer = 0 To tempArray.Length - 1
                    Try
                        sTemp += Hex(CLng(tempArray(i)))
                    Catch
                        sTemp += tempArray(i)
                    End Try
                Next
            Loop
            LastDOCID = sTemp
            Return sTemp
        End SyncLock

    End Function

    Private Shared Function S_TO_NS(ByVal Value As String) As String
        Dim lTemp As String = ""
        If Value <> "" Then
            For i As Long = 0 To Len(Value) - 1
                lTemp += Asc(Value.Substring(CInt(i), 1)).ToString
            Next
        End If
        Return lTemp
    End Function

End Class
End Namespace
