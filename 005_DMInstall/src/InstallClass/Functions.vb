' Runs the server-side install as shared functions that hand one InstallState object from step to
' step. Install_Server reads the install parameters, then calls the steps in a fixed order: read
' stored progress from the registry, test SQL Server, stop services, back up the install folder
' into one archive, unpack the new package into a staging folder, copy it into place, run the SQL
' scripts, write registry and INI settings, and register and start services. Each step resets
' Result and LastError, does its work and returns the state, and the caller stops at the first
' step that reports Failure. Errors are appended to "Installation Faults.LOG" under ServerPath, so
' ServerPath must be set before any step runs.
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Windows.Forms

Namespace InstallClass
Public Class Functions

    ''' <summary>
    ''' Used as the demo database name by CreateDemoDepartmentDatabase. UpdateSystemDatabase writes
    ''' the same name into the demo connection string as literal text, so a change here must be
    ''' repeated there.
    ''' </summary>
    Const DemoDepartmentName As String = "DM_DEPT_DEMO"
    ''' <summary>
    ''' Reset to zero by Start_Backup and raised by one in WriteOutFiles for each file added to the
    ''' archive. Being Shared, it keeps the count of the last backup until the next backup resets
    ''' it.
    ''' </summary>
    Private Shared mFileCount As Integer

    ''' <summary>
    ''' Reverses EncodeBase64 by decoding the Base64 text to bytes and reading them as UTF-8.
    ''' Extract_New_Files uses it to turn each archive item's NAME property back into a relative
    ''' path. Input that is not valid Base64 throws a FormatException.
    ''' </summary>
    Private Shared Function DecodeBase64(ByVal Value As String) As String
        Dim bytes() As Byte = Convert.FromBase64String(Value)
        Return System.Text.Encoding.UTF8.GetString(bytes)
    End Function

    ''' <summary>
    ''' Encodes as UTF-8 and then Base64, so a relative path with any characters can be stored as an
    ''' archive property value. For example "A" becomes "QQ==", and DecodeBase64 turns it back into
    ''' "A".
    ''' </summary>
    Private Shared Function EncodeBase64(ByVal Value As String) As String
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Value)
        Return Convert.ToBase64String(bytes)
    End Function

