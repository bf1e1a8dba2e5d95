Imports System.Data.SqlClient
Imports System.IO
Imports Xunit
Imports DM_Install.InstallClass

''' <summary>
''' The script runs of the SQL step against stubs/SqlServer: batches cut at "GO" and a line break,
''' the numbered PDM scripts, and REMOVE FROM in each kind of script.
''' </summary>
Public Class SqlScriptTests
    Implements IClassFixture(Of SqlServerFixture), IDisposable

    Private ReadOnly Sql As SqlServerFixture
    Private ReadOnly ServerPath As String = Path.Combine(Path.GetTempPath(), "DMInstall.Tests." & Guid.NewGuid().ToString("N")) & "/"
    Private ReadOnly Database As String = "DM" & Guid.NewGuid().ToString("N")

    Public Sub New(ByVal sql As SqlServerFixture)
        Me.Sql = sql
        Directory.CreateDirectory(ServerPath & "Scripts")
        ' Created through master, because the test database does not exist yet.
        Execute("master", "CREATE DATABASE [" & Database & "]")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(ServerPath, True)
    End Sub

    ''' <summary>
    ''' Returns the first column of each row as text. A statement that returns no rows gives an
    ''' empty list.
    ''' </summary>
    Private Function Execute(ByVal db As String, ByVal statement As String) As List(Of String)
        Dim Rows As New List(Of String)
        Using Connection As New SqlConnection(Sql.ConnectionString(db)), Command As New SqlCommand(statement, Connection)
            Connection.Open()
            Using Reader = Command.ExecuteReader()
                While Reader.Read()
                    Rows.Add(Reader.GetString(0))
                End While
            End Using
        End Using
        Return Rows
    End Function

    ''' <summary>
    ''' Batches are joined with "GO" and a line break, so each batch ends with its own line break to
    ''' put GO on a line of its own. For example, "a" &amp; vbCrLf and "b" give a, GO, b on three
    ''' lines.
    ''' </summary>
    Private Sub Script(ByVal name As String, ByVal ParamArray batches() As String)
        File.WriteAllText(ServerPath & "Scripts/" & name, String.Join("GO" & vbCrLf, batches))
    End Sub

    ''' <summary>
    ''' The main script inserts a and b in one batch, then c, and its REMOVE FROM deletes a. In
    ''' PDM1.sql, REMOVE FROM and DELETE take no effect and d is inserted. PDM3.sql never runs,
    ''' because PDM2.sql is missing. The result is b, c, d, with no fault log.
    ''' </summary>
    <Fact>
    Public Sub UpdateSystemDatabase_RunsTheMainScriptThenPdmScriptsUpToTheFirstGap_RemoveFromOnlyInTheMainOne()
        Script("WinDIP_Enterprise.sql", "CREATE TABLE [dbo].[t] ( [k] nvarchar (10) NULL )" & vbCrLf,
               "INSERT INTO t (k) VALUES ('a')" & vbCrLf & vbTab & "INSERT INTO t (k) VALUES ('b')" & vbCrLf,
               "INSERT INTO t (k) VALUES ('c')" & vbCrLf, "REMOVE FROM t WHERE k = 'a'" & vbCrLf & "GO")
        Script("PDM1.sql", "REMOVE FROM t WHERE k = 'b'" & vbCrLf, "INSERT INTO t (k) VALUES ('d')" & vbCrLf, "DELETE FROM t" & vbCrLf)
        Script("PDM3.sql", "INSERT INTO t (k) VALUES ('gap')" & vbCrLf)
        Dim State As New InstallState With {.InstallType = "PDM", .ServerPath = ServerPath, .SQLConnection = Sql.ConnectionString(Database)}

        State = InstallerRulesTests.Run(Of InstallState)("UpdateSystemDatabase", State)

        Assert.Equal(InstallState.eResult.Success, CType(State.Result, InstallState.eResult))
        Assert.Equal({"b", "c", "d"}, Execute(Database, "SELECT k FROM t ORDER BY k"))
        Assert.False(File.Exists(ServerPath & "Installation Faults.LOG"))
    End Sub

    ''' <summary>
    ''' The departments row holds an encrypted connection string. The step decrypts it, runs
    ''' Department.sql there with REMOVE FROM applied, and reports the department code upper-cased,
    ''' so d1 becomes D1.
    ''' </summary>
    <Fact>
    Public Sub UpdateDepartmentDatabases_RunsTheDepartmentScriptOnEachDecryptedConnection_RemoveFromIncluded()
        Dim Department = "DM" & Guid.NewGuid().ToString("N")
        Execute("master", "CREATE DATABASE [" & Department & "]")
        Execute(Database, "CREATE TABLE departments (departmentid nvarchar(10), description nvarchar(50), connectionstring nvarchar(255))")
        Using Connection As New SqlConnection(Sql.ConnectionString(Database)), Command As New SqlCommand("INSERT INTO departments VALUES ('d1', 'One', @c)", Connection)
            Command.Parameters.AddWithValue("@c", InstallerSecurity.Encrypt(Sql.ConnectionString(Department)))
            Connection.Open()
            Command.ExecuteNonQuery()
        End Using
        Script("Department.sql", "CREATE TABLE [dbo].[q] ( [k] nvarchar (10) NULL )" & vbCrLf, "INSERT INTO q (k) VALUES ('x')" & vbCrLf,
               "INSERT INTO q (k) VALUES ('y')" & vbCrLf, "REMOVE FROM q WHERE k = 'x'" & vbCrLf)
        Dim State As New InstallState With {.InstallType = "PDM", .ServerPath = ServerPath, .SQLConnection = Sql.ConnectionString(Database)}

        State = InstallerRulesTests.Run(Of InstallState)("UpdateDepartmentDatabases", State)

        Assert.Equal(InstallState.eResult.Success, CType(State.Result, InstallState.eResult))
        Assert.Equal("D1", State.CurrentDepartmentCode)
        Assert.Equal({"y"}, Execute(Department, "SELECT k FROM q"))
    End Sub
End Class
