''' <summary>
''' Shows why a check failed: the failed row's message and the issue number Form1 recorded.
''' btnOK closes the dialog through its DialogResult.
''' </summary>
Public Class frmIssue
    Private mIssueNo As Integer

    Public Property Issue() As String
        Get
            Return txtIssue.Text
        End Get
        Set(ByVal value As String)
            txtIssue.Text = value
        End Set
    End Property

    Public Property IssueNo() As Integer
        Get
            Return mIssueNo
        End Get
        Set(ByVal value As Integer)
            mIssueNo = value
            lblIssueNo.Text = "Issue number: " & value
        End Set
    End Property

End Class
