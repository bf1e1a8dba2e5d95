' Runs a fixed sequence of diagnostic checks on a locally installed client: values under one
' registry key in HKLM, files in the installation folder it names, and SQL Server databases whose
' connection strings come from a decrypted settings file. btnStart_Click calls the checks in order
' and stops at the first failure. Each check returns an empty string on success or its accumulated
' messages, and writes a problem code into the shared IssueNo field. A failed row keeps its
' message in Tag and is drawn blue and underlined; MouseMove uses that colour to show a hand
' cursor, and Click then opens frmIssue with the text and IssueNo. A passkey-gated tool shows the
' decrypted main connection string.
Imports Microsoft.Win32.Registry
Imports System.IO
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Text
Imports System.Security.Cryptography

Public Class Form1
    ''' <summary>
    ''' Inserted into user-facing messages wherever the server installation is named.
    ''' </summary>
    Private AppName As String = "Pegasus Document Management"
    ''' <summary>
    ''' Replaced on every MouseMove with the row under the pointer, or Nothing over empty space;
    ''' lstChecks_Click reads it instead of the selection.
    ''' </summary>
    Private ItemUnderPointer As ListViewItem
    ''' <summary>
    ''' Shared by all checks and overwritten at each problem found, so after a check with several
    ''' faults it holds the code of the last one appended. ResetChecks does not clear it. Because a
    ''' run stops at the first failing check, the value present afterwards comes from that check.
    ''' </summary>
    Private IssueNo As Integer

