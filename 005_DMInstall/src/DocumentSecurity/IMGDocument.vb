Namespace DocumentSecurity
Public Class IMGDocument
    Private Shared LastDOCID As String = ""
    Private Shared NewDOCID As String = ""
    Private Shared ReadOnly UIDLock As New Object
    ''' <summary>
    ''' Builds an ID from the machine name, the current OLE date and Timer, and turns each
    ''' dot-separated numeric part into hex. Parts that CLng cannot convert stay as decimal text.
    ''' The loop repeats until the ID differs from the one last returned, and the lock serialises
    ''' access to the shared fields.
    ''' </summary>
    Public Shared Function CreateUID() As String
        SyncLock UIDLock
            Do While LastDOCID = NewDOCID
                NewDOCID = S_TO_NS(Environment.MachineName) & "." & Now.ToOADate.ToString & "." & Timer.ToString

                NewDOCID = Replace(NewDOCID, ".", "_")
                Dim tempArray() As String = NewDOCID.Split("_"c)
                NewDOCID = ""
                For i As Integer = 0 To tempArray.Length - 1
                    Try
                        NewDOCID += Hex(CLng(tempArray(i)))
                    Catch
                        NewDOCID += tempArray(i)
                    End Try
                Next
            Loop
            LastDOCID = NewDOCID
            Return NewDOCID
        End SyncLock

    End Function

    ''' <summary>
    ''' Concatenates the decimal character codes, e.g. "AB" gives "6566"; an empty string gives an
    ''' empty result.
    ''' </summary>
    Private Shared Function S_TO_NS(ByVal Value As String) As String
        Dim sCodes As String = ""
        If Value <> "" Then
            For i As Long = 0 To Len(Value) - 1
                sCodes += Asc(Value.Substring(CInt(i), 1)).ToString
            Next
        End If
        Return sCodes
    End Function

End Class
End Namespace
