''' <summary> The rules that the jobs rest on: the command-line checks and the decoder's cells. </summary>
Public Class RuleTests

    ''' <summary>
    ''' Splitting on single spaces turns a double space into an empty token, which is how some of
    ''' the cases below are built.
    ''' </summary>
    Private Shared Function Parses(ByVal commandLine As String) As Boolean
        Dim server, user, password, database, table, application, directory As String
        Dim windows As Boolean
        Return Module1.ParseParameters(New ArrayList(commandLine.Split(" "c)), server, windows, user, password, database, table, application, directory)
    End Function

    <Fact>
    Public Sub ParseParametersAcceptsOnlyOneCompleteLoginMode()
        Const Naming As String = "-application Crm -directory /srv -server localhost -database crm -table Customer"
        ' Option names match in any letter case, and the stray empty token from the double space
        ' is tolerated.
        Assert.True(Parses("-APPLICATION Crm  -Directory /srv -server localhost -database crm -table Customer -username app -password secret"))
        Assert.True(Parses(Naming & " -windowsauthentication"))
        ' Naming already holds -table, so this repeats it and must fail.
        Assert.False(Parses(Naming & " -table Other -windowsauthentication"))
        ' The double space after -table gives it an empty value, which must fail like a missing
        ' value.
        Assert.False(Parses("-application Crm -directory /srv -server localhost -database crm -table  -windowsauthentication"))
        Assert.False(Parses("-application Crm -directory /srv -server localhost -database crm -windowsauthentication"))
        ' -password as the last token has no value.
        Assert.False(Parses(Naming & " -username app -password"))
        ' Any unknown option rejects the whole line.
        Assert.False(Parses(Naming & " -windowsauthentication -verbose"))
        ' Giving both login modes must fail, just as giving neither does in the last case.
        Assert.False(Parses(Naming & " -windowsauthentication -username app -password secret"))
        Assert.False(Parses(Naming & " -username app"))
        Assert.False(Parses(Naming))
    End Sub

    <Fact>
    Public Sub DecoderSplitsCells()
        Dim maxColumns As Integer = 0
        ' Doubled quotes inside quotes stand for one quote. With 3 as the second argument, only
        ' the first two rows come back; neither the all-empty ",," row nor "e" is among them.
        Dim records As ArrayList = New DelimitedDecoder(","c).decode("a,""b,""""c"""""",,d" & vbNewLine & ",x," & vbNewLine & ",," & vbNewLine & "e" & vbNewLine, 3, maxColumns)
        Assert.Equal(2, records.Count)
        Assert.Equal(New Object() {"a", "b,""c""", "", "d"}, DirectCast(records(0), ArrayList).ToArray())
        Assert.Equal(New Object() {"", "x", ""}, DirectCast(records(1), ArrayList).ToArray())
        ' 4 comes from the first row: a, the quoted cell, the empty cell and d.
        Assert.Equal(4, maxColumns)
        ' The last record is kept when it has no line end, unquoted or quoted.
        records = New DelimitedDecoder(","c).decode("a" & vbNewLine & "b,c", -1, maxColumns)
        Assert.Equal(New Object() {"b", "c"}, DirectCast(records(1), ArrayList).ToArray())
        records = New DelimitedDecoder(","c).decode("a" & vbNewLine & "b,""c""""d""", -1, maxColumns)
        ' A quoted last cell with no line end is still closed and unescaped, so "c""d" becomes
        ' c"d.
        Assert.Equal(New Object() {"b", "c""d"}, DirectCast(records(1), ArrayList).ToArray())
    End Sub

End Class