#Region " Form Functions "

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Puts all five rows in the unchecked state before the user starts a run.
        Call ResetChecks()
    End Sub

    ''' <summary>
    ''' Assumes the designer's five items exist at indexes 0 to 4. Image 2 is the "not yet checked"
    ''' icon. Setting UseItemStyleForSubItems back to True and resetting the result sub-item's style
    ''' drop the blue underlined style a failure applied, which also stops MouseMove from treating
    ''' the row as clickable.
    ''' </summary>
    Private Sub ResetChecks()

        lstChecks.Items(0).ImageIndex = 2
        lstChecks.Items(0).SubItems(1).Text = "Unchecked..."
        lstChecks.Items(0).UseItemStyleForSubItems = True
        lstChecks.Items(0).SubItems(1).ResetStyle()

        lstChecks.Items(1).ImageIndex = 2
        lstChecks.Items(1).SubItems(1).Text = "Unchecked..."
        lstChecks.Items(1).UseItemStyleForSubItems = True
        lstChecks.Items(1).SubItems(1).ResetStyle()

        lstChecks.Items(2).ImageIndex = 2
        lstChecks.Items(2).SubItems(1).Text = "Unchecked..."
        lstChecks.Items(2).UseItemStyleForSubItems = True
        lstChecks.Items(2).SubItems(1).ResetStyle()

        lstChecks.Items(3).ImageIndex = 2
        lstChecks.Items(3).SubItems(1).Text = "Unchecked..."
        lstChecks.Items(3).UseItemStyleForSubItems = True
        lstChecks.Items(3).SubItems(1).ResetStyle()

        lstChecks.Items(4).ImageIndex = 2
        lstChecks.Items(4).SubItems(1).Text = "Unchecked..."
        lstChecks.Items(4).UseItemStyleForSubItems = True
        lstChecks.Items(4).SubItems(1).ResetStyle()

        ' The bar advances one step per row, from 0 here to 5 after the last row, so its Maximum
        ' must be at least 5.
        pbProgress.Value = 0
        ' The checks run on the UI thread, so DoEvents is what lets the list repaint between
        ' steps.
        Application.DoEvents()
    End Sub

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        ' Gates every later stage: once a check fails, each remaining row is marked "Check
        ' Stopped." For example, a failed server check leaves rows 2 to 4 stopped, and the bar
        ' still runs through to 5.
        Dim AllPassed As Boolean = True
        Dim Response As String

        ' Resets icons, text and styles but not Tag; a stale Tag does no harm because only blue
        ' rows open the dialog.
        Call ResetChecks()

        ' Always True at this point; the test keeps the same shape as the later stages.
        If AllPassed = True Then
            lstChecks.Items(0).SubItems(1).Text = "Checking..."
            ' Repaints "Checking..." before the blocking call, which includes a 500 ms sleep.
            Application.DoEvents()

            Response = Check_Client()
            ' Any non-empty text means at least one problem was recorded.
            If Response <> "" Then
                ' Client issues found
                lstChecks.Items(0).ImageIndex = 1
                ' Without this, the item's own style applies to every sub-item and the font and
                ' colour set below would not show.
                lstChecks.Items(0).UseItemStyleForSubItems = False
                lstChecks.Items(0).SubItems(1).Text = "Client installation was found to have faults."
                lstChecks.Items(0).SubItems(1).Font = New Font(lstChecks.Items(0).SubItems(1).Font, FontStyle.Underline)
                ' Blue is the exact marker lstChecks_MouseMove tests to decide that a row is
                ' clickable.
                lstChecks.Items(0).SubItems(1).ForeColor = Color.Blue

                ' Tag carries the full, multi-line message text that the issue dialog receives.
                lstChecks.Items(0).Tag = Response
                AllPassed = False
            Else
                lstChecks.Items(0).ImageIndex = 0
                lstChecks.Items(0).SubItems(1).Text = "Client installation check passed."
            End If

        Else
            lstChecks.Items(0).ImageIndex = 2
            lstChecks.Items(0).SubItems(1).Text = "Check Stopped."
        End If

        ' Set whether this stage passed, failed or was stopped, so the bar always finishes at 5.
        pbProgress.Value = 1
        Application.DoEvents()

        If AllPassed = True Then
            lstChecks.Items(1).SubItems(1).Text = "Checking..."
            Application.DoEvents()

            Response = Check_Server()
            If Response <> "" Then
                lstChecks.Items(1).ImageIndex = 1
                lstChecks.Items(1).UseItemStyleForSubItems = False
                lstChecks.Items(1).SubItems(1).Text = "Server installation was found to have faults."
                lstChecks.Items(1).SubItems(1).Font = New Font(lstChecks.Items(0).SubItems(1).Font, FontStyle.Underline)
                lstChecks.Items(1).SubItems(1).ForeColor = Color.Blue

                lstChecks.Items(1).Tag = Response
                AllPassed = False
            Else
                lstChecks.Items(1).ImageIndex = 0
                lstChecks.Items(1).SubItems(1).Text = "Server installation check passed."
            End If
        Else
            lstChecks.Items(1).ImageIndex = 2
            lstChecks.Items(1).SubItems(1).Text = "Check Stopped."
        End If

        pbProgress.Value = 2
        Application.DoEvents()

        ' No check runs for this row. On the passing path it only shows a skipped text, keeps the
        ' unchecked icon and never clears AllPassed.
        If AllPassed = True Then
            lstChecks.Items(2).SubItems(1).Text = "CASPOL Security check skipped."
        Else
            lstChecks.Items(2).ImageIndex = 2
            lstChecks.Items(2).SubItems(1).Text = "Check Stopped."
        End If

        pbProgress.Value = 3
        Application.DoEvents()

        If AllPassed = True Then
            lstChecks.Items(3).SubItems(1).Text = "Checking..."
            Application.DoEvents()

            ' Tests the main database: connect, read, insert, update, delete.
            Response = Check_MainConnection()
            If Response <> "" Then
                lstChecks.Items(3).ImageIndex = 1
                lstChecks.Items(3).UseItemStyleForSubItems = False
                lstChecks.Items(3).SubItems(1).Text = "Main SQL connection was found to have faults."
                lstChecks.Items(3).SubItems(1).Font = New Font(lstChecks.Items(0).SubItems(1).Font, FontStyle.Underline)
                lstChecks.Items(3).SubItems(1).ForeColor = Color.Blue

                lstChecks.Items(3).Tag = Response
                AllPassed = False
            Else
                lstChecks.Items(3).ImageIndex = 0
                lstChecks.Items(3).SubItems(1).Text = "Main SQL connection check passed."
            End If

        Else
            lstChecks.Items(3).ImageIndex = 2
            lstChecks.Items(3).SubItems(1).Text = "Check Stopped."
        End If

        pbProgress.Value = 4
        Application.DoEvents()

        If AllPassed = True Then
            lstChecks.Items(4).SubItems(1).Text = "Checking..."
            Application.DoEvents()

            ' Tests each company database listed in the main database's [departments] table.
            Response = Check_Departments()
            If Response <> "" Then
                lstChecks.Items(4).ImageIndex = 1
                lstChecks.Items(4).UseItemStyleForSubItems = False
                lstChecks.Items(4).SubItems(1).Text = "SQL companys were found to have faults."
                lstChecks.Items(4).SubItems(1).Font = New Font(lstChecks.Items(0).SubItems(1).Font, FontStyle.Underline)
                lstChecks.Items(4).SubItems(1).ForeColor = Color.Blue

                lstChecks.Items(4).Tag = Response
                AllPassed = False
            Else
                lstChecks.Items(4).ImageIndex = 0
                lstChecks.Items(4).SubItems(1).Text = "SQL companys check passed."
            End If

        Else
            lstChecks.Items(4).ImageIndex = 2
            lstChecks.Items(4).SubItems(1).Text = "Check Stopped."
        End If

        pbProgress.Value = 5
        Application.DoEvents()

        ' AllPassed is still True only if rows 0, 1, 3 and 4 all returned empty text.
        If AllPassed = True Then
            MessageBox.Show("All checks passed.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Some checks have failed, please select the individual failed check for more information.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub

    ''' <summary>
    ''' The hand cursor is set only while the pointer was last over a row with a blue result, so
    ''' only failed rows open the dialog. ItemUnderPointer comes from the last MouseMove, not from the
    ''' list's selection.
    ''' </summary>
    Private Sub lstChecks_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstChecks.Click
        If Me.Cursor = Cursors.Hand Then
            If ItemUnderPointer Is Nothing = False Then
                Dim f As New frmIssue
                ' Tag holds the message string stored by btnStart_Click. A run stops at its first
                ' failure, so at most one row is clickable and IssueNo belongs to that row's
                ' check.
                f.Issue = ItemUnderPointer.Tag
                f.IssueNo = IssueNo
                f.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' GetItemAt returns Nothing over blank space. The cursor set here belongs to the form, and the
    ''' Click handler compares against it.
    ''' </summary>
    Private Sub lstChecks_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstChecks.MouseMove
        ItemUnderPointer = Me.lstChecks.GetItemAt(e.X, e.Y)
        If ItemUnderPointer Is Nothing = False Then
            ' Only failed rows have a blue result sub-item; ResetChecks sets the others back to
            ' the default colour.
            If ItemUnderPointer.SubItems(1).ForeColor = Color.Blue Then
                Me.Cursor = Cursors.Hand
            Else
                Me.Cursor = Cursors.Default
            End If
        Else
            Me.Cursor = Cursors.Default
        End If
    End Sub

#End Region

#Region " Checks "

    ''' <summary>
    ''' Walks every value name under the client key and validates the four names it knows,
    ''' case-insensitively, because both sides are upper-cased. A name that is absent is simply not
    ''' checked. Each problem adds one line ending in vbCrLf, so several faults can build up in one
    ''' result.
    ''' </summary>
    Private Function Check_Client() As String
        Dim RetVal As String = ""

        Try
            ' Every check starts with this 500 ms pause; the four checks a full run calls spend at
            ' least 2 seconds sleeping.
            Thread.Sleep(500)

            Dim RegKey As Microsoft.Win32.RegistryKey
            ' OpenSubKey opens read-only and returns Nothing when the key is absent. GetValueNames
            ' then throws, and the Catch reports it as not installed or lacking privileges.
            RegKey = LocalMachine.OpenSubKey("SOFTWARE\GaltaLor Ltd\WinDIP Enterprise\Client\")

            Dim Values() As String = RegKey.GetValueNames()

            For Each Value As String In Values
                Select Case Value.ToUpper
                    Case "Install Location".ToUpper
                        Dim ServerLocation As String = RegKey.GetValue(Value)

                        ' Directory.Exists also returns False for an empty or Nothing path.
                        If Directory.Exists(ServerLocation) = False Then
                            RetVal &= "The client points to a " & AppName & " server installation location which is not valid." & vbCrLf
                            IssueNo = 1
                        End If

                    Case "Install Progress".ToUpper
                        Dim InstallProgress As String = RegKey.GetValue(Value)

                        ' Any value other than 9 is reported. A non-numeric value makes CInt
                        ' throw, and the Catch sets IssueNo to 0 while keeping lines added
                        ' earlier.
                        If CInt(InstallProgress) <> 9 Then
                            RetVal &= "The client does not appear to be installed correctly. The last successful installation stage was " & InstallProgress & vbCrLf
                            IssueNo = 2
                        End If

                    Case "Installed".ToUpper
                        Dim Installed As String = RegKey.GetValue(Value)

                        ' GetValue returns Object, converted to String here. A numeric value such
                        ' as 1 becomes "1", which does not equal "TRUE" and is reported.
                        If Installed.ToUpper <> "TRUE" Then
                            RetVal &= "The client installation has not been finished." & vbCrLf
                            IssueNo = 3
                        End If

                    Case "ALVAVAN Install".ToUpper
                        Dim PDMinstall As String = RegKey.GetValue(Value)

                        ' Same test as "Installed": only the text TRUE in any letter case passes.
                        If PDMinstall.ToUpper <> "TRUE" Then
                            RetVal &= "The client installation is not set as a ALVAVAN install." & vbCrLf
                            IssueNo = 4
                        End If
                End Select
            Next
            RegKey.Close()
        Catch ex As Exception
            ' Reached for a missing key or a failed conversion; the generic text is added after
            ' any specific lines already recorded.
            RetVal &= "There was an issue checking the client installation." & vbCrLf & _
                        "Probable causes are, the client is not installed or the user has insuficant privilages to access required registry keys." & vbCrLf
            IssueNo = 0
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Validates the server files in the folder named by the same client key's Install Location. A
    ''' folder that does not exist adds nothing here; that case is reported by Check_Client, which
    ''' must pass before this runs.
    ''' </summary>
    Private Function Check_Server() As String
        Dim RetVal As String = ""

        Try
            Thread.Sleep(500)

            Dim RegKey As Microsoft.Win32.RegistryKey
            RegKey = LocalMachine.OpenSubKey("SOFTWARE\GaltaLor Ltd\WinDIP Enterprise\Client\")

            Dim Values() As String = RegKey.GetValueNames()

            For Each Value As String In Values
                Select Case Value.ToUpper
                    Case "Install Location".ToUpper
                        Dim ServerLocation As String = RegKey.GetValue(Value)

                        If Directory.Exists(ServerLocation) = True Then
                            ' The location is joined to the file name with no separator, so it
                            ' must end in a backslash: "C:\App\" gives "C:\App\toolkit.dll", while
                            ' "C:\App" gives "C:\Apptoolkit.dll".
                            If File.Exists(ServerLocation & "toolkit.dll") = False Then
                                RetVal &= "The " & AppName & " server installation is missing vital files (toolkit.dll)." & vbCrLf
                                IssueNo = 5
                            End If
                            ' If both files are missing, both lines are added and IssueNo ends at
                            ' 6, the later assignment.
                            If File.Exists(ServerLocation & "windip_enterprise.ini") = False Then
                                RetVal &= "The " & AppName & " server installation is missing vital files (windip_enterprise.ini)." & vbCrLf
                                IssueNo = 6
                            End If
                        End If
                End Select
            Next
            RegKey.Close()
        Catch ex As Exception
            RetVal &= "There was an issue checking the server installation." & vbCrLf & _
                        "Probable causes are, the client is not installed or the user has insuficant privilages to access required registry keys." & vbCrLf
            IssueNo = 7
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Performs the same two file tests as Check_Server but never sets IssueNo, so a dialog opened
    ''' after it would show whatever code was set before.
    ''' </summary>
    Private Function Check_CASPOL() As String
        Dim RetVal As String = ""

        Try
            Thread.Sleep(500)

            Dim RegKey As Microsoft.Win32.RegistryKey
            RegKey = LocalMachine.OpenSubKey("SOFTWARE\GaltaLor Ltd\WinDIP Enterprise\Client\")

            Dim Values() As String = RegKey.GetValueNames()

            For Each Value As String In Values
                Select Case Value.ToUpper
                    Case "Install Location".ToUpper
                        Dim ServerLocation As String = RegKey.GetValue(Value)

                        If Directory.Exists(ServerLocation) Then
                            If File.Exists(ServerLocation & "toolkit.dll") = False Then
                                RetVal &= "The " & AppName & " server installation is missing vital files (toolkit.dll)." & vbCrLf
                            End If
                            If File.Exists(ServerLocation & "windip_enterprise.ini") = False Then
                                RetVal &= "The " & AppName & " server installation is missing vital files (windip_enterprise.ini)." & vbCrLf
                            End If
                        End If
                End Select
            Next
            RegKey.Close()
        Catch ex As Exception
            RetVal &= "There was an issue checking the server installation." & vbCrLf & _
                        "Probable causes are, the client is not installed or the user has insuficant privilages to access required registry keys." & vbCrLf
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Connection first holds the Install Location path and is then replaced with the decrypted
    ''' settings file contents. It stays empty only when the key has no Install Location value; then
    ''' no SQL test runs and the check passes.
    ''' </summary>
    Private Function Check_MainConnection() As String
        Dim RetVal As String = ""
        Dim Connection As String = ""

        Try
            Thread.Sleep(500)

            Dim RegKey As Microsoft.Win32.RegistryKey
            RegKey = LocalMachine.OpenSubKey("SOFTWARE\GaltaLor Ltd\WinDIP Enterprise\Client\")

            Dim Values() As String = RegKey.GetValueNames()

            For Each Value As String In Values
                Select Case Value.ToUpper
                    Case "Install Location".ToUpper
                        Connection = RegKey.GetValue(Value)

                        If Directory.Exists(Connection) = True Then
                            If File.Exists(Connection & "windip_enterprise.ini") = True Then
                                ' The file's bytes are read as UTF-8 text and passed to
                                ' Security.Decrypt; the result is used directly as the SQL Server
                                ' connection string.
                                Connection = Security.Decrypt(System.Text.Encoding.UTF8.GetString(File.ReadAllBytes(Connection & "windip_enterprise.ini")))
                            End If
                        End If
                End Select
            Next
            RegKey.Close()

            If Connection <> "" Then
                Dim SQLconnection As SqlConnection

                Try
                    SQLconnection = New SqlConnection(Connection)
                    ' A connection string that fails to parse or a server that cannot be reached
                    ' lands in this Catch. Setting the variable to Nothing skips the four table
                    ' tests.
                    SQLconnection.Open()
                Catch ex As Exception
                    SQLconnection = Nothing

                    RetVal &= "Failed to connect to the SQL server" & vbCrLf & ex.Message & vbCrLf
                    IssueNo = 8
                End Try

                If Not SQLconnection Is Nothing Then
                    Dim SQLcommand As SqlCommand

                    Try
                        ' Each step has its own Try, so a failing read does not stop the insert,
                        ' update and delete tests, and their messages add up in RetVal.
                        If SQLconnection.State = ConnectionState.Open Then
                            SQLcommand = New SqlCommand()
                            SQLcommand.Connection = SQLconnection
                            ' The read test needs at least one row in [environment]; the value of
                            ' the first row's [envvariable] is compared.
                            SQLcommand.CommandText = "SELECT TOP 1 [envvariable] FROM [environment]"

                            If SQLcommand.ExecuteScalar = "" Then
                                RetVal &= "Failed to read rows from the database" & vbCrLf & vbCrLf
                                IssueNo = 9
                            End If
                        End If
                    Catch ex As Exception
                        RetVal &= "Failed to read rows from the database" & vbCrLf & ex.Message & vbCrLf & vbCrLf
                        IssueNo = 9
                    End Try

                    Try
                        If SQLconnection.State = ConnectionState.Open Then
                            SQLcommand = New SqlCommand()
                            SQLcommand.Connection = SQLconnection
                            ' Adds a marker row keyed by userid '#PDMIV#', which the update and
                            ' delete below target. Each statement must affect exactly one row.
                            SQLcommand.CommandText = "INSERT INTO [environment] ([userid], [envvariable], [envvalue]) VALUES ('#PDMIV#','Test value','Test value')"

                            If SQLcommand.ExecuteNonQuery() <> 1 Then
                                RetVal &= "Failed to insert rows into the database" & vbCrLf & vbCrLf
                                IssueNo = 10
                            End If
                        End If
                    Catch ex As Exception
                        RetVal &= "Failed to insert rows into the database" & vbCrLf & ex.Message & vbCrLf & vbCrLf
                        IssueNo = 10
                    End Try

                    Try
                        If SQLconnection.State = ConnectionState.Open Then
                            SQLcommand = New SqlCommand()
                            SQLcommand.Connection = SQLconnection
                            ' Exactly one row must match. If an earlier run left a marker row
                            ' behind, two rows match: the update reports a failure, and so does
                            ' the delete below, even though it removes both.
                            SQLcommand.CommandText = "UPDATE [environment] SET [envvalue]='Test value2' WHERE [userid]='#PDMIV#'"

                            If SQLcommand.ExecuteNonQuery <> 1 Then
                                RetVal &= "Failed to update rows in the database" & vbCrLf & vbCrLf
                                IssueNo = 11
                            End If
                        End If
                    Catch ex As Exception
                        RetVal &= "Failed to update rows in the database" & vbCrLf & ex.Message & vbCrLf & vbCrLf
                        IssueNo = 11
                    End Try

                    Try
                        If SQLconnection.State = ConnectionState.Open Then
                            SQLcommand = New SqlCommand()
                            SQLcommand.Connection = SQLconnection
                            ' Removes the row inserted above, so a fully passing run leaves the
                            ' table as it found it.
                            SQLcommand.CommandText = "DELETE FROM [environment] WHERE [userid]='#PDMIV#'"

                            If SQLcommand.ExecuteNonQuery <> 1 Then
                                RetVal &= "Failed to delete rows from the database" & vbCrLf & vbCrLf
                                IssueNo = 12
                            End If
                        End If
                    Catch ex As Exception
                        RetVal &= "Failed to delete rows from the database" & vbCrLf & ex.Message & vbCrLf & vbCrLf
                        IssueNo = 12
                    End Try

                    ' Reached only when Open succeeded; the connection is closed whatever the four
                    ' tests returned.
                    SQLconnection.Close()
                End If
            End If
        Catch ex As Exception
            ' Catches registry, file-read and decryption errors from the setup above; SQL errors
            ' are caught by the inner handlers.
            RetVal &= "There was an issue checking the server installation." & vbCrLf & _
                        "Probable causes are, the client is not installed or the user has insuficant privilages to access required registry keys." & vbCrLf
            IssueNo = 13
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Connects to the main database and collects each [departments] row's description and stored
    ''' connection string into two parallel arrays. It then closes that connection and runs the same
    ''' read, insert, update and delete tests against each company database in turn. Failures name
    ''' the company in brackets and do not stop the loop, so one result can list problems for
    ''' several companies.
    ''' </summary>
    Private Function Check_Departments() As String
        Dim RetVal As String = ""
        Dim Connection As String = ""
        Dim ConnectionsDesc() As String = Nothing
        Dim ConnectionsStr() As String = Nothing

        Try
            Thread.Sleep(500)

            Dim RegKey As Microsoft.Win32.RegistryKey
            RegKey = LocalMachine.OpenSubKey("SOFTWARE\GaltaLor Ltd\WinDIP Enterprise\Client\")

            Dim Values() As String = RegKey.GetValueNames()

            ' Same lookup as Check_MainConnection: Install Location, then the decrypted settings
            ' file, gives the main connection string.
            For Each Value As String In Values
                Select Case Value.ToUpper
                    Case "Install Location".ToUpper
                        Connection = RegKey.GetValue(Value)

                        If Directory.Exists(Connection) = True Then
                            If File.Exists(Connection & "windip_enterprise.ini") = True Then
                                Connection = Security.Decrypt(System.Text.Encoding.UTF8.GetString(File.ReadAllBytes(Connection & "windip_enterprise.ini")))
                            End If
                        End If
                End Select
            Next
            RegKey.Close()

            ' An empty value means Install Location was absent; the check then passes without
            ' touching any database.
            If Connection <> "" Then
                Dim SQLconnection As SqlConnection

                Try
                    SQLconnection = New SqlConnection(Connection)
                    SQLconnection.Open()
                Catch ex As Exception
                    SQLconnection = Nothing

                    RetVal &= "Failed to connect to the SQL server" & vbCrLf & ex.Message & vbCrLf
                    ' If the main database cannot be opened, no company list exists and no company
                    ' is tested.
                    IssueNo = 16
                End Try

                If Not SQLconnection Is Nothing Then
                    Dim SQLcommand As SqlCommand
                    Dim SQLreader As SqlDataReader

                    Try
                        If SQLconnection.State = ConnectionState.Open Then
                            SQLcommand = New SqlCommand()
                            SQLcommand.Connection = SQLconnection
                            SQLcommand.CommandText = "SELECT * FROM [departments]"

                            SQLreader = SQLcommand.ExecuteReader

                            ' Both arrays grow by one slot per row: the first row allocates index
                            ' 0 (length 1), the second extends to index 1 (length 2), and so on.
                            ' Index Length - 1 is always the new slot, so the same index in both
                            ' arrays holds the same row.
                            While SQLreader.Read
                                If ConnectionsDesc Is Nothing Then
                                    ReDim ConnectionsDesc(0)
                                Else
                                    ReDim Preserve ConnectionsDesc(ConnectionsDesc.Length)
                                End If

                                If ConnectionsStr Is Nothing Then
                                    ReDim ConnectionsStr(0)
                                Else
                                    ReDim Preserve ConnectionsStr(ConnectionsStr.Length)
                                End If

                                ' A NULL column value cannot be converted to String, so the read
                                ' jumps to the Catch with IssueNo 17. Rows read before that stay
                                ' in the arrays and are still tested.
                                ConnectionsDesc(ConnectionsDesc.Length - 1) = SQLreader("description")
                                ConnectionsStr(ConnectionsStr.Length - 1) = SQLreader("connectionstring")
                            End While

                            SQLreader.Close()
                        End If
                    Catch ex As Exception
                        RetVal &= "Failed to read rows from the database" & vbCrLf & ex.Message & vbCrLf & vbCrLf
                        IssueNo = 17
                    End Try

                    ' The main connection is no longer needed once the list is in memory.
                    ' SQLconnection is reused below for each company.
                    SQLconnection.Close()
                    SQLconnection.Dispose()

                    ' When [departments] returned no rows, or the read failed before the first
                    ' row, ConnectionsDesc is Nothing and no company is tested.
                    For i As Integer = 0 To If(ConnectionsDesc Is Nothing, -1, ConnectionsDesc.Length - 1)
                        Try
                            ' Each stored company connection string is decrypted before use. A
                            ' company that cannot be opened is reported and skipped, and the loop
                            ' moves to the next one.
                            SQLconnection = New SqlConnection(Security.Decrypt(ConnectionsStr(i)))
                            SQLconnection.Open()
                        Catch ex As Exception
                            SQLconnection = Nothing

                            RetVal &= "Failed to connect to the SQL server" & vbCrLf & ex.Message & vbCrLf
                            IssueNo = 18
                        End Try

                        If Not SQLconnection Is Nothing Then

                            Try
                                If SQLconnection.State = ConnectionState.Open Then
                                    SQLcommand = New SqlCommand()
                                    SQLcommand.Connection = SQLconnection
                                    SQLcommand.CommandText = "SELECT TOP 1 [envvariable] FROM [environment]"

                                    If SQLcommand.ExecuteScalar = "" Then
                                        ' The bracketed description is the only thing that tells
                                        ' which company's database failed.
                                        RetVal &= "Failed to read rows from the database [" & ConnectionsDesc(i) & "]" & vbCrLf & vbCrLf
                                        IssueNo = 19
                                    End If
                                End If
                            Catch ex As Exception
                                RetVal &= "Failed to read rows from the database [" & ConnectionsDesc(i) & "]" & vbCrLf & ex.Message & vbCrLf & vbCrLf
                                IssueNo = 19
                            End Try

                            Try
                                If SQLconnection.State = ConnectionState.Open Then
                                    SQLcommand = New SqlCommand()
                                    SQLcommand.Connection = SQLconnection
                                    ' Same marker row under userid '#PDMIV#' as the main test. It
                                    ' is inserted, updated and deleted in each company database
                                    ' separately.
                                    SQLcommand.CommandText = "INSERT INTO [environment] ([userid], [envvariable], [envvalue]) VALUES ('#PDMIV#','Test value','Test value')"

                                    If SQLcommand.ExecuteNonQuery() <> 1 Then
                                        RetVal &= "Failed to insert rows into the database [" & ConnectionsDesc(i) & "]" & vbCrLf & vbCrLf
                                        IssueNo = 20
                                    End If
                                End If
                            Catch ex As Exception
                                RetVal &= "Failed to insert rows into the database [" & ConnectionsDesc(i) & "]" & vbCrLf & ex.Message & vbCrLf & vbCrLf
                                IssueNo = 20
                            End Try

                            Try
                                If SQLconnection.State = ConnectionState.Open Then
                                    SQLcommand = New SqlCommand()
                                    SQLcommand.Connection = SQLconnection
                                    SQLcommand.CommandText = "UPDATE [environment] SET [envvalue]='Test value2' WHERE [userid]='#PDMIV#'"

                                    If SQLcommand.ExecuteNonQuery <> 1 Then
                                        RetVal &= "Failed to update rows in the database [" & ConnectionsDesc(i) & "]" & vbCrLf & vbCrLf
                                        IssueNo = 21
                                    End If
                                End If
                            Catch ex As Exception
                                RetVal &= "Failed to update rows in the database [" & ConnectionsDesc(i) & "]" & vbCrLf & ex.Message & vbCrLf & vbCrLf
                                IssueNo = 21
                            End Try

                            Try
                                If SQLconnection.State = ConnectionState.Open Then
                                    SQLcommand = New SqlCommand()
                                    SQLcommand.Connection = SQLconnection
                                    SQLcommand.CommandText = "DELETE FROM [environment] WHERE [userid]='#PDMIV#'"

                                    If SQLcommand.ExecuteNonQuery <> 1 Then
                                        RetVal &= "Failed to delete rows from the database [" & ConnectionsDesc(i) & "]" & vbCrLf & vbCrLf
                                        IssueNo = 22
                                    End If
                                End If
                            Catch ex As Exception
                                RetVal &= "Failed to delete rows from the database [" & ConnectionsDesc(i) & "]" & vbCrLf & ex.Message & vbCrLf & vbCrLf
                                IssueNo = 22
                            End Try

                            SQLconnection.Close()
                            ' Closing and disposing here, inside the loop, means each company gets
                            ' a fresh connection object.
                            SQLconnection.Dispose()
                        End If
                    Next

                End If
            End If
        Catch ex As Exception
            ' Catches errors from the registry and settings-file setup. Database errors inside the
            ' loop are caught per step and per company.
            RetVal &= "There was an issue checking the server installation." & vbCrLf & _
                        "Probable causes are, the client is not installed or the user has insuficant privilages to access required registry keys." & vbCrLf
            IssueNo = 23
        End Try

        Return RetVal
    End Function

#End Region

#Region " Tools "

    ''' <summary>
    ''' Hashes the typed passkey and compares it with a stored Base64 SHA-1 digest. Only on a match
    ''' does it repeat the Install Location and settings-file lookup and put the decrypted main
    ''' connection string into txtConnection.
    ''' </summary>
    Private Sub btnReveal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReveal.Click
        ' Comparing hashes means the passkey itself is never kept as text in this file; any change
        ' to HashValue's encoding or algorithm changes the digest and breaks the match.
        If HashValue(txtPassKey.Text) = "93K9HJwVd6I1WU/ZkmhtfIfYTXQ=" Then

            Dim Connection As String = ""

            Try
                Thread.Sleep(500)

                Dim RegKey As Microsoft.Win32.RegistryKey
                RegKey = LocalMachine.OpenSubKey("SOFTWARE\GaltaLor Ltd\WinDIP Enterprise\Client\")

                Dim Values() As String = RegKey.GetValueNames()

                For Each Value As String In Values
                    Select Case Value.ToUpper
                        Case "Install Location".ToUpper
                            Connection = RegKey.GetValue(Value)

                            If Directory.Exists(Connection) = True Then
                                If File.Exists(Connection & "windip_enterprise.ini") = True Then
                                    Connection = Security.Decrypt(System.Text.Encoding.UTF8.GetString(File.ReadAllBytes(Connection & "windip_enterprise.ini")))
                                End If
                            End If
                    End Select
                Next
                RegKey.Close()

                ' If no Install Location value exists, the text box keeps its previous content and
                ' no message is shown.
                If Connection <> "" Then
                    Me.txtConnection.Text = Connection
                End If
            Catch ex As Exception
                ' Registry and decryption errors are shown in a message box here instead of being
                ' returned as text as the checks do.
                MessageBox.Show("There was an issue checking the server installation." & vbCrLf & _
                            "Probable causes are, the client is not installed or the user has insuficant privilages to access required registry keys." & vbCrLf, _
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        Else
            ' A wrong or empty passkey shows only this notice; nothing is read from the registry
            ' or disk.
            MessageBox.Show("The correct passkey must be entered before any secure data can be revealed", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

#End Region

#Region " Functions "

    ''' <summary>
    ''' Digests the text with SHA-1 and returns the 20 hash bytes as a 28-character Base64 string.
    ''' </summary>
    Private Function HashValue(ByVal Value As String) As String
        ' Returns a 1-way hashed value

        Try
            Dim Hash As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider
            ' Encoding.Default is the machine's ANSI code page, so a passkey with non-ASCII
            ' characters can hash differently on machines with different code pages.
            Dim MyInput As Byte() = System.Text.Encoding.Default.GetBytes(Value)
            Dim MyHash As Byte() = Hash.ComputeHash(MyInput)
            Return Convert.ToBase64String(MyHash)
        Catch ex As Exception
            ' Any failure returns an empty string instead of throwing to the caller.
            Return ""
        End Try
    End Function

#End Region

End Class
