''' <summary>
''' One test a job: the built program started under Mono against the PostgreSQL of the README's
''' setup (role app with password secret, a role named after the operating-system user, database
''' crm), and DelimitedDecoder on a file.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' The login half of the command line; it matches the role that Exists connects with, so a
    ''' function the program creates is visible to the check.
    ''' </summary>
    Private Const Login As String = "-server localhost -database crm -username app -password secret"

    ''' <summary> Runs the program with the given command line and returns what it printed. </summary>
    Friend Shared Function Run(ByVal commandLine As String) As String
        ' The program path is wrapped in quotes so that a base folder with spaces still reaches
        ' Mono as one argument.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LoadStoredProcedures.exe") & """ " & commandLine)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        ' MONO_IOMAP=all has Mono tolerate Windows path habits, such as backslashes and letter
        ' case that differ from the file system.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            ' Standard output is read to the end before WaitForExit; waiting first could deadlock
            ' once the child fills the pipe.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary> A new application folder whose StoredProcedures folder holds the given files. </summary>
    Friend Shared Function AppFolder(ByVal ParamArray nameAndText() As String) As String
        ' A new GUID folder on each call keeps one test's scripts out of another's directory.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "StoredProcedures"))
        ' The arguments come in pairs: even indexes are file names and odd indexes are file
        ' contents.
        For i As Integer = 0 To nameAndText.Length - 1 Step 2
            File.WriteAllText(Path.Combine(folder, "StoredProcedures", nameAndText(i)), nameAndText(i + 1))
        Next
        Return folder
    End Function

    ''' <summary>
    ''' Each call yields one complete CREATE FUNCTION statement, so concatenating two calls gives a
    ''' two-statement script.
    ''' </summary>
    Friend Shared Function Script(ByVal name As String) As String
        Return "CREATE FUNCTION " & name & "() RETURNS int AS $$ SELECT 1; $$ LANGUAGE sql;"
    End Function

    Friend Shared Function Exists(ByVal name As String) As Boolean
        ' The check opens its own connection instead of going through the program, so it sees what
        ' actually reached crm.
        Using connection As New Npgsql.NpgsqlConnection("Host=localhost;Database=crm;Username=app;Password=secret")
            connection.Open()
            Using command As New Npgsql.NpgsqlCommand("SELECT count(*) FROM pg_proc WHERE proname = @name", connection)
                command.Parameters.AddWithValue("name", name)
                ' count(*) comes back as a PostgreSQL bigint, hence CLng before the comparison.
                Return CLng(command.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    <Fact>
    Public Sub NoArgumentsPrintsUsage()
        Assert.StartsWith("Usage: SQL Server Authentication:", Run(""))
    End Sub

    <Fact>
    Public Sub DeploysMatchingScriptsWithLogin()
        ' The "f" prefix makes the name start with a letter, because a bare GUID can start with a
        ' digit, which an unquoted SQL identifier can't.
        Dim id As String = "f" & Guid.NewGuid().ToString("N")
        ' The GETLIST file holds two statements, so both functions must appear. The empty update
        ' file must print no Deployed line, and the other file's function must not be created.
        Dim folder As String = AppFolder("pCrmCustomerAdd.sql", Script(id & "add"),
                                         "PCRMCUSTOMERGETLIST.sql", Script(id & "getlist") & Script(id & "getlist2"),
                                         "pcrmcustomerupdate.sql", "",
                                         "pcrmcustomerother.sql", Script(id & "other"))
        Dim output As String = Run("-application Crm -directory """ & folder & """ -table Customer " & Login)
        ' The lines are sorted because the order of deployment isn't asserted; ordinal order puts
        ' "PCRM…" (P is 0x50) before "pCrm…" (p is 0x70).
        Dim lines() As String = output.Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        Array.Sort(lines, StringComparer.Ordinal)
        Assert.Equal(New String() {"Deployed PCRMCUSTOMERGETLIST.sql to [localhost].[crm].", "Deployed pCrmCustomerAdd.sql to [localhost].[crm]."}, lines)
        Assert.True(Exists(id & "add") AndAlso Exists(id & "getlist") AndAlso Exists(id & "getlist2"))
        Assert.False(Exists(id & "other"))
    End Sub

    <Fact>
    Public Sub DeploysWithWindowsAuthenticationOverSocket()
        Dim id As String = "f" & Guid.NewGuid().ToString("N")
        Dim folder As String = AppFolder("pcrmcustomerget.sql", Script(id))
        ' The server is a socket folder and the login is the operating-system user. The lower-case
        ' application and table names must still pick pcrmcustomerget.sql.
        Dim output As String = Run("-application crm -directory " & folder & " -server /var/run/postgresql -database crm -table customer -windowsauthentication")
        Assert.Contains("Deployed pcrmcustomerget.sql to [/var/run/postgresql].[crm].", output)
        Assert.True(Exists(id))
    End Sub

    <Fact>
    Public Sub ErrorsArePrinted()
        Dim folder As String = AppFolder("pcrmcustomerdelete.sql", "CREATE FUNCTION broken(")
        ' The expected output for a rejected password is exactly this message with one line feed,
        ' and nothing else.
        Assert.Equal("Invalid login." & vbLf, Run("-application Crm -directory " & folder & " -table Customer -server localhost -database crm -username app -password wrong"))
        Dim output As String = Run("-application Crm -directory " & folder & " -table Customer " & Login)
        ' The server's parse error for the cut-off script must be printed, and nothing counts as
        ' deployed.
        Assert.Contains("syntax error at end of input", output)
        Assert.DoesNotContain("Deployed", output)
        ' The exception's type name must appear in the output when the directory is missing.
        Assert.Contains("DirectoryNotFoundException", Run("-application Crm -directory " & folder & "/none -table Customer " & Login))
    End Sub

    <Fact>
    Public Sub DecodesFile()
        Dim file As String = Path.GetTempFileName()
        ' The blank line between the two rows must not become a record, and the quoted cell keeps
        ' its inner space.
        IO.File.WriteAllText(file, "a,b" & vbNewLine & vbNewLine & "c,""d e"",f" & vbNewLine)
        Dim maxColumns As Integer = 0
        Dim records As ArrayList = New DelimitedDecoder(","c).decode(New FileInfo(file), -1, maxColumns)
        Assert.Equal(2, records.Count)
        Assert.Equal(New Object() {"c", "d e", "f"}, DirectCast(records(1), ArrayList).ToArray())
        ' maxColumns comes back as the width of the widest record, here the three cells of "c,""d
        ' e"",f".
        Assert.Equal(3, maxColumns)
    End Sub

End Class
