' Reads deployment options from the command line, splits them with the space-delimited decoder,
' validates them, then connects to SQL Server through SQL-DMO and runs a fixed set of
' stored-procedure scripts against one database. Main owns the flow: the raw command line goes
' through the decoder to an ArrayList of tokens. ParseParameters fills the option values through
' ByRef arguments and reports whether the set is complete, and only then does
' LoadStoredProceduresToSQLServer connect, deploy and disconnect. A missing, unknown or repeated
' option prints the usage text and ends the run before any connection is made.
Imports System

Imports System.Text
Imports System.IO
Imports SQLDMO

Module Module1 

    Public Sub Main()

        Dim databaseServerParam As String
        Dim isWindowsAuthentication As Boolean
        Dim userNameParam As String
        Dim passwordParam As String
        Dim databaseParam As String
        Dim tablenameParam As String
        Dim applicationnameParam As String
        Dim directoryParam As String

        ' Command() gives the arguments as one raw string without the program name, so any quoting
        ' in it is left for the decoder to interpret.
        Dim args As String = Command()

        If Trim(args).Length < 1 Then
            DisplayUsage()
            Return
        End If

        ' The decoder ends a record at a carriage return, so the line is given a trailing
        ' newline.
        If Not Trim(args).EndsWith(vbNewLine) Then
            args &= vbNewLine
        End If

        ' With a size of 1 the decoder stops at the first carriage return, so only record 0 holds
        ' the tokens; the column count written back to the literal 1 is discarded.
        Dim params As ArrayList = decoder.decode(args & vbNewLine, 1, 1)(0)

        If Not ParseParameters(params, databaseServerParam, isWindowsAuthentication, userNameParam, passwordParam, databaseParam, tablenameParam, applicationnameParam, directoryParam) Then
            DisplayUsage()
            Return
        End If

        LoadStoredProceduresToSQLServer(databaseServerParam, databaseParam, tablenameParam, applicationnameParam, userNameParam, passwordParam, isWindowsAuthentication, directoryParam)

    End Sub

    ''' <summary>
    ''' Flags are built as "-" plus the member name in lower case, so renaming a member renames its
    ''' command-line flag.
    ''' </summary>
    Public Enum OptionTags
        SERVER
        WINDOWSAUTHENTICATION
        USERNAME
        PASSWORD
        DATABASE
        TABLE
        APPLICATION
        DIRECTORY
    End Enum
    ''' <summary>
    ''' Splits on single spaces; a value wrapped in double quotes keeps its spaces, a doubled quote
    ''' inside it becomes one literal quote, and two spaces in a row yield an empty cell.
    ''' </summary>
    Private decoder As DelimitedDecoder = New DelimitedDecoder(DelimitedDecoder.SEPARATOR_SPACE)

    Public Sub DisplayUsage()
        System.Console.WriteLine("Usage: SQL Server Authentication:" & vbNewLine & _
                                "       LoadStoredProcedures.exe -application [application name]" & vbNewLine & _
                                "                                -directory ""[application directory]""" & vbNewLine & _
                                "                                -server ""[MS SQL Server name]""" & vbNewLine & _
                                "                                -database ""[database name]""" & vbNewLine & _
                                "                                -table ""[database table name]""" & vbNewLine & _
                                "                                -username ""[SQL Server username]""" & vbNewLine & _
                                "                                -password ""[SQL Server password]""" & vbNewLine & _
        vbNewLine & _
        "       Windows Authentication:" & vbNewLine & _
                "       LoadStoredProcedures.exe -application [application name]" & vbNewLine & _
                                "                                -directory ""[application directory]""" & vbNewLine & _
                                "                                -server ""[MS SQL Server name]""" & vbNewLine & _
                                "                                -database ""[database name]""" & vbNewLine & _
                                "                                -table ""[database table name]""" & vbNewLine & _
                                "                                -windowsauthentication")
    End Sub


    ''' <summary>
    ''' Returns True only when no flag is repeated, no unrecognised non-blank token appears, server,
    ''' database, table, application and directory are all non-blank, and the credentials are either
    ''' -windowsauthentication alone or both -username and -password. Values reach the ByRef
    ''' arguments as they are parsed, even when the result is False.
    ''' </summary>
    Public Function ParseParameters(ByVal params As ArrayList, ByRef databaseServerParam As String, ByRef isWindowsAuthentication As Boolean, ByRef usernameParam As String, ByRef passwordParam As String, ByRef databaseParam As String, ByRef tablenameParam As String, ByRef applicationnameParam As String, ByRef directoryParam As String) As Boolean

        Dim isParameterValid As Boolean = True
        Dim hasParameters As Boolean = True
        Dim hasRequiredParameters As Boolean = True

        Dim hasServer As Boolean = False
        Dim hasWindowsauthentication As Boolean = False
        Dim hasUsername As Boolean = False
        Dim hasPassword As Boolean = False
        Dim hasDatabase As Boolean = False
        Dim hasTablename As Boolean = False
        Dim hasApplication As Boolean = False
        Dim hasDirectory As Boolean = False

        Try
            If IsNothing(params) OrElse params.Count < 1 Then
                hasParameters = False
            Else
                ' Each value-taking flag reads the next cell and advances i past it, because
                ' changing the counter of a VB For loop changes the iteration; a flag in the last
                ' position makes params(i + 1) throw, which the Catch turns into False.
                For i As Integer = 0 To params.Count - 1
                    ' Lowercasing the token makes matching case-insensitive, so -SERVER and
                    ' -Server both match.
                    Dim param As String = CStr(params(i)).ToLower()
                    If param = ("-" & OptionTags.SERVER.ToString()).ToLower Then
                        ' A repeated flag marks the set invalid, but its value still overwrites
                        ' the earlier one; the result is False either way.
                        If hasServer Then
                            isParameterValid = False
                        Else
                            hasServer = True
                        End If
                        ' The value is taken from the very next cell, which is empty when two
                        ' spaces follow the flag.
                        databaseServerParam = params(i + 1)
                        i = i + 1
                    ElseIf param = ("-" & OptionTags.WINDOWSAUTHENTICATION.ToString()).ToLower Then
                        If hasWindowsauthentication Then
                            isParameterValid = False
                        Else
                            hasWindowsauthentication = True
                        End If
                        isWindowsAuthentication = True
                    ElseIf param = ("-" & OptionTags.USERNAME.ToString()).ToLower Then
                        If hasUsername Then
                            isParameterValid = False
                        Else
                            hasUsername = True
                        End If
                        usernameParam = params(i + 1)
                        i = i + 1
                    ElseIf param = ("-" & OptionTags.PASSWORD.ToString()).ToLower Then
                        If hasPassword Then
                            isParameterValid = False
                        Else
                            hasPassword = True
                        End If
                        passwordParam = params(i + 1)
                        i = i + 1
                    ElseIf param = ("-" & OptionTags.DATABASE.ToString()).ToLower Then
                        If hasDatabase Then
                            isParameterValid = False
                        Else
                            hasDatabase = True
                        End If
                        databaseParam = params(i + 1)
                        i = i + 1
                    ElseIf param = ("-" & OptionTags.TABLE.ToString()).ToLower Then
                        If hasTablename Then
                            isParameterValid = False
                        Else
                            hasTablename = True
                        End If
                        tablenameParam = params(i + 1)
                        i = i + 1
                    ElseIf param = ("-" & OptionTags.APPLICATION.ToString()).ToLower Then
                        If hasApplication Then
                            isParameterValid = False
                        Else
                            hasApplication = True
                        End If
                        applicationnameParam = params(i + 1)
                        i = i + 1
                    ElseIf param = ("-" & OptionTags.DIRECTORY.ToString()).ToLower Then
                        If hasDirectory Then
                            isParameterValid = False
                        Else
                            hasDirectory = True
                        End If
                        directoryParam = params(i + 1)
                        i = i + 1

                    Else
                        ' Blank cells come from runs of spaces and are ignored; any other
                        ' unrecognised token fails the parse.
                        If Trim(params(i)).Length > 0 Then
                            hasRequiredParameters = False
                        End If
                    End If
                Next
            End If


            If isParameterValid Then
                ' Unset ByRef strings are Nothing, and Trim of Nothing gives an empty string, so
                ' absent options fail this length check without an exception.
                If Trim(databaseServerParam).Length < 1 OrElse Trim(databaseParam).Length < 1 Then
                    hasRequiredParameters = False
                ElseIf Trim(tablenameParam).Length < 1 OrElse Trim(applicationnameParam).Length < 1 OrElse Trim(directoryParam).Length < 1 Then
                    hasRequiredParameters = False
                End If

                ' Windows authentication must not be combined with a username or password, and SQL
                ' Server authentication needs both.
                If hasWindowsauthentication Then
                    If hasPassword OrElse hasUsername Then
                        hasRequiredParameters = False
                    End If
                ElseIf Not hasUsername OrElse Not hasPassword Then
                    hasRequiredParameters = False
                End If
            End If

        Catch
            ' Any exception, such as a flag with no value after it, is reported as missing
            ' required parameters.
            hasRequiredParameters = False
        End Try

        If Not isParameterValid OrElse Not hasParameters OrElse Not hasRequiredParameters Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Deploys at most nine scripts, each named "p" + application + table + a fixed suffix + ".sql"
    ''' in lower case. For example, application Crm and table Customer give pcrmcustomeradd.sql.
    ''' Only files with such names in the StoredProcedures subfolder of the directory are executed.
    ''' </summary>
    Public Sub LoadStoredProceduresToSQLServer(ByVal serverName As String, ByVal databaseName As String, _
    ByVal tableName As String, ByVal applicationName As String, ByVal username As String, _
    ByVal password As String, ByVal isWindowsAuthentication As Boolean, ByVal directoryName As String)

        Dim oSQLServer As SQLServer
        Dim oDatabase As Database
        ' Set only after Connect succeeds, so the outer Finally disconnects only a live
        ' connection, and it still runs after the Return in the Try or the Catch.
        Dim isConnected As Boolean = False
        Try
            Try

                ConnectDatabase(serverName, username, password, isWindowsAuthentication, oSQLServer)
                isConnected = True

                oDatabase = oSQLServer.Databases.Item(databaseName)

                If Not IsNothing(oDatabase) Then
                    Dim path As String = directoryName & "\StoredProcedures"
                    Dim di As New DirectoryInfo(path)
                    Dim standardSqlFiles As New ArrayList
                    standardSqlFiles.Add(("p" & applicationName & tableName & "add.sql").ToLower)
                    standardSqlFiles.Add(("p" & applicationName & tableName & "delete.sql").ToLower)
                    standardSqlFiles.Add(("p" & applicationName & tableName & "deleterecords.sql").ToLower)
                    standardSqlFiles.Add(("p" & applicationName & tableName & "drilldown.sql").ToLower)
                    standardSqlFiles.Add(("p" & applicationName & tableName & "export.sql").ToLower)
                    standardSqlFiles.Add(("p" & applicationName & tableName & "get.sql").ToLower)
                    standardSqlFiles.Add(("p" & applicationName & tableName & "getlist.sql").ToLower)
                    standardSqlFiles.Add(("p" & applicationName & tableName & "getstats.sql").ToLower)
                    standardSqlFiles.Add(("p" & applicationName & tableName & "update.sql").ToLower)

                    Dim SPFiles As String = "p" & applicationName & tableName & "*.sql"
                    ' Scripts run in the order GetFiles returns the files, not in the order of the
                    ' suffix list.
                    Dim diArr As FileInfo() = di.GetFiles("*.sql")

                    Dim diFI As FileInfo
                    Dim sqlContent As String
                    For Each diFI In diArr
                        If Not IsNothing(diFI) Then
                            ' Empty files are skipped, so ExecuteImmediate is never given an empty
                            ' batch.
                            If diFI.Length > 0 Then
                                ' Both names are lowercased, so a file named PCrmCustomerAdd.SQL
                                ' still matches.
                                If standardSqlFiles.Contains(diFI.Name.ToLower) Then
                                    sqlContent = GetFileContent(diFI.FullName)
                                    ' Each file's text is sent as one batch; an error in any
                                    ' script jumps to the Catch, leaving earlier scripts applied
                                    ' and later ones not run.
                                    oDatabase.ExecuteImmediate(sqlContent)
                                    Console.WriteLine("Deployed " & diFI.Name & " to [" & serverName & "].[" & databaseName & "].")
                                End If
                            End If
                        End If
                    Next
                End If

                Return

            Catch ex As Exception

                Dim msg As String = ex.ToString()
                Dim reason As String
                ' A failed login is reduced to a short message; any other error prints the full
                ' exception text, including its stack trace.
                If msg.IndexOf("Login failed for user") >= 0 Then
                    reason = "Invalid login."
                Else
                    reason = msg
                End If
                Console.WriteLine(reason)

                Return

            End Try

        Finally
            If isConnected Then
                oSQLServer.DisConnect()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole file as UTF-8 text; the Finally closes the reader after ReadToEnd has
    ''' produced the return value, and a failed close is ignored so it cannot replace that result.
    ''' </summary>
    Public Function GetFileContent(ByVal path As String) As String

        Dim reader As StreamReader

        Try
            reader = New StreamReader(path, Encoding.UTF8)

            Return reader.ReadToEnd

        Finally
            ' reader stays Nothing when the constructor throws, for example on a missing file, so
            ' this check avoids closing an object that was never created.
            If Not IsNothing(reader) Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

    End Function

    Public Sub ConnectDatabase(ByVal serverName As String, ByVal username As String, _
        ByVal password As String, ByVal isWindowsAuthentication As Boolean, _
        ByRef oSQLServer As SQLServer)

        ' The object reaches the ByRef argument before connecting, so the caller holds it even if
        ' Connect throws, though isConnected then stays False.
        oSQLServer = New SQLServerClass()

        If isWindowsAuthentication Then
            ' LoginSecure is set before Connect so the login uses the current Windows account
            ' instead of a username and password.
            oSQLServer.LoginSecure = True
            oSQLServer.Connect(serverName)
        Else
            oSQLServer.Connect(serverName, username, password)
        End If
    End Sub

End Module