#Region "Database Manipulation"

    ''' <summary>
    ''' Connects to the master database and looks up the target database name in sysdatabases. A
    ''' matching row sets SQLDataUpgrade to True, and Execute_SQL_Scripts later uses that flag to
    ''' update the existing databases instead of creating new ones. When there is no match the flag
    ''' keeps its earlier value. A failed connection or query goes to the Catch block and returns
    ''' Failure with the exception in LastError.
    ''' </summary>
    Private Shared Function TestConnection(ByVal CurrentInstall As InstallState) As InstallState
        Dim Connection As SqlConnection = Nothing
        Dim Command As SqlCommand = Nothing
        Dim Adapter As SqlDataAdapter = Nothing
        Dim SQLCB As SqlCommandBuilder = Nothing
        Dim Results As DataSet = Nothing

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            'Try and connect to the server and check that the master database is present and correct
            Connection = New SqlConnection

            ' The authentication mode comes from the text of SQLConnection, but the server, user
            ' and password come from separate fields, so those fields must agree with the
            ' connection string. The test is case-insensitive: "Integrated Security=true" picks
            ' Windows authentication, while "Integrated Security=SSPI" does not match and falls
            ' through to the SQL login.
            If CurrentInstall.SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") = True Then
                Connection.ConnectionString = "SERVER=" & CurrentInstall.SQLServer & ";DATABASE=master;INTEGRATED SECURITY=True"
            Else
                Connection.ConnectionString = "SERVER=" & CurrentInstall.SQLServer & ";DATABASE=master;UID=" & CurrentInstall.SQLUser & ";PWD=" & CurrentInstall.SQLPassword & ";"
            End If

            Connection.Open()
            Command = New SqlCommand("SELECT name FROM sysdatabases WHERE name=@DatabaseName", Connection)
            ' A database name of Nothing is sent as an empty parameter. The query then runs
            ' normally and returns no rows instead of failing on a null parameter.
            Command.Parameters.AddWithValue("@DatabaseName", If(CurrentInstall.SQLDatabase, ""))
            Adapter = New SqlDataAdapter(Command)
            SQLCB = New SqlCommandBuilder(Adapter)
            Results = New DataSet
            Adapter.Fill(Results, "Result")
            ' When Fill succeeds it creates the "Result" table even for zero rows, so a missing
            ' database shows up as an empty table and is not a failure. Connection and query
            ' errors reach the Catch block instead of the Else branch.
            If Results.Tables.Count > 0 Then
                If Results.Tables(0).Rows.Count > 0 Then
                    CurrentInstall.SQLDataUpgrade = True
                End If
            Else
                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = New Exception("Failed to connect to server")
            End If
            Connection.Close()
            Adapter.Dispose()
            Command.Dispose()
            Connection.Dispose()
        Catch ex As Exception
            ' Each cleanup call has its own Try because the failure may have happened before some
            ' objects were created. For example, if Open throws, Adapter and Command are still
            ' Nothing and disposing them would throw again.
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
            Try
                Adapter.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                Command.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Creates the system database on master with a fixed case-insensitive collation, then calls
    ''' UpdateSystemDatabase to fill it from the scripts. ExecuteNonQuery returns -1 for DDL such as
    ''' CREATE DATABASE, so the zero test does not fire on success and the update always follows. A
    ''' CREATE that fails throws and goes to the Catch block.
    ''' </summary>
    Private Shared Function CreateSystemDatabase(ByVal CurrentInstall As InstallState) As InstallState
        Dim Connection As SqlConnection = Nothing
        Dim Command As SqlCommand = Nothing

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            'Try and connect to the server and create the database
            Connection = New SqlConnection

            If CurrentInstall.SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") = True Then
                Connection.ConnectionString = "SERVER=" & CurrentInstall.SQLServer & ";DATABASE=master;INTEGRATED SECURITY=True"
            Else
                Connection.ConnectionString = "SERVER=" & CurrentInstall.SQLServer & ";DATABASE=master;UID=" & CurrentInstall.SQLUser & ";PWD=" & CurrentInstall.SQLPassword & ";"
            End If

            Connection.Open()
            ' Closing brackets in the name are doubled so the name stays one quoted identifier.
            ' For example "A]B" becomes "[A]]B]".
            Command = New SqlCommand("CREATE DATABASE [" & If(CurrentInstall.SQLDatabase, "").Replace("]", "]]") & "] COLLATE Latin1_General_CI_AS", Connection)
            If Command.ExecuteNonQuery() = 0 Then
                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = New Exception("Failed to create system database")
            Else

                ' UpdateSystemDatabase opens its own connection to the new database, and this
                ' master connection stays open until it returns.
                CurrentInstall = UpdateSystemDatabase(CurrentInstall)

            End If
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
            Try
                Command.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Creates the demo department database, then runs UpdateDepartmentDatabases. That method reads
    ''' the department list and its encrypted connection strings from the system database, so the
    ''' system database must already be scripted, as Execute_SQL_Scripts ensures by calling
    ''' CreateSystemDatabase first. The demo queue folders and settings are created only when the
    ''' department update succeeds.
    ''' </summary>
    Private Shared Function CreateDemoDepartmentDatabase(ByVal CurrentInstall As InstallState) As InstallState
        Dim Connection As SqlConnection = Nothing
        Dim Command As SqlCommand = Nothing

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            'Try and connect to the server and create the department database
            Connection = New SqlConnection

            If CurrentInstall.SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") = True Then
                Connection.ConnectionString = "SERVER=" & CurrentInstall.SQLServer & ";DATABASE=master;INTEGRATED SECURITY=True"
            Else
                Connection.ConnectionString = "SERVER=" & CurrentInstall.SQLServer & ";DATABASE=master;UID=" & CurrentInstall.SQLUser & ";PWD=" & CurrentInstall.SQLPassword & ";"
            End If

            Connection.Open()
            Command = New SqlCommand("CREATE DATABASE [" & DemoDepartmentName & "] COLLATE Latin1_General_CI_AS", Connection)
            If Command.ExecuteNonQuery() = 0 Then
                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = New Exception("Failed to create department database")
            Else
                ' UpdateDepartmentDatabases updates every department listed in the system
                ' database, not only the demo one, and it resets per-department failures to
                ' Success.
                CurrentInstall = UpdateDepartmentDatabases(CurrentInstall)
                If CurrentInstall.Result = InstallState.eResult.Success Then
                    CurrentInstall = CreateDemoQueues(CurrentInstall)
                End If
            End If
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
            Try
                Command.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Brings the system database up to date by running the main system script and, for PDM
    ''' installs, the numbered PDM scripts after it. Each script is split into batches, and each
    ''' batch is cleaned up and filtered through ExecuteStatment. CREATE TABLE batches are rewritten
    ''' by RewriteStatement into create-or-alter steps, and the statements run on one open
    ''' connection. Errors that only mean a row, key, default or index already exists are ignored,
    ''' so scripts can be rerun on each upgrade. Other statement errors are logged without changing
    ''' Result. Only a missing main script or a connection-level exception returns Failure.
    ''' </summary>
    Private Shared Function UpdateSystemDatabase(ByVal CurrentInstall As InstallState) As InstallState
        Dim Connection As SqlConnection = Nothing
        Dim Command As SqlCommand = Nothing

        Dim RowsAffected As Integer
        Dim SQLStatement As String
        Dim Statements As String() = Nothing
        Dim ActualStatement As String
        Dim AlterStatements As String() = Nothing
        ' Holds the number of the PDM script being run, with 0 meaning the main script. It also
        ' controls how REMOVE FROM statements are handled.
        Dim PDMScript As Integer
        PDMScript = 0

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            Connection = New SqlConnection

            If CurrentInstall.SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") = True Then
                Connection.ConnectionString = "SERVER=" & CurrentInstall.SQLServer & ";DATABASE=" & CurrentInstall.SQLDatabase & ";INTEGRATED SECURITY=True"
            Else
                Connection.ConnectionString = "SERVER=" & CurrentInstall.SQLServer & ";DATABASE=" & CurrentInstall.SQLDatabase & ";UID=" & CurrentInstall.SQLUser & ";PWD=" & CurrentInstall.SQLPassword & ";"
            End If

            Connection.Open()

            ' The script path is kept on the state because ExecuteStatment checks it to decide
            ' which statements to skip.
            CurrentInstall.CurrentScript = CurrentInstall.ServerPath & "Scripts\WinDIP_Enterprise.sql"
Repeat:
            ' A missing file only sets Failure. On the first pass Statements is still Nothing, so
            ' nothing runs. Numbered scripts are entered only after an existence check, so in
            ' practice this branch is reached only for the main script.
            If System.IO.File.Exists(CurrentInstall.CurrentScript) Then
                SQLStatement = System.IO.File.ReadAllText(CurrentInstall.CurrentScript)
                ' Each "GO" followed by a line break becomes an ESC character, which is then used
                ' to split the text into batches. For example "CREATE TABLE [a] (...)" + CRLF +
                ' "GO" + CRLF + "INSERT ..." gives two batches. The Replace is case-sensitive, so
                ' a lowercase "go" line is not a split point.
                SQLStatement = SQLStatement.Replace("GO" & vbCrLf, Chr(27))
                Statements = SQLStatement.Split(Chr(27))
            Else
                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = New Exception("Error loading script file")
            End If

            If Statements IsNot Nothing Then
                For Each ActualStatement In Statements

                    'Fill in the connection string of the demonstration department
                    If ActualStatement.Contains("#DemoDepartmentConnectionString#") = True Then
                        If CurrentInstall.SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") = True Then
                            ' The demo connection string is encrypted before it is substituted,
                            ' and single quotes in the result are doubled because the placeholder
                            ' sits inside a SQL string literal. For example O'x becomes O''x. The
                            ' database name is always DM_DEPT_DEMO, which matches
                            ' DemoDepartmentName.
                            ActualStatement = ActualStatement.Replace("#DemoDepartmentConnectionString#", InstallerSecurity.Encrypt("SERVER=" & CurrentInstall.SQLServer & ";DATABASE=DM_DEPT_DEMO;INTEGRATED SECURITY=True;").Replace("'", "''"))
                        Else
                            ActualStatement = ActualStatement.Replace("#DemoDepartmentConnectionString#", InstallerSecurity.Encrypt("SERVER=" & CurrentInstall.SQLServer & ";DATABASE=DM_DEPT_DEMO;UID=" & CurrentInstall.SQLUser & ";PWD=" & CurrentInstall.SQLPassword & ";").Replace("'", "''"))
                        End If
                    End If

                    ' Clears the rewritten list from an earlier CREATE TABLE so it does not run
                    ' again for this batch.
                    If AlterStatements IsNot Nothing Then AlterStatements = Nothing

                    ' Carriage returns become spaces and line feeds are dropped, so words split
                    ' across lines stay separated by one space. Tabs are removed outright, so the
                    ' scripts must not rely on a tab alone to separate words; "SELECT" + tab + "a"
                    ' would become "SELECTa".
                    ActualStatement = ActualStatement.Replace(vbCr, " ")
                    ActualStatement = ActualStatement.Replace(vbLf, "")
                    ActualStatement = ActualStatement.Replace(vbTab, "")
                    ' The last batch in a file can end with GO and no line break, which the split
                    ' at the top misses, so a trailing GO is cut off here. This check ignores
                    ' case.
                    If ActualStatement.ToUpper.EndsWith("GO") = True Then
                        ActualStatement = ActualStatement.Substring(0, ActualStatement.Length - 2)
                    End If
                    ActualStatement = ActualStatement.Trim

                    ' Only CREATE TABLE batches are rewritten; every other batch runs as written.
                    If ActualStatement.ToUpper.Trim.StartsWith("CREATE TABLE") = True Then
                        AlterStatements = RewriteStatement(ActualStatement)
                    End If

                    If AlterStatements Is Nothing Then
                        'Execute the statement
                        If ActualStatement <> "" Then
                            ' ExecuteStatment blocks any text containing "DELETE ", so the scripts
                            ' write deletions as "REMOVE FROM". These pass the filter and are
                            ' turned into DELETE FROM just before they run.
                            If ExecuteStatment(CurrentInstall, ActualStatement) = True Then
                                ' The empty Then branch skips REMOVE FROM statements in the
                                ' numbered PDM scripts (PDMScript > 0). In the main script they
                                ' are rewritten to DELETE FROM and run.
                                If ActualStatement.Contains("REMOVE FROM") = True And PDMScript > 0 Then
                                Else
                                    ActualStatement = ActualStatement.Replace("REMOVE FROM", "DELETE FROM")

                                    'Try and insert the rows into the table [This errors if the row already exists]
                                    Command = New SqlCommand(ActualStatement, Connection)
                                    Try
                                        ' Each statement runs by itself. A matching "already
                                        ' exists" message is ignored silently, and any other error
                                        ' is logged with the statement text while the loop goes on
                                        ' to the next batch.
                                        RowsAffected = Command.ExecuteNonQuery()
                                    Catch ex As Exception
                                        If ex.Message Like "*Cannot insert duplicate key row in object*" Or _
                                                ex.Message Like "*Table '*' already has a primary key defined on it*" Or _
                                                ex.Message Like "*Column already has a DEFAULT bound to it*" Or _
                                                ex.Message Like "*The operation failed because an index or statistics with name '*' already exists*" Then
                                        Else
                                            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Error executing statement [" & ActualStatement & "]" & vbCrLf & ex.ToString & vbCrLf)
                                        End If
                                    End Try

                                    Command.Dispose()

                                End If
                            End If
                        End If
                    Else
                        ' The rewritten statements run in order: first the guarded CREATE TABLE,
                        ' then one add-or-alter step per column, all with the same error
                        ' tolerance. The log entry shows the original CREATE TABLE text, not the
                        ' piece that failed.
                        For SQLStmt As Integer = 0 To AlterStatements.Length - 1
                            Command = New SqlCommand(AlterStatements(SQLStmt), Connection)
                            Try
                                RowsAffected = Command.ExecuteNonQuery()
                            Catch ex As Exception
                                If ex.Message Like "*Cannot insert duplicate key row in object*" Or _
                                        ex.Message Like "*Table '*' already has a primary key defined on it*" Or _
                                        ex.Message Like "*Column already has a DEFAULT bound to it*" Or _
                                        ex.Message Like "*The operation failed because an index or statistics with name '*' already exists*" Then
                                Else
                                    System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Error executing statement [" & ActualStatement & "]" & vbCrLf & ex.ToString & vbCrLf)
                                End If
                            End Try

                            Command.Dispose()
                        Next
                    End If

                Next
            End If

            ' For PDM installs the method moves to the next numbered file and jumps back to Repeat
            ' on the same open connection. For example, if PDM1.sql and PDM2.sql exist and
            ' PDM3.sql does not, the main script, PDM1 and PDM2 run in that order.
            If CurrentInstall.InstallType = "PDM" Then
                PDMScript += 1
                CurrentInstall.CurrentScript = CurrentInstall.ServerPath & "Scripts\PDM" & PDMScript.ToString & ".sql"
                If System.IO.File.Exists(CurrentInstall.CurrentScript) = True Then
                    GoTo Repeat
                End If
            End If

            Connection.Close()
            Connection.Dispose()
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
            Try
                Command.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Reads every department from the system database, decrypts its connection string and runs
    ''' UpdateDepartmentDatabase against it. A department that fails is logged and reported in a
    ''' modal message box, which blocks the install until it is dismissed. Result is then reset to
    ''' Success, so one unreachable department does not stop the others or fail the install. Only a
    ''' failure to read the department list returns Failure.
    ''' </summary>
    Private Shared Function UpdateDepartmentDatabases(ByVal CurrentInstall As InstallState) As InstallState
        Dim Connection As SqlConnection = Nothing
        Dim Command As SqlCommand = Nothing
        Dim Adapter As SqlDataAdapter = Nothing
        Dim SQLCB As SqlCommandBuilder = Nothing
        Dim Results As DataSet = Nothing

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            Connection = New SqlConnection

            'Get a list of departments from the system database and update each databases scripts
            If CurrentInstall.SQLConnection.ToUpper.Contains("INTEGRATED SECURITY=TRUE") = True Then
                ' Unlike department connections, the system database connection is built from the
                ' separate server and login fields, as in TestConnection.
                Connection.ConnectionString = "SERVER=" & CurrentInstall.SQLServer & ";DATABASE=" & CurrentInstall.SQLDatabase & ";INTEGRATED SECURITY=True"
            Else
                Connection.ConnectionString = "SERVER=" & CurrentInstall.SQLServer & ";DATABASE=" & CurrentInstall.SQLDatabase & ";UID=" & CurrentInstall.SQLUser & ";PWD=" & CurrentInstall.SQLPassword & ";"
            End If

            Connection.Open()
            Command = New SqlCommand("SELECT departmentid, description, connectionstring FROM departments", Connection)
            Adapter = New SqlDataAdapter(Command)
            SQLCB = New SqlCommandBuilder(Adapter)
            Results = New DataSet
            Adapter.Fill(Results, "Result")
            If Results.Tables.Count > 0 Then
                If Results.Tables(0).Rows.Count > 0 Then
                    'For each department in the system database...
                    For Each DR As DataRow In Results.Tables(0).Rows
                        ' The code and decrypted connection string are stored on the shared state
                        ' because UpdateDepartmentDatabase and SaveDepartmentSetting read
                        ' CurrentDepartmentConnection rather than taking it as a parameter. A
                        ' DBNull in either column makes CStr throw, and the outer Catch then ends
                        ' the whole loop with Failure.
                        CurrentInstall.CurrentDepartmentCode = CStr(DR("departmentid")).ToUpper.Trim
                        CurrentInstall.CurrentDepartmentConnection = InstallerSecurity.Decrypt(CStr(DR("connectionstring")))
                        CurrentInstall = UpdateDepartmentDatabase(CurrentInstall)
                        If CurrentInstall.Result <> InstallState.eResult.Success Then
                            ' UpdateDepartmentDatabase sets LastError in both of its failure
                            ' paths, so LastError.ToString has a value here.
                            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Cannot access database for " & CStr(DR("departmentid")) & "." & vbCrLf & CurrentInstall.LastError.ToString & vbCrLf & vbCrLf)
                            MessageBox.Show("Cannot access database for " & CStr(DR("description")) & "." & vbCrLf & _
                              "Please check [" & CurrentInstall.ServerPath & "Installation Faults.LOG] for more information." & vbCrLf & _
                              CStr(DR("description")) & " will not be updated", "Pegasus Document Managment Server", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            CurrentInstall.Result = InstallState.eResult.Success
                            CurrentInstall.LastError = Nothing
                        End If
                    Next
                End If
            Else
                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = New Exception("Failed to connect to system database")
            End If
            Connection.Close()
            Adapter.Dispose()
            Command.Dispose()
            Connection.Dispose()
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
            Try
                Adapter.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                Command.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Runs Department.sql against one department database, using the connection string left on the
    ''' state by UpdateDepartmentDatabases. Splitting, cleanup, CREATE TABLE rewriting and error
    ''' tolerance are the same as in UpdateSystemDatabase. The differences are that no placeholder
    ''' is substituted and every REMOVE FROM is turned into DELETE FROM. For PDM installs a second
    ''' script from the department templates folder then runs once on the same connection.
    ''' </summary>
    Private Shared Function UpdateDepartmentDatabase(ByVal CurrentInstall As InstallState) As InstallState
        Dim Connection As SqlConnection = Nothing
        Dim Command As SqlCommand = Nothing
        Dim RowsAffected As Integer
        Dim SQLStatement As String
        Dim Statements As String() = Nothing
        Dim ActualStatement As String
        Dim AlterStatements As String() = Nothing

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            Connection = New SqlConnection
            Connection.ConnectionString = CurrentInstall.CurrentDepartmentConnection
            Connection.Open()

            ' ExecuteStatment's extra rules apply only while CurrentScript ends with the main
            ' system script name, so for department scripts only the DELETE and DROP TABLE checks
            ' apply.
            CurrentInstall.CurrentScript = CurrentInstall.ServerPath & "Scripts\Department.sql"
Repeat:
            If System.IO.File.Exists(CurrentInstall.CurrentScript) Then
                SQLStatement = System.IO.File.ReadAllText(CurrentInstall.CurrentScript)
                SQLStatement = SQLStatement.Replace("GO" & vbCrLf, Chr(27))
                Statements = SQLStatement.Split(Chr(27))
            Else
                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = New Exception("Error loading script file")
            End If

            If Not Statements Is Nothing Then
                For Each ActualStatement In Statements
                    If Not AlterStatements Is Nothing Then AlterStatements = Nothing

                    ActualStatement = ActualStatement.Replace(vbCr, " ")
                    ActualStatement = ActualStatement.Replace(vbLf, "")
                    ActualStatement = ActualStatement.Replace(vbTab, "")
                    If ActualStatement.ToUpper.EndsWith("GO") = True Then
                        ActualStatement = ActualStatement.Substring(0, ActualStatement.Length - 2)
                    End If
                    ActualStatement = ActualStatement.Trim

                    If ActualStatement.ToUpper.Trim.StartsWith("CREATE TABLE") = True Then
                        AlterStatements = RewriteStatement(ActualStatement)
                    End If

                    If AlterStatements Is Nothing Then
                        'Execute the statement
                        If ActualStatement <> "" Then
                            If ExecuteStatment(CurrentInstall, ActualStatement) = True Then
                                ' Every script of a department run turns REMOVE FROM into DELETE
                                ' FROM. Unlike the system run, there is no numbered-script
                                ' exception.
                                ActualStatement = ActualStatement.Replace("REMOVE FROM", "DELETE FROM")

                                'Try and insert the rows into the table [This errors if the row already exists]
                                Command = New SqlCommand(ActualStatement, Connection)
                                Try
                                    RowsAffected = Command.ExecuteNonQuery()
                                Catch ex As Exception
                                    If ex.Message Like "*Cannot insert duplicate key row in object*" Or _
                                         ex.Message Like "*Table '*' already has a primary key defined on it*" Or _
                                              ex.Message Like "*Column already has a DEFAULT bound to it*" Or _
                                     ex.Message Like "*The operation failed because an index or statistics with name '*' already exists*" Then
                                    Else
                                        System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Error executing statement [" & ActualStatement & "]" & vbCrLf & ex.ToString & vbCrLf)
                                    End If
                                End Try

                                Command.Dispose()

                            End If
                        End If
                    Else
                        For SQLStmt As Integer = 0 To AlterStatements.Length - 1
                            Command = New SqlCommand(AlterStatements(SQLStmt), Connection)
                            Try
                                RowsAffected = Command.ExecuteNonQuery()
                            Catch ex As Exception
                                If ex.Message Like "*Cannot insert duplicate key row in object*" Or _
                                     ex.Message Like "*Table '*' already has a primary key defined on it*" Or _
                                              ex.Message Like "*Column already has a DEFAULT bound to it*" Or _
                                     ex.Message Like "*The operation failed because an index or " & _
                                                     "statistics with name '*' already " & _
                                                     "exists*" Then
                                Else
                                    System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Error executing statement [" & ActualStatement & "]" & vbCrLf & ex.ToString & vbCrLf)
                                End If
                            End Try

                            Command.Dispose()
                        Next
                    End If

                Next
            End If

            If CurrentInstall.InstallType = "PDM" Then
                ' This check makes the template script run once. After its pass CurrentScript ends
                ' with that file name, so the second visit skips the jump. The comparison is on
                ' upper case, so the extension's case does not matter.
                If CurrentInstall.CurrentScript.ToUpper.EndsWith("\OPERAII.SQL") = False Then
                    CurrentInstall.CurrentScript = CurrentInstall.ServerPath & "Templates\Department Scripts\OperaII.SQL"
                    If System.IO.File.Exists(CurrentInstall.CurrentScript) = True Then
                        GoTo Repeat
                    End If
                End If

            End If

            Connection.Close()
            Connection.Dispose()
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
            Try
                Command.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
        End Try

        Return CurrentInstall
    End Function

    Private Shared Function InsertDefaultsForDepartment(ByVal CurrentInstall As InstallState) As InstallState
        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Inserts a row into the environment table only if no row has the same userid and EnvVariable,
    ''' so a value that already exists is never overwritten on reinstall. It connects with the full
    ''' SQLConnection string from the install parameters. A failed insert is only logged and Result
    ''' stays Success; only a connection-level error returns Failure.
    ''' </summary>
    Private Shared Function SaveSystemSetting(ByVal CurrentInstall As InstallState, ByVal UserID As String, ByVal EnvVariable As String, ByVal EnvValue As String) As InstallState
        Dim Connection As SqlConnection = Nothing
        Dim Command As SqlCommand = Nothing
        Dim RowsAffected As Integer
        Dim SQLStatement As String

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            Connection = New SqlConnection
            Connection.ConnectionString = CurrentInstall.SQLConnection
            Connection.Open()

            'Compile the SQL Statment to insert the system setting
            SQLStatement = "IF NOT EXISTS (SELECT * FROM environment WHERE userid=@UserID and EnvVariable=@EnvVariable) INSERT INTO environment (userid, envvariable, envvalue) VALUES (@UserID, @EnvVariable, @EnvValue)"
            Command = New SqlCommand(SQLStatement, Connection)
            Command.Parameters.AddWithValue("@UserID", UserID)
            Command.Parameters.AddWithValue("@EnvVariable", EnvVariable)
            Command.Parameters.AddWithValue("@EnvValue", EnvValue)
            Try
                RowsAffected = Command.ExecuteNonQuery()
            Catch ex As Exception
                System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Error executing statement [" & SQLStatement & "]" & vbCrLf & ex.ToString)
            End Try
            Command.Dispose()

            Connection.Close()
            Connection.Dispose()
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
            Try
                Command.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Same insert-if-absent rule as SaveSystemSetting, but against the department database in
    ''' CurrentDepartmentConnection. That value must be set first, as the loop in
    ''' UpdateDepartmentDatabases does.
    ''' </summary>
    Private Shared Function SaveDepartmentSetting(ByVal CurrentInstall As InstallState, ByVal UserID As String, ByVal EnvVariable As String, ByVal EnvValue As String) As InstallState
        Dim Connection As SqlConnection = Nothing
        Dim Command As SqlCommand = Nothing
        Dim RowsAffected As Integer
        Dim SQLStatement As String

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            Connection = New SqlConnection
            Connection.ConnectionString = CurrentInstall.CurrentDepartmentConnection
            Connection.Open()

            'Compile the SQL Statment to insert the department setting
            SQLStatement = "IF NOT EXISTS (SELECT * FROM environment WHERE userid=@UserID and EnvVariable=@EnvVariable) INSERT INTO environment (userid, envvariable, envvalue) VALUES (@UserID, @EnvVariable, @EnvValue)"
            Command = New SqlCommand(SQLStatement, Connection)
            Command.Parameters.AddWithValue("@UserID", UserID)
            Command.Parameters.AddWithValue("@EnvVariable", EnvVariable)
            Command.Parameters.AddWithValue("@EnvValue", EnvValue)
            Try
                RowsAffected = Command.ExecuteNonQuery()
            Catch ex As Exception
                System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Error executing statement [" & SQLStatement & "]" & vbCrLf & ex.ToString)
            End Try
            Command.Dispose()

            Connection.Close()
            Connection.Dispose()
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
            Try
                Command.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                Connection.Close()
            Catch ex2 As Exception
            End Try
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Returns False for statements that must not run. Any statement containing "DELETE " or "DROP
    ''' TABLE" anywhere, in any case, is skipped in every script, even when the words only appear
    ''' inside a string literal. For PDM installs running the main system script, the seed inserts
    ''' for users, roles, departments, licensing, access and role links, plus two named settings,
    ''' are skipped as well.
    ''' </summary>
    Private Shared Function ExecuteStatment(ByVal CurrentInstall As InstallState, ByVal Statement As String) As Boolean
        ExecuteStatment = True

        'Work out if this part of the script can be run at this time.
        'Use this to prevent major gotchas
        If Statement.ToUpper.IndexOf("DELETE ") > -1 Then ExecuteStatment = False
        If Statement.ToUpper.IndexOf("DROP TABLE") > -1 Then ExecuteStatment = False

        'Do this for each script
        If CurrentInstall.InstallType = "PDM" And CurrentInstall.CurrentScript.ToUpper.EndsWith("WINDIP_ENTERPRISE.SQL") = True Then
            ' Unlike the checks below, this one is case-sensitive. It matches only this exact
            ' spelling of the administrator role insert.
            If Statement.Contains("INSERT INTO userroles ([UserID], [RoleID]) VALUES ('ADMINISTRATOR'") = True Then ExecuteStatment = False
            If Statement.ToUpper.Contains("INSERT INTO NAVIGATOR_ACCESS") = True Then ExecuteStatment = False
            ' Because Contains matches prefixes, this check also catches "INSERT INTO
            ' DEPARTMENTS_ACCESS", so the separate check below never changes the outcome. "INSERT
            ' INTO USERS" does not match "INSERT INTO USERROLES", which is why USERROLES needs its
            ' own check.
            If Statement.ToUpper.Contains("INSERT INTO DEPARTMENTS") = True Then ExecuteStatment = False
            If Statement.ToUpper.Contains("INSERT INTO LICENSING") = True Then ExecuteStatment = False
            If Statement.ToUpper.Contains("INSERT INTO USERS") = True Then ExecuteStatment = False
            If Statement.ToUpper.Contains("INSERT INTO ROLES") = True Then ExecuteStatment = False
            If Statement.ToUpper.Contains("INSERT INTO DEPARTMENTS_ACCESS") = True Then ExecuteStatment = False
            If Statement.ToUpper.Contains("INSERT INTO USERROLES") = True Then ExecuteStatment = False
            If Statement.ToUpper.Contains("'CURRENT_DEPARTMENT'") = True Then ExecuteStatment = False
            If Statement.ToUpper.Contains("'SUPPORT_EMAIL_ADDRESS'") = True Then ExecuteStatment = False
        End If

        Return ExecuteStatment
    End Function

    ''' <summary>
    ''' Turns one CREATE TABLE batch into statements that can run against an existing schema. The
    ''' first statement creates the table only if it is missing. Each following statement alters one
    ''' column if it exists, or adds it if not. Every statement runs through sp_executesql with its
    ''' single quotes doubled. The input must bracket the table name and each column name and
    ''' separate columns with " , ". For example "CREATE TABLE [dbo].[T] ( [A] int NULL , [B] int
    ''' NULL )" gives three statements.
    ''' </summary>
    Private Shared Function RewriteStatement(ByVal Statement As String) As String()
        ' Takes the text before the first "(", so the table name must appear before any
        ' parenthesis.
        Dim NewStatement As String = Statement.Substring(0, Statement.IndexOf("("))
        Dim FieldName As String

        ' Takes the text from the first "[" to the last "]" of that prefix, so "CREATE TABLE
        ' [dbo].[Docs] " gives "[dbo].[Docs]". This is used both in object_id and in the ALTER
        ' TABLE text.
        Dim TableName As String = NewStatement.Substring(NewStatement.IndexOf("["), NewStatement.LastIndexOf("]") - NewStatement.IndexOf("[") + 1)

        ' The length is LastIndexOf(")") minus IndexOf("("), so the closing parenthesis is kept.
        ' For "X (a )" the "(" is at 2 and the ")" is at 5, which gives Substring(3, 3) = "a )".
        Dim FieldData As String = Statement.Substring(Statement.IndexOf("(") + 1, Statement.LastIndexOf(")") - Statement.IndexOf("(")).Trim
        ' Only " , " with a space on both sides splits fields, so "decimal (18, 2)" stays inside
        ' its column definition.
        FieldData = FieldData.Replace(" , ", "|") 'This is around a bug on field names that are described with the word MODIFIES(CONTRACT)  nvarchar (50)     NULL,
        Dim StatementBits As String() = Nothing

        Dim Fields As String()
        Dim x As Integer

        ' Removes the closing parenthesis kept above when a space comes before it, as in "a )".
        ' The scripts must put that space before the final ")".
        If FieldData.Trim.EndsWith(" )") = True Then FieldData = FieldData.Substring(0, FieldData.Length - 2)
        Fields = FieldData.Split("|"c)
        ' StatementBits is always Nothing at this point, so this makes a single slot. The loop
        ' below grows the array by one for each column.
        If StatementBits Is Nothing Then
            ReDim StatementBits(0)
        Else
            ReDim Preserve StatementBits((StatementBits.Length))
        End If
        ' The original CREATE TABLE runs only when object_id finds no object with that name.
        ' Quotes are doubled because the statement becomes an N'...' literal.
        StatementBits(StatementBits.Length - 1) = "IF NOT EXISTS (SELECT name FROM sysobjects WHERE id=object_id(N'" & TableName & "')) EXECUTE sp_executesql N'" & Statement.Replace("'", "''") & "'"

        For x = 0 To Fields.Length - 1
            ' The column name is taken from between the first "[" and the next "]" of the field. A
            ' field without brackets makes Substring throw, and UpdateSystemDatabase's outer Catch
            ' then ends the script run with Failure.
            FieldName = Fields(x).Substring(Fields(x).IndexOf("[") + 1, Fields(x).IndexOf("]") - (Fields(x).IndexOf("[") + 1))
            If StatementBits Is Nothing Then
                ReDim StatementBits(0)
            Else
                ReDim Preserve StatementBits((StatementBits.Length))
            End If

            ' The IDENTITY property is removed because SQL Server cannot add it through ALTER
            ' COLUMN, so the identity comes only from the guarded CREATE. Only this exact spacing,
            ' "IDENTITY (1, 1)", is removed.
            Fields(x) = Fields(x).Replace("IDENTITY (1, 1)", "")
            ' The existence test uses syscolumns for this table, so each column either keeps its
            ' definition through ALTER COLUMN or is added. The result always has one more entry
            ' than the number of fields.
            StatementBits(StatementBits.Length - 1) = "IF EXISTS (SELECT name FROM syscolumns WHERE id=object_id(N'" & TableName & "') AND name='" & FieldName & "') EXECUTE sp_executesql N'" & ("ALTER TABLE " & TableName & " ALTER COLUMN " & Fields(x)).Replace("'", "''") & "' ELSE EXECUTE sp_executesql N'" & ("ALTER TABLE " & TableName & " ADD " & Fields(x)).Replace("'", "''") & "'"
        Next

        Return StatementBits
    End Function

#End Region

    ''' <summary>
    ''' Runs only for a newly created database (SQLDataUpgrade False). It creates the demo archive
    ''' and retrieval folders and stores their paths, each with a trailing backslash, as SYSTEM
    ''' settings in the system database. The two blocks are independent, so the second runs even if
    ''' the first fails. SaveSystemSetting's returned state is discarded, so a database error there
    ''' does not change Result here.
    ''' </summary>
    Private Shared Function CreateDemoQueues(ByVal CurrentInstall As InstallState) As InstallState
        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        If CurrentInstall.SQLDataUpgrade = False Then
            Try
                System.IO.Directory.CreateDirectory(CurrentInstall.ServerPath & "Queues\Demonstration Department\Archive Queue")
                SaveSystemSetting(CurrentInstall, "SYSTEM", "DID1_ArchivingQueueLocation", CurrentInstall.ServerPath & "Queues\Demonstration Department\Archive Queue\")
            Catch ex As Exception
                System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = ex
            End Try
            Try
                System.IO.Directory.CreateDirectory(CurrentInstall.ServerPath & "Queues\Demonstration Department\Retrieval Bin")
                SaveSystemSetting(CurrentInstall, "SYSTEM", "DID1_RetrievalLocation", CurrentInstall.ServerPath & "Queues\Demonstration Department\Retrieval Bin\")
            Catch ex As Exception
                System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = ex
            End Try
        End If

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Uninstalls the service first, then runs installutil from the framework folder under
    ''' SYSTEMROOT against the service executable, polling every 100 ms until the process exits. The
    ''' exit code is not read, so Result is Success unless Process.Start throws, and that exception
    ''' goes to the caller.
    ''' </summary>
    Private Shared Function InstallService(ByVal CurrentInstall As InstallState, ByVal Service As String) As InstallState
        Dim ServiceUtility As Process
        Dim ServiceUtilityDetails As ProcessStartInfo

        Dim RuntimePath As String = System.Environment.GetEnvironmentVariable("SYSTEMROOT") & "\Microsoft.net\Framework\v2.0.50727\"
        ServiceUtilityDetails = New ProcessStartInfo

        ' UninstallService's Result is overwritten just below, so removing a service that was
        ' never registered does not stop the install.
        CurrentInstall = UninstallService(CurrentInstall, Service) 'Uninstall first to clear the slate

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        ServiceUtilityDetails.WorkingDirectory = System.IO.Path.GetTempPath
        ServiceUtilityDetails.FileName = RuntimePath & "installutil"
        ' The UNC form from NetworkServerPath is used when the install folder is on a mapped
        ' drive. The path is quoted because service file names may contain spaces.
        ServiceUtilityDetails.Arguments = Chr(34) & CurrentInstall.NetworkServerPath & Service & Chr(34)
        ServiceUtilityDetails.CreateNoWindow = True
        ServiceUtilityDetails.WindowStyle = ProcessWindowStyle.Hidden

        ServiceUtility = Process.Start(ServiceUtilityDetails)

        'Wait for the installutil process to return
        Do While ServiceUtility.HasExited = False
            System.Threading.Thread.Sleep(100)
        Loop
        ServiceUtility.Close()

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Runs installutil with /uninstall for the service executable and waits for it to exit. The
    ''' outcome is not checked, so Result is always Success unless starting the process throws.
    ''' </summary>
    Private Shared Function UninstallService(ByVal CurrentInstall As InstallState, ByVal Service As String) As InstallState
        Dim ServiceUtility As Process
        Dim ServiceUtilityDetails As ProcessStartInfo

        Dim RuntimePath As String = System.Environment.GetEnvironmentVariable("SYSTEMROOT") & "\Microsoft.net\Framework\v2.0.50727\"
        ServiceUtilityDetails = New ProcessStartInfo

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        ServiceUtilityDetails.WorkingDirectory = System.IO.Path.GetTempPath
        ServiceUtilityDetails.FileName = RuntimePath & "installutil"
        ServiceUtilityDetails.Arguments = "/uninstall " & Chr(34) & CurrentInstall.NetworkServerPath & Service & Chr(34)
        ServiceUtilityDetails.CreateNoWindow = True
        ServiceUtilityDetails.WindowStyle = ProcessWindowStyle.Hidden

        ServiceUtility = Process.Start(ServiceUtilityDetails)

        'Wait for the installutil process to return
        Do While ServiceUtility.HasExited = False
            System.Threading.Thread.Sleep(100)
        Loop
        ServiceUtility.Close()

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Copies every .ico file from Icons\PDM into Icons, overwriting files with the same name. A
    ''' file that fails to copy is logged and skipped. Only a failure to list the source folder, for
    ''' example when it is missing, returns Failure.
    ''' </summary>
    Private Shared Function UpdateIcons(ByVal CurrentInstall As InstallState) As InstallState
        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            Dim Files As String() = IO.Directory.GetFiles(CurrentInstall.ServerPath & "Icons\PDM", "*.ico")
            For Each FileName As String In Files
                Try
                    System.IO.File.Copy(FileName, CurrentInstall.ServerPath & "Icons\" & System.IO.Path.GetFileName(FileName), True)
                Catch ex As Exception
                    System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)
                End Try
            Next
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Creates the network share only when ServerPath and NetworkServerPath match, ignoring case.
    ''' Install_Server makes them match for local drives and UNC input, so installs on mapped
    ''' network drives are not shared. The trailing backslash is removed to give the folder, so
    ''' "D:\DM\" becomes "D:\DM". The share allows unlimited users and disables offline caching, and
    ''' net's own result is not checked.
    ''' </summary>
    Private Shared Function AddShares(ByVal CurrentInstall As InstallState) As InstallState
        Dim ShareFolder As String

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try

            If CurrentInstall.ServerPath.ToUpper = CurrentInstall.NetworkServerPath.ToUpper Then
                ShareFolder = CurrentInstall.ServerPath.Substring(0, CurrentInstall.ServerPath.Length - 1)
                If CurrentInstall.InstallType = "PDM" Then
                    ' The share name depends on InstallType. Install_Server always sets "PDM", so
                    ' that branch is taken from this entry point.
                    RunInstaller("net", "share " & Chr(34) & "Document Management" & Chr(34) & "=" & Chr(34) & ShareFolder & Chr(34) & " /unlimited /cache:none")
                Else
                    RunInstaller("net", "share " & Chr(34) & "WinDIP Enterprise" & Chr(34) & "=" & Chr(34) & ShareFolder & Chr(34) & " /unlimited /cache:none")
                End If
            End If

        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Deletes the share named for the install type. Unlike AddShares, it starts net without
    ''' waiting for it to exit or checking the result.
    ''' </summary>
    Private Shared Function RemoveShares(ByVal CurrentInstall As InstallState) As InstallState
        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try

            If CurrentInstall.InstallType = "PDM" Then
                Process.Start("net", "share " & Chr(34) & "Document Management" & Chr(34) & " /DELETE")
            Else
                Process.Start("net", "share " & Chr(34) & "WinDIP Enterprise" & Chr(34) & " /DELETE")
            End If

        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Archives the current install into one timestamped file under ServerPath\Backup. If
    ''' ServerPath holds two files or fewer, it returns without writing a backup. Otherwise it
    ''' records every folder path and adds files of fixed names and extensions from each folder.
    ''' Each file is stored under a random .bin name with a Base64 NAME property holding its
    ''' relative path, the same layout Extract_New_Files reads from a package. Exceptions are not
    ''' caught here; Backup_Existing_Install handles them.
    ''' </summary>
    Private Shared Function Start_Backup(ByVal CurrentInstall As InstallState) As InstallState
        Dim BuFile As String
        Dim DSI As DocumentSecurity.InformationLoader

        Dim Files As String() = System.IO.Directory.GetFiles(CurrentInstall.ServerPath)
        Dim Directories As String()
        Dim CurrentFolder As String

        Dim Counter As Integer
        If Files Is Nothing Then Return CurrentInstall
        ' Only files directly in ServerPath are counted, so a folder with two top-level files and
        ' many subfolders is still not backed up.
        If Files.Length <= 2 Then Return CurrentInstall

        ' InstalledClean is cleared only when a backup actually starts, so the early returns above
        ' leave it unchanged.
        CurrentInstall.InstalledClean = False
        If Not System.IO.Directory.Exists(CurrentInstall.ServerPath & "Backup") Then System.IO.Directory.CreateDirectory(CurrentInstall.ServerPath & "Backup")

        ' The name holds year, month and day, then time on a 24-hour clock down to the second, so
        ' names sort in time order. Two backups started in the same second would get the same
        ' name.
        BuFile = "Backup_" & Now.ToString("yyyyMMdd_HHmmss") & ".BAK"
        BuFile = CurrentInstall.ServerPath & "Backup\" & BuFile
        CurrentInstall.CurrentBackupFile = BuFile

        DSI = New DocumentSecurity.InformationLoader
        DSI.Filename = BuFile

        ' GetDirectories returns all subfolders at any depth, and the array is grown by one so
        ' ServerPath itself is included and its files are backed up too.
        Directories = GetDirectories(CurrentInstall.ServerPath)
        ReDim Preserve Directories(Directories.Length)
        Directories(Directories.Length - 1) = CurrentInstall.ServerPath

        Counter = 0
        For Each CurrentFolder In Directories
            ' Folder_n properties store each path with ServerPath removed, so "D:\DM\Icons" is
            ' stored as "Icons". Replace removes every occurrence of ServerPath in the path, not
            ' only the leading one.
            DSI.DocumentSecurityInformation.Documents.Properties.Add(New DocumentSecurity.DocumentProperty("Folder_" & Counter.ToString, CurrentFolder.Replace(CurrentInstall.ServerPath, "")))
            Counter += 1
        Next

        mFileCount = 0
        For Each CurrentFolder In Directories
            ' Any folder whose full upper-case path contains "BACKUP" is skipped, which keeps
            ' earlier archives out of the new one. If ServerPath itself contains that word, every
            ' folder is skipped.
            If CurrentFolder.ToUpper Like "*BACKUP*" Then
            Else
                ' Files are collected pattern by pattern. Directory.GetFiles treats a
                ' three-character extension pattern as a prefix, so "*.HTM" also picks up .html
                ' files and "*.TXT" picks up longer extensions that start with "txt".
                Files = System.IO.Directory.GetFiles(CurrentFolder, "INSTALL_JS.BAT")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "PDM.DAT")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.CONFIG")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.WEI")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.SQL")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.ICO")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.BMP")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.JPG")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.GIF")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.CUR")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.OCX")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.DLL")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.EXE")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.RPT")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.REG")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.CSS")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.HTM")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.JDB")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.JDT")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.WDC")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)

                Files = System.IO.Directory.GetFiles(CurrentFolder, "*.TXT")
                WriteOutFiles(Files, DSI, CurrentInstall.ServerPath)
            End If

        Next

        ' The archive is written only here, after all files are added. An exception earlier leaves
        ' CurrentBackupFile set but no file written.
        DSI.Save()

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Adds each file's bytes to the archive under a new GUID-based .bin name, with a NAME property
    ''' holding the Base64 relative path. For example, with base "D:\DM\" the file "D:\DM\Bin\a.dll"
    ''' is named "Bin\a.dll". BaseFolder must end with a backslash so the stored names have no
    ''' leading backslash, because Extract_New_Files puts ServerPath straight in front of them.
    ''' </summary>
    Private Shared Sub WriteOutFiles(ByVal Files As String(), ByVal DSI As DocumentSecurity.InformationLoader, ByVal BaseFolder As String)
        For Each CurrentFile As String In Files
            If CurrentFile.ToUpper.EndsWith("SP.EXE") = False Then
                ' Can conflict with the backup routine, in particular the service pack
                ' which may contain previous backups
                Dim DBin As DocumentSecurity.File = DSI.AddDocument(GetFileBuffer(CurrentFile), System.Guid.NewGuid.ToString & ".bin")
                DBin.Properties.Add(New DocumentSecurity.DocumentProperty("NAME", EncodeBase64(CurrentFile.Replace(BaseFolder, ""))))
                mFileCount += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the whole file into one array, or returns Nothing if the file no longer exists. The
    ''' length goes through CInt, so a file over Integer.MaxValue bytes throws an OverflowException.
    ''' </summary>
    Private Shared Function GetFileBuffer(ByVal Filename As String) As Byte()
        If System.IO.File.Exists(Filename) = True Then
            Dim FS As New System.IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read)
            Dim BS As New System.IO.BufferedStream(FS)
            Dim BR As New System.IO.BinaryReader(BS)
            Dim Buffer As Byte() = BR.ReadBytes(CInt(BS.Length))

            BR.Close()
            BS.Close()
            FS.Close()

            Return Buffer
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Lists all subfolders recursively. Each folder's direct children come first, followed by the
    ''' full lists of each child in turn, so for A containing B and C, with D inside B, the result
    ''' is B, C, D. x marks where the next block is copied.
    ''' </summary>
    Private Shared Function GetDirectories(ByVal Folder As String) As String()
        Dim Result As String() = Nothing
        Dim SubFolder As String
        Dim Folders As String()
        Dim x As Integer

        x = 0

        Folders = System.IO.Directory.GetDirectories(Folder)

        ' With no subfolders this gives a zero-length array, so callers always get an array and
        ' never Nothing. The Length check in the loop skips copying empty results.
        ReDim Preserve Result(Folders.Length - 1)
        Folders.CopyTo(Result, x)
        x = Result.Length

        For Each SubFolder In Folders
            Folders = GetDirectories(SubFolder)
            If Folders.Length > 0 Then
                ReDim Preserve Result(Result.Length - 1 + Folders.Length)
                Folders.CopyTo(Result, x)
                x = Result.Length
            End If
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Registers .NET assemblies in the install folder with regasm /codebase and COM controls with
    ''' regsvr32, all silently. Failures are absorbed by On Error Resume Next and by RunInstaller's
    ''' own Catch. The method does not touch Result, so whatever Result it receives is what it
    ''' returns.
    ''' </summary>
    Private Shared Function RegisterClientControls(ByVal CurrentInstall As InstallState) As InstallState
        'In Case they are not already registered on the server, register .NET Components
        Dim regasm_path As String = System.Environment.GetEnvironmentVariable("SYSTEMROOT") & "\Microsoft.net\Framework\v2.0.50727\"
        Dim regsvr_path As String = System.Environment.GetEnvironmentVariable("SYSTEMROOT") & "\System32\"
        On Error Resume Next
        RunInstaller(regasm_path & "regasm", Chr(34) & CurrentInstall.ServerPath & "WinDIP_Addin.dll" & Chr(34) & " /codebase /nologo /silent")
        RunInstaller(regasm_path & "regasm", Chr(34) & CurrentInstall.ServerPath & "windip_plug_in.dll" & Chr(34) & " /codebase /nologo /silent")
        RunInstaller(regasm_path & "regasm", Chr(34) & CurrentInstall.ServerPath & "addins.dll" & Chr(34) & " /codebase /nologo /silent")
        RunInstaller(regasm_path & "regasm", Chr(34) & CurrentInstall.ServerPath & "WinDIP_Interface_For_Prospect.dll" & Chr(34) & " /codebase /nologo /silent")
        RunInstaller(regasm_path & "regasm", Chr(34) & CurrentInstall.ServerPath & "WinDIPE EPR Plugin.dll" & Chr(34) & " /codebase /nologo /silent")
        RunInstaller(regasm_path & "regasm", Chr(34) & CurrentInstall.ServerPath & "Toolkit.dll" & Chr(34) & " /codebase /nologo /silent")
        RunInstaller(regsvr_path & "regsvr32", Chr(34) & CurrentInstall.ServerPath & "WinDIP.ocx" & Chr(34) & " /s")
        RunInstaller(regsvr_path & "regsvr32", Chr(34) & CurrentInstall.ServerPath & "MSFLXGRD.OCX" & Chr(34) & " /s")
        RunInstaller(regsvr_path & "regsvr32", Chr(34) & CurrentInstall.ServerPath & "MSMAPI32.OCX" & Chr(34) & " /s")
        On Error GoTo 0

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Starts the program hidden, with the temp folder as its working directory, and polls every
    ''' 100 ms until it exits. If starting with arguments throws, it tries once more with no
    ''' arguments. If that also fails, InstallerProcess is still Nothing, the HasExited check
    ''' throws, and the outer Catch absorbs it. The method returns an empty string in every case,
    ''' and the exit code is never read.
    ''' </summary>
    Private Shared Function RunInstaller(ByVal ProgramPath As String, ByVal Arguments As String) As String
        Try
            Dim ProcessDetails As ProcessStartInfo = New ProcessStartInfo
            Dim InstallerProcess As Process = Nothing

            ProcessDetails.FileName = ProgramPath
            ProcessDetails.Arguments = Arguments
            ProcessDetails.CreateNoWindow = True

            ProcessDetails.WorkingDirectory = System.IO.Path.GetTempPath
            ProcessDetails.WindowStyle = ProcessWindowStyle.Hidden

            Try
                InstallerProcess = Process.Start(ProcessDetails)
            Catch ex As Exception
                Try
                    ProcessDetails.Arguments = ""
                    InstallerProcess = Process.Start(ProcessDetails)
                Catch ex2 As Exception
                End Try
            End Try

            'Wait for the process to return
            Do While InstallerProcess.HasExited = False
                System.Threading.Thread.Sleep(100)
            Loop
            InstallerProcess.Close()
        Catch ex As Exception
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Works out the server name from the "SI" parameter. For a UNC path it is the host part; for a
    ''' drive path it comes from a WMI LogicalDisk lookup. With that name it uses caspol to remove a
    ''' machine-level code group by name and then add one that grants FullTrust to every URL under
    ''' \\server\*, once each for the 32-bit and 64-bit framework folders. With no "SI" parameter,
    ''' or no usable server name, nothing is changed.
    ''' </summary>
    Public Shared Sub Check_Prerequisites(ByVal Context As System.Configuration.Install.InstallContext)
        'Grant full trust to assemblies run from the installation server

        Dim RuntimePath32 As String
        Dim RuntimePath64 As String
        Dim ServerName As String = ""
        Dim Disk As DM_Install.ROOT.CIMV2.LogicalDisk
        Dim Disks As DM_Install.ROOT.CIMV2.LogicalDisk.LogicalDiskCollection
        Dim Proot As String
        Dim IBS As Integer

        RuntimePath32 = System.Environment.GetEnvironmentVariable("SYSTEMROOT") & "\Microsoft.net\Framework\v2.0.50727\"
        RuntimePath64 = System.Environment.GetEnvironmentVariable("SYSTEMROOT") & "\Microsoft.net\Framework64\v2.0.50727\"

        If Context.Parameters.Item("SI") Is Nothing = False Then
            Proot = Context.Parameters.Item("SI")
            If Proot.StartsWith("\") = True Then
                ' A single leading backslash is doubled, so "\FS1\DM" becomes "\\FS1\DM". The next
                ' backslash is then searched for from index 2: for "\\FS1\DM" it is at 5, giving
                ' Substring(2, 3) = "FS1", and "\\FS1" with no further backslash gives "FS1".
                If Proot.StartsWith("\\") = False Then Proot = "\" & Proot
                IBS = Proot.IndexOf("\", 2)
                If IBS > -1 Then
                    ServerName = Proot.Substring(2, IBS - 2)
                Else
                    ServerName = Proot.Substring(2).Trim
                End If
            Else
                ' GetPathRoot turns "D:\DM" into "D:\", and its first two characters are compared
                ' with each disk's DeviceID.
                Proot = System.IO.Path.GetPathRoot(Proot)
                Disks = DM_Install.ROOT.CIMV2.LogicalDisk.GetInstances
                For Each Disk In Disks
                    ' The drive letter ("C:") is matched against the WMI LogicalDisk device IDs. A
                    ' local disk means this machine. A mapped drive gives the server from its
                    ' provider name, such as "\\FILES01\DM". Other drive types leave ServerName
                    ' empty.
                    If Disk.DeviceID.ToUpper = Proot.Substring(0, 2).ToUpper Then
                        If Disk.DriveType = DM_Install.ROOT.CIMV2.LogicalDisk.DriveTypeValues.Local_Disk Then
                            ServerName = My.Computer.Name
                        End If
                        If Disk.DriveType = DM_Install.ROOT.CIMV2.LogicalDisk.DriveTypeValues.Network_Drive Then
                            IBS = Disk.ProviderName.IndexOf("\", 2)
                            If IBS > -1 Then
                                ServerName = Disk.ProviderName.Substring(2, IBS - 2)
                            Else
                                ServerName = Disk.ProviderName.Substring(2).Trim
                            End If
                        End If
                        Exit For
                    End If
                Next
            End If
        End If

        Try
            If ServerName <> "" Then
                ' The existing group is removed before it is added again, so running the install
                ' again does not create a duplicate group. RunInstaller absorbs errors, so a
                ' machine without the 64-bit framework folder just skips those calls.
                RunInstaller(RuntimePath32 & "caspol", "-q -m -rg WinDIP_DM")
                RunInstaller(RuntimePath64 & "caspol", "-q -m -rg WinDIP_DM")
                ' The #servername# placeholder is replaced after the whole argument string is
                ' built, so the server name lands inside the UNC URL pattern.
                RunInstaller(RuntimePath32 & "caspol", ("-q -m -ag 1 -url \\#servername#\* FullTrust -exclusive on -levelfinal on -n WinDIP_DM -d " & Chr(34) & "WinDIP Enterprise" & Chr(34)).Replace("#servername#", ServerName))
                RunInstaller(RuntimePath64 & "caspol", ("-q -m -ag 1 -url \\#servername#\* FullTrust -exclusive on -levelfinal on -n WinDIP_DM -d " & Chr(34) & "WinDIP Enterprise" & Chr(34)).Replace("#servername#", ServerName))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for the server install. It reads the source folder (SD), install folder (SI) and
    ''' connection string (SC) parameters, normalises both paths to end with a backslash, and works
    ''' out a UNC NetworkServerPath. These values go into StateSaver under SD, SI, NSI and SC. It
    ''' then runs the staged steps, checking Result after each one. InstallType is fixed to "PDM"
    ''' here, so the non-PDM branches of the steps are not reached from this method.
    ''' </summary>
    Public Shared Sub Install_Server(ByRef Context As System.Configuration.Install.InstallContext, ByRef StateSaver As System.Collections.IDictionary)
        'The installation is in 4 distinct stages
        'Stage 1 - Uninstall the bad bits ( services and shared resorces etc )
        'Stage 2 - Backup the existing application
        'Stage 3 - Copy new files into a temp directory, manipulate database and copy the new files into place
        'Stage 4 - Install services and shares

        Dim CurrentInstall As New InstallState
        Dim Disks As DM_Install.ROOT.CIMV2.LogicalDisk.LogicalDiskCollection
        Dim Disk As DM_Install.ROOT.CIMV2.LogicalDisk
        Dim Proot As String

        CurrentInstall.InstallType = "PDM"

        If Context.Parameters.Item("SD") Is Nothing = False Then
            CurrentInstall.SourcePath = Context.Parameters.Item("SD").Trim
            If CurrentInstall.SourcePath.StartsWith("\") = True Then
                ' A single leading backslash is doubled into UNC form, as in Check_Prerequisites.
                If CurrentInstall.SourcePath.StartsWith("\\") = False Then CurrentInstall.SourcePath = "\" & CurrentInstall.SourcePath
            End If
        End If
        If CurrentInstall.SourcePath.EndsWith("\") = False Then CurrentInstall.SourcePath &= "\"

        If Context.Parameters.Item("SI") Is Nothing = False Then
            CurrentInstall.ServerPath = Context.Parameters.Item("SI").Trim
            If CurrentInstall.ServerPath.StartsWith("\") = True Then
                If CurrentInstall.ServerPath.StartsWith("\\") = False Then CurrentInstall.ServerPath = "\" & CurrentInstall.ServerPath
                ' For a UNC install folder the network path is the install path itself, which also
                ' lets AddShares share it.
                CurrentInstall.NetworkServerPath = CurrentInstall.ServerPath
            Else
                Proot = System.IO.Path.GetPathRoot(CurrentInstall.ServerPath)
                Proot = Proot.Substring(0, 2)
                Disks = DM_Install.ROOT.CIMV2.LogicalDisk.GetInstances
                For Each Disk In Disks
                    If Disk.DeviceID.ToUpper = Proot.ToUpper Then
                        If Disk.DriveType = DM_Install.ROOT.CIMV2.LogicalDisk.DriveTypeValues.Network_Drive Then
                            ' For a mapped drive the drive letter is replaced with the provider's
                            ' UNC root. For example, "Z:\DM" with provider "\\FS1\Apps" becomes
                            ' "\\FS1\Apps\DM". For local drives the path stays the same.
                            CurrentInstall.NetworkServerPath = CurrentInstall.ServerPath.Replace(Proot, Disk.ProviderName)
                        Else
                            CurrentInstall.NetworkServerPath = CurrentInstall.ServerPath
                        End If
                        Exit For
                    End If
                Next
                Disks = Nothing
            End If
        End If
        If CurrentInstall.ServerPath.EndsWith("\") = False Then CurrentInstall.ServerPath &= "\"
        If CurrentInstall.NetworkServerPath.EndsWith("\") = False Then CurrentInstall.NetworkServerPath &= "\"

        If Context.Parameters.Item("SC") Is Nothing = False Then CurrentInstall.SQLConnection = Context.Parameters.Item("SC").Trim

        ' The normalised values are saved in the installer's state dictionary so later install
        ' phases can read the same paths and connection string.
        StateSaver.Add("SD", CurrentInstall.SourcePath)
        StateSaver.Add("SI", CurrentInstall.ServerPath)
        StateSaver.Add("NSI", CurrentInstall.NetworkServerPath)
        StateSaver.Add("SC", CurrentInstall.SQLConnection)

        ' Check_User_Activity returns Success without checking anything. A failed registry read
        ' stops the install here with the user-activity message.
        CurrentInstall = Check_Registry(CurrentInstall)
        If CurrentInstall.Result = InstallState.eResult.Success Then
            CurrentInstall = Check_User_Activity(CurrentInstall)
        Else
            Throw New System.Configuration.Install.InstallException("Cannot install while users are still using the system")
        End If
        ' TestConnection also sets SQLDataUpgrade, which decides whether Execute_SQL_Scripts
        ' creates or updates the databases, so it must run before that step.
        CurrentInstall = TestConnection(CurrentInstall)
        If CurrentInstall.Result <> InstallState.eResult.Success Then Throw New System.Configuration.Install.InstallException("Failed to connect to SQL server, Please check the connection parameters and try again")
        ' Clean, Fix and Upgrade (which Check_Registry sets when the last install finished) all run
        ' the stages.
        If CurrentInstall.Result = InstallState.eResult.Success Then
            ' Only these three states run the stages. Any other state skips the Select and the
            ' method ends without installing anything.
            Select Case CurrentInstall.State
                Case InstallState.eInstallState.Clean, InstallState.eInstallState.Fix, InstallState.eInstallState.Upgrade
                    ' Progress is tracked only in memory. Update_Registry_Keys is the only step
                    ' that writes progress to the registry, and it writes Finished, so after an
                    ' abort the next run sees the registry value from before this attempt.
                    CurrentInstall.Progress = InstallState.eInstallProgress.None

                    'Stage 1 - Uninstall the bad bits ( services and shared resorces etc )
                    CurrentInstall = Stop_Services(CurrentInstall)
                    If CurrentInstall.Result = InstallState.eResult.Success Then
                        CurrentInstall.Progress = InstallState.eInstallProgress.ServicesStopped
                    Else
                        ' Abort_Install only shows a message. The method then returns normally
                        ' without throwing, and nothing done by earlier stages is undone.
                        Abort_Install(CurrentInstall)
                        Exit Sub
                    End If

                    'Stage 2 - Backup the existing application
                    CurrentInstall = Backup_Existing_Install(CurrentInstall)
                    If CurrentInstall.Result = InstallState.eResult.Success Then
                        CurrentInstall.Progress = InstallState.eInstallProgress.BackupComplete
                    Else
                        Abort_Install(CurrentInstall)
                        Exit Sub
                    End If

                    'Stage 3 - Copy new files into a temp directory, manipulate database and copy the new files into place
                    CurrentInstall = Extract_New_Files(CurrentInstall)
                    If CurrentInstall.Result = InstallState.eResult.Success Then
                        CurrentInstall.Progress = InstallState.eInstallProgress.ExtractedFiles
                    Else
                        Abort_Install(CurrentInstall)
                        Exit Sub
                    End If

                    ' Copies the staged files over the live ones, then updates icons, adds the
                    ' share and registers client controls.
                    CurrentInstall = Update_Old_Files(CurrentInstall)
                    If CurrentInstall.Result = InstallState.eResult.Success Then
                        CurrentInstall.Progress = InstallState.eInstallProgress.UpdatedFiles
                    Else
                        Abort_Install(CurrentInstall)
                        Exit Sub
                    End If

                    ' Creates or updates the databases according to SQLDataUpgrade, using the
                    ' scripts already copied into ServerPath\Scripts.
                    CurrentInstall = Execute_SQL_Scripts(CurrentInstall)
                    If CurrentInstall.Result = InstallState.eResult.Success Then
                        CurrentInstall.Progress = InstallState.eInstallProgress.UpdatedSQL
                    Else
                        Abort_Install(CurrentInstall)
                        Exit Sub
                    End If

                    CurrentInstall = Update_Registry_Keys(CurrentInstall)
                    If CurrentInstall.Result = InstallState.eResult.Success Then
                        CurrentInstall.Progress = InstallState.eInstallProgress.RegistryUpdated
                    Else
                        Abort_Install(CurrentInstall)
                        Exit Sub
                    End If

                    'Stage 4 - Install services and shares
                    CurrentInstall = Register_Services(CurrentInstall)
                    If CurrentInstall.Result = InstallState.eResult.Success Then
                        CurrentInstall.Progress = InstallState.eInstallProgress.ServicesRegistered
                    Else
                        Abort_Install(CurrentInstall)
                        Exit Sub
                    End If

                    ' Only two named services are started here. The others registered in the
                    ' previous stage are left in whatever state installutil leaves them.
                    CurrentInstall = Start_Services(CurrentInstall)
                    If CurrentInstall.Result = InstallState.eResult.Success Then
                        CurrentInstall.Progress = InstallState.eInstallProgress.Finished
                    Else
                        Abort_Install(CurrentInstall)
                        Exit Sub
                    End If

            End Select

        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Reads the stored "Install Progress" value from the HKLM key and maps it to an install state.
    ''' A missing key or value gives 0 (None) and the Clean state; Finished gives Upgrade; any other
    ''' value selects the state that reruns an interrupted install. Security, access and IO errors
    ''' set Failure and leave State unchanged. Any other exception is only logged, so Result stays
    ''' Success and the progress stays None, which selects Clean.
    ''' </summary>
    Private Shared Function Check_Registry(ByVal CurrentInstall As InstallState) As InstallState
        Dim InstallRegistry As Microsoft.Win32.RegistryKey
        Dim Progress As String
        Dim CurrentProgress As InstallState.eInstallProgress = InstallState.eInstallProgress.None
        Dim CurrentInstallState As InstallState.eInstallState = InstallState.eInstallState.None

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing
        Try
            InstallRegistry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\GaltaLor Ltd\WinDIP Enterprise\Server")
            If InstallRegistry Is Nothing = False Then
                Progress = CStr(InstallRegistry.GetValue("Install Progress", "0"))
                ' Val reads the leading number and stops at the first other character, so "3x"
                ' gives 3 and text with no digits gives 0.
                CurrentProgress = CInt(Val(Progress))
                InstallRegistry.Close()
            End If
        Catch ex As System.Security.SecurityException
            'The user does not have the permissions required to read from the registry key.
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstallState = InstallState.eInstallState.Fault
            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        Catch ex As UnauthorizedAccessException
            'The user does not have the necessary registry rights.
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstallState = InstallState.eInstallState.Fault
            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        Catch ex As System.IO.IOException
            'The RegistryKey being closed was deleted.
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstallState = InstallState.eInstallState.Fault
            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

        End Try
        If CurrentInstallState = InstallState.eInstallState.None Then
            Select Case CurrentProgress
                Case InstallState.eInstallProgress.Finished
                    CurrentInstall.State = InstallState.eInstallState.Upgrade
                Case InstallState.eInstallProgress.None
                    'This is either the first time the program is being installed or a full "FORCE" Install is possible
                    CurrentInstall.State = InstallState.eInstallState.Clean
                Case Else
                    CurrentInstall.State = InstallState.eInstallState.Fix
            End Select
        End If

        Return CurrentInstall
    End Function

    Private Shared Function Check_User_Activity(ByVal CurrentInstall As InstallState) As InstallState
        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Asks every running service whose display name starts with a fixed prefix, compared in upper
    ''' case, to stop. Stop only sends the request and does not wait for the service to reach
    ''' Stopped. A service that fails sets Failure but the loop goes on, so LastError names the last
    ''' service that failed.
    ''' </summary>
    Private Shared Function Stop_Services(ByVal CurrentInstall As InstallState) As InstallState
        Dim SC As ServiceController
        Dim SCCollection As ServiceController() = System.ServiceProcess.ServiceController.GetServices

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        For Each SC In SCCollection
            Try
                If SC.DisplayName.ToUpper.StartsWith("WINDIP") Then
                    If SC.Status = ServiceControllerStatus.Running Then
                        SC.Stop()
                    End If
                End If
            Catch ex As Exception
                System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = New Exception("Failed to stop service [" & SC.DisplayName & "]")
            End Try
        Next

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Wraps Start_Backup so any exception becomes Failure, with the original exception kept as the
    ''' inner exception of LastError.
    ''' </summary>
    Private Shared Function Backup_Existing_Install(ByVal CurrentInstall As InstallState) As InstallState
        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            CurrentInstall = Start_Backup(CurrentInstall)
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = New Exception("Failed to backup system", ex)
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Takes the first *.SP package in SourcePath and deletes any earlier Service Pack staging
    ''' folder. It then writes each package item that has a NAME property to ServerPath\Service
    ''' Pack\ under its decoded relative path, adding that path to FileList for Update_Old_Files. A
    ''' missing package makes the indexer throw, which is logged as Failure, and the extraction
    ''' block is then skipped.
    ''' </summary>
    Private Shared Function Extract_New_Files(ByVal CurrentInstall As InstallState) As InstallState
        'Find the service pack file in the source folder and extract its contents into the Service Pack folder
        Dim ServicePackFile As String = ""

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            ' Which package counts as first depends on the order GetFiles returns, so the source
            ' folder should hold only one.
            ServicePackFile = System.IO.Directory.GetFiles(CurrentInstall.SourcePath, "*.SP")(0)
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        End Try

        Try
            If System.IO.Directory.Exists(CurrentInstall.ServerPath & "Service Pack\") Then System.IO.Directory.Delete(CurrentInstall.ServerPath & "Service Pack\", True)
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        End Try

        If CurrentInstall.Result = InstallState.eResult.Success Then
            Try

                Dim DSI As DocumentSecurity.InformationLoader
                Dim DI As DocumentSecurity.File
                Dim PRP As DocumentSecurity.DocumentProperty
                Dim FileName As String
                Dim FS As System.IO.FileStream
                Dim BS As System.IO.BufferedStream
                Dim BW As System.IO.BinaryWriter

                DSI = New DocumentSecurity.InformationLoader
                DSI.Filename = ServicePackFile
                DSI.Load("")

                For Each DI In DSI.DocumentSecurityInformation.Documents.Items
                    FileName = ""
                    For Each PRP In DI.Properties
                        If PRP.Name = "NAME" Then
                            FileName = CurrentInstall.ServerPath & DecodeBase64(PRP.Value)
                            ' The destination folder under ServerPath is created now because
                            ' File.Copy in Update_Old_Files does not create missing folders.
                            If My.Computer.FileSystem.DirectoryExists(FileName.Substring(0, FileName.LastIndexOf("\"))) = False Then
                                My.Computer.FileSystem.CreateDirectory(FileName.Substring(0, FileName.LastIndexOf("\")))
                            End If

                            ' FileName is switched to the staging path, which is where the item's
                            ' data is written below.
                            FileName = CurrentInstall.ServerPath & "Service Pack\" & DecodeBase64(PRP.Value)
                            If My.Computer.FileSystem.DirectoryExists(FileName.Substring(0, FileName.LastIndexOf("\"))) = False Then
                                My.Computer.FileSystem.CreateDirectory(FileName.Substring(0, FileName.LastIndexOf("\")))
                            End If
                            If CurrentInstall.FileList Is Nothing Then
                                ReDim CurrentInstall.FileList(0)
                            Else
                                ReDim Preserve CurrentInstall.FileList((CurrentInstall.FileList.Length))
                            End If
                            ' FileList grows by one for each item. The property name uses the new
                            ' length, so the first entry is "Name_1". The value is the relative
                            ' path, which Update_Old_Files uses for both the staging source and
                            ' the live destination.
                            CurrentInstall.FileList(CurrentInstall.FileList.Length - 1) = New [Property]("Name_" & CurrentInstall.FileList.Length.ToString, DecodeBase64(PRP.Value))
                        End If
                    Next
                    ' Items with no NAME property are not written and are not added to FileList.
                    If FileName <> "" Then
                        FS = New System.IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write)
                        BS = New System.IO.BufferedStream(FS)
                        BW = New System.IO.BinaryWriter(BS)
                        BW.Write(DI.Data)
                        BW.Close()
                        BS.Close()
                        FS.Close()
                    End If
                Next
                DSI = Nothing

                GC.Collect()
            Catch ex As Exception
                System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = ex
            End Try

        End If

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Copies each staged file over its live copy, overwriting it, and deletes the staged copy
    ''' afterwards. When a copy fails, a Retry/Cancel box appears: Retry repeats the same file, and
    ''' Cancel sets Failure and stops the loop. The staging folder is removed either way. On success
    ''' it then updates icons, adds shares and registers controls. If the package produced no named
    ''' items, FileList is Nothing and the loop throws out of this method.
    ''' </summary>
    Private Shared Function Update_Old_Files(ByVal CurrentInstall As InstallState) As InstallState
        Dim RetryCopy As Boolean
        Dim LastError As String = ""

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        For FileCounter = 0 To CurrentInstall.FileList.Length - 1
' The label is inside the loop, so the Retry jump repeats the same FileCounter without moving on.
Retry_File:
            RetryCopy = False

            Try
                System.IO.File.Copy(CurrentInstall.ServerPath & "Service Pack\" & CurrentInstall.FileList(FileCounter).Value, CurrentInstall.ServerPath & CurrentInstall.FileList(FileCounter).Value, True)
            Catch ex As Exception
                System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

                RetryCopy = True
                LastError = ex.Message
            End Try
            If RetryCopy = True Then
                If MessageBox.Show("There was an issue copying the file [" & CurrentInstall.FileList(FileCounter).Value & "]" & vbCrLf & "Please make sure everyone is logged out of Pegasus Document Managment" & vbCrLf & "and you have the necessary file permissions", "File Copy Issue", MessageBoxButtons.RetryCancel, MessageBoxIcon.Exclamation) = DialogResult.Retry Then GoTo Retry_File

                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = New Exception("File copy error" & vbCrLf & LastError)
                Exit For
            End If

            Try
                ' A staged copy that cannot be deleted is only logged, because the whole staging
                ' folder is removed after the loop anyway.
                System.IO.File.Delete(CurrentInstall.ServerPath & "Service Pack\" & CurrentInstall.FileList(FileCounter).Value)
            Catch ex As Exception
                System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            End Try
        Next

        Try
            If System.IO.Directory.Exists(CurrentInstall.ServerPath & "Service Pack\") Then System.IO.Directory.Delete(CurrentInstall.ServerPath & "Service Pack\", True)
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

        End Try

        If CurrentInstall.Result = InstallState.eResult.Failure Then Return CurrentInstall
        ' AddShares resets Result before it runs, so an UpdateIcons failure is replaced by
        ' AddShares' outcome. RegisterClientControls leaves Result unchanged, so AddShares' result
        ' is what this method returns.
        CurrentInstall = UpdateIcons(CurrentInstall)
        CurrentInstall = AddShares(CurrentInstall)
        CurrentInstall = RegisterClientControls(CurrentInstall)

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Result has just been set to Success, so the outer test always passes. SQLDataUpgrade, set by
    ''' TestConnection, chooses between updating the existing system and department databases and
    ''' creating a new system database. The demo department is created only when InstallType is
    ''' exactly "WINDIP". A failing inner step has its LastError replaced by a generic message, so
    ''' the detail is left only in the log file.
    ''' </summary>
    Private Shared Function Execute_SQL_Scripts(ByVal CurrentInstall As InstallState) As InstallState
        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        If CurrentInstall.Result = InstallState.eResult.Success Then
            If CurrentInstall.SQLDataUpgrade = True Then
                'Update the system database
                CurrentInstall = UpdateSystemDatabase(CurrentInstall)

                If CurrentInstall.Result = InstallState.eResult.Success Then
                    'Update the department databases
                    CurrentInstall = UpdateDepartmentDatabases(CurrentInstall)
                    If CurrentInstall.Result = InstallState.eResult.Success Then
                    Else
                        CurrentInstall.Result = InstallState.eResult.Failure
                        CurrentInstall.LastError = New Exception("Failed to update department databases")
                    End If
                Else
                    CurrentInstall.Result = InstallState.eResult.Failure
                    CurrentInstall.LastError = New Exception("Failed to update system database")
                End If
            Else
                'Build the system database
                CurrentInstall = CreateSystemDatabase(CurrentInstall)

                If CurrentInstall.Result = InstallState.eResult.Success Then
                    If CurrentInstall.InstallType = "WINDIP" Then
                        'Build the demo department database
                        CurrentInstall = CreateDemoDepartmentDatabase(CurrentInstall)
                        If CurrentInstall.Result = InstallState.eResult.Success Then
                        Else
                            CurrentInstall.Result = InstallState.eResult.Failure
                            CurrentInstall.LastError = New Exception("Failed to create system database")
                        End If
                    Else
                        'This is an upgrade version - do not create the demo dept
                    End If
                Else
                    CurrentInstall.Result = InstallState.eResult.Failure
                    CurrentInstall.LastError = New Exception("Failed to create system database")
                End If
            End If
        Else
            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = New Exception("Failed to connect to server")
        End If

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Writes the install record to the HKLM key, creating it if needed: the encrypted connection
    ''' string, install folder, flags, and Finished as the progress value. Passing an Integer to
    ''' SetValue stores a DWORD, which Check_Registry reads back through CStr. Both INI files are
    ''' deleted and rewritten each time. PDM.DAT is written only if it does not exist, so an
    ''' existing one is kept.
    ''' </summary>
    Private Shared Function Update_Registry_Keys(ByVal CurrentInstall As InstallState) As InstallState
        Dim InstallRegistry As Microsoft.Win32.RegistryKey

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            InstallRegistry = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\GaltaLor Ltd\WinDIP Enterprise\Server")
            InstallRegistry.SetValue("Connection String", InstallerSecurity.Encrypt(CurrentInstall.SQLConnection))
            InstallRegistry.SetValue("Install Location", CurrentInstall.ServerPath)
            If CurrentInstall.InstallType = "PDM" Then
                InstallRegistry.SetValue("PDM Install", "True")
            Else
                InstallRegistry.SetValue("PDM Install", "False")
            End If
            InstallRegistry.SetValue("Install Type", "1")
            InstallRegistry.SetValue("Installed", "True")
            InstallRegistry.SetValue("Last Installation Type", "")
            ' This is the only place progress is saved. It turns the next run into an upgrade, and
            ' Check_Registry maps Finished to Upgrade.
            InstallRegistry.SetValue("Install Progress", CInt(InstallState.eInstallProgress.Finished))
            InstallRegistry.Close()

            If System.IO.File.Exists(CurrentInstall.ServerPath & "WinDIP_Enterprise.INI") Then System.IO.File.Delete(CurrentInstall.ServerPath & "WinDIP_Enterprise.INI")
            If System.IO.File.Exists(CurrentInstall.ServerPath & "PathToGoApp.INI") Then System.IO.File.Delete(CurrentInstall.ServerPath & "PathToGoApp.INI")
            System.IO.File.WriteAllText(CurrentInstall.ServerPath & "WinDIP_Enterprise.INI", InstallerSecurity.Encrypt(CurrentInstall.SQLConnection))
            System.IO.File.WriteAllText(CurrentInstall.ServerPath & "PathToGoApp.INI", "[paths]" & System.Environment.NewLine & "PathToGoApp=")
            If CurrentInstall.InstallType = "PDM" Then
                If System.IO.File.Exists(CurrentInstall.ServerPath & "PDM.DAT") = False Then
                    System.IO.File.WriteAllText(CurrentInstall.ServerPath & "PDM.DAT", "1.10")
                End If
            End If
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

            CurrentInstall.Result = InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        End Try

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Registers the service executables for the install type: three for PDM and five otherwise.
    ''' Each InstallService call sets Result back to Success, so this reports Success unless an
    ''' exception is thrown.
    ''' </summary>
    Private Shared Function Register_Services(ByVal CurrentInstall As InstallState) As InstallState
        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        If CurrentInstall.InstallType = "PDM" Then
            CurrentInstall = InstallService(CurrentInstall, "we_services.exe")
            CurrentInstall = InstallService(CurrentInstall, "WinDIP Services Monitor.exe")
            CurrentInstall = InstallService(CurrentInstall, "WinDIP_OCR_Service.exe")
        Else
            CurrentInstall = InstallService(CurrentInstall, "we_services.exe")
            CurrentInstall = InstallService(CurrentInstall, "WinDIP Services Monitor.exe")
            CurrentInstall = InstallService(CurrentInstall, "windip_messaging_service.exe")
            CurrentInstall = InstallService(CurrentInstall, "WinDIP_OCR_Service.exe")
            CurrentInstall = InstallService(CurrentInstall, "XMLTransferService.exe")
        End If

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Starts the two services with these exact display names if they are Stopped. Start does not
    ''' wait for them to reach Running. A failure sets Failure and names that service, but the loop
    ''' goes on through the remaining services.
    ''' </summary>
    Private Shared Function Start_Services(ByVal CurrentInstall As InstallState) As InstallState
        Dim SC As ServiceController
        Dim SCCollection As ServiceController() = System.ServiceProcess.ServiceController.GetServices

        CurrentInstall.Result = InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        For Each SC In SCCollection
            Try
                If SC.DisplayName.ToUpper = "WINDIP SERVICES MONITOR" Then
                    If SC.Status = ServiceControllerStatus.Stopped Then
                        SC.Start()
                    End If
                End If

                If SC.DisplayName.ToUpper = "WINDIP OCR SERVICE" Then
                    If SC.Status = ServiceControllerStatus.Stopped Then
                        SC.Start()
                    End If
                End If

            Catch ex As Exception
                System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)

                CurrentInstall.Result = InstallState.eResult.Failure
                CurrentInstall.LastError = New Exception("Failed to start service [" & SC.DisplayName & "]")
            End Try
        Next

        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Shows where the details are logged and chooses the message by whether the log file exists.
    ''' It changes no state and undoes nothing done by earlier stages.
    ''' </summary>
    Private Shared Sub Abort_Install(ByVal CurrentInstall As InstallState)
        'The install has failed to complete, tell the user where to find the details
        If System.IO.File.Exists(CurrentInstall.ServerPath & "Installation Faults.LOG") = True Then
            MessageBox.Show("The installation has halted due to unhandled errors." & vbCrLf & "Please check [" & CurrentInstall.ServerPath & "Installation Faults.LOG] for more information.", "Pegasus Document Managment Server", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("The installation has halted due to unhandled errors." & vbCrLf & "No fault could be logged.", "Pegasus Document Managment Server", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub

End Class
End Namespace
