Imports Xunit
Imports Microsoft.IdentityManagement.WebUI.Controls
Imports VELBERIO.FunctionEvaluator.ExpressionCompiler

''' <summary>
''' Attribute names, unique strings and the form's destination check, against the SQL Server
''' stand-in (signed in through the Kerberos stand-in) that stubs/with-standins.sh starts with
''' stubs/SqlServer/attributes.txt.
''' </summary>
Public Class DatabaseTests

    Public Sub New()
        TestFolder.Enter()
        TestFolder.SetDatabaseServer(TestFolder.StandInDatabase)
    End Sub

    Private Shared Function Parse(text As String) As VELBERIOParseExpressionClass
        ' No target, no request changes and empty collections, so only the text and the database
        ' affect the result.
        Return New VELBERIOParseExpressionClass(Nothing, Nothing, New Hashtable, New Hashtable, New SortedList(Of String, Object)).ParseExpression(text, False)
    End Function

    Private Shared Function ParseError(text As String) As String
        Return Assert.ThrowsAny(Of Exception)(Function() Parse(text)).Message
    End Function

    ''' <summary>
    ''' GenerateUniqueString for one owner ID, with the templates (and flag) given as text.
    ''' </summary>
    Private Shared Function Unique(id As String, stringType As String, templates As String) As String
        ' The templates are inserted unquoted, so callers pass quoted strings and may add a
        ' trailing true. For example, id 1001, type t and 'jsmith{0}' give
        ' GenerateUniqueString('1001', 't', 'jsmith{0}').
        Return CStr(Parse(String.Format("GenerateUniqueString('{0}', '{1}', {2})", id, stringType, templates)).evaluate)
    End Function

    <Fact>
    Public Sub UnknownAttributeNamesAreParseErrors()
        Assert.NotNull(Parse("FirstName & Manager/DisplayName"))
        ' Unknown names fail at parse time; for a reference the message names both the unknown
        ' part and the whole path.
        Assert.Contains("Unknown variable: Nickname", ParseError("FirstName & Nickname"))
        Assert.Contains("Unknown variable: Nickname in Manager/Nickname", ParseError("Manager/Nickname"))
        Assert.Contains("Unknown variable: Boss in Boss/DisplayName", ParseError("Boss/DisplayName"))
        ' Without a database no name is checked, so the same unknown names parse.
        TestFolder.SetDatabaseServer(TestFolder.NO_DATABASE)
        Assert.NotNull(Parse("FirstName & Nickname & Boss/DisplayName"))
    End Sub

    <Fact>
    Public Sub TargetDestinationMustBeAKnownAttribute()
        Dim posted As New ActivitySettingsPartData
        posted("Enabled") = "True"
        posted("FunctionText") = "FirstName"
        posted("DestinationType") = "Target"
        posted("Destination") = "Nickname"
        Dim part As New UIpart
        part.RestoreSettings(posted)
        Assert.False(part.ValidateInputs())
        ' The failed check leaves its message in the ErrorMessage setting.
        Assert.Equal("Unknown destination attribute: Nickname", part.PersistSettings()("ErrorMessage"))
        ' Lower-case displayname passes, so the destination check ignores case.
        posted("Destination") = "displayname"
        part.RestoreSettings(posted)
        Assert.True(part.ValidateInputs())
        ' Only Target destinations are checked; a WorkflowData destination may have any name.
        posted("DestinationType") = "WorkflowData"
        posted("Destination") = "Nickname"
        part.RestoreSettings(posted)
        Assert.True(part.ValidateInputs())
    End Sub

    <Fact>
    Public Sub GenerateUniqueStringClaimsTheFirstFreeCandidate()
        Dim stringType As String = Guid.NewGuid.ToString("N")
        Assert.Equal("jsmith", Unique("1001", stringType, "'jsmith{0}'"))
        ' {0} is empty for the first candidate and then counts 1, 2 and so on. JSMITH2 shows that
        ' taken strings are compared ignoring case: jsmith and jsmith1 already block JSMITH and
        ' JSMITH1.
        Assert.Equal("jsmith1", Unique("1002", stringType, "'jsmith{0}'"))
        Assert.Equal("JSMITH2", Unique("1003", stringType, "'JSMITH{0}'"))
    End Sub

    <Fact>
    Public Sub GenerateUniqueString_TemplateForms()
        Dim stringType As String = Guid.NewGuid.ToString("N")
        ' {1} starts counting at 1 instead of leaving the first candidate empty: mary1, then
        ' mary2.
        Assert.Equal("mary1", Unique("1", stringType, "'mary{1}'"))
        Assert.Equal("mary2", Unique("2", stringType, "'mary{1}'"))
        ' [6] limits the candidate to six characters. The first gives abcdef; on the second the
        ' number is kept and the text before it is shortened, so abcde plus 1 gives abcde1.
        Assert.Equal("abcdef", Unique("3", stringType, "'abcdefgh{0}[6]'"))
        Assert.Equal("abcde1", Unique("4", stringType, "'abcdefgh{0}[6]'"))
        ' A template made of only the placeholder still yields a string, here "1".
        Assert.Equal("1", Unique("5", stringType, "'{0}'"))
    End Sub

    <Fact>
    Public Sub GenerateUniqueString_MovesToTheNextTemplateAndFailsWhenAllAreTaken()
        Dim stringType As String = Guid.NewGuid.ToString("N")
        ' A template without {0} yields only one candidate, so once fixed is taken the next
        ' template is tried, giving other.
        Assert.Equal("fixed", Unique("1", stringType, "'fixed', 'other{0}'"))
        Assert.Equal("other", Unique("2", stringType, "'fixed', 'other{0}'"))
        ' With every template used up the call fails, and the message names the string type.
        Dim message As String = Assert.ThrowsAny(Of Exception)(Function() Unique("3", stringType, "'fixed'")).Message
        Assert.StartsWith("generateUniqueString could not find a unique string for '" & stringType & "'", message)
    End Sub

    <Fact>
    Public Sub GenerateUniqueString_TrailingTrueReusesThisIDsString()
        Dim stringType As String = Guid.NewGuid.ToString("N")
        Assert.Equal("jsmith", Unique("1001", stringType, "'jsmith{0}'"))
        ' With a trailing true, ID 1001 gets back the jsmith it already owns. Without it (next
        ' line) the same ID is given a new string, jsmith1. ID 1002 owns nothing of this type, so
        ' true still yields the next free candidate, jsmith2.
        Assert.Equal("jsmith", Unique("1001", stringType, "'jsmith{0}', true"))
        Assert.Equal("jsmith1", Unique("1001", stringType, "'jsmith{0}'"))
        Assert.Equal("jsmith2", Unique("1002", stringType, "'jsmith{0}', true"))
    End Sub

    <Fact>
    Public Sub UpdateCreateUniqueStringFile_FillsTheServiceAccountIntoTheScript()
        Dim script As String = "C:\FIMProject\VELBERIO_FE_SQL_-for-unique-name-generation.txt"
        ' The script template comes from the test output folder, and the copy is overwritten on
        ' each run.
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VELBERIO_FE_SQL_-for-unique-name-generation.txt"), script, True)
        ' The call rewrites the file in place, putting the service account where the placeholder
        ' was.
        Parse("1").UpdateCreateUniqueStringFile()
        Dim text As String = IO.File.ReadAllText(script)
        Assert.DoesNotContain("<FIMserviceAccountName>", text)
        Assert.Contains("CREATE LOGIN [FIM\svc-fimservice] FROM WINDOWS", text)
        Assert.Contains("PRIMARY KEY ([stringType], [string])", text)
    End Sub

End Class
