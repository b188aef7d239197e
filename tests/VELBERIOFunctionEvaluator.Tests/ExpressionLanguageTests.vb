Imports Xunit
Imports Microsoft.ResourceManagement.WebServices.WSResourceManagement
Imports VELBERIO.FunctionEvaluator.ExpressionCompiler

''' <summary>
''' The expression language as a caller uses it, ParseExpression(text, False) then
''' evaluate, without a database (any name is accepted).
''' </summary>
Public Class ExpressionLanguageTests

    Public Sub New()
        TestFolder.Enter()
        ' With no database, any variable name is accepted at parse time.
        TestFolder.SetDatabaseServer(TestFolder.NO_DATABASE)
    End Sub

    Private Shared Function NewParser(Optional target As ResourceType = Nothing, Optional changes As Hashtable = Nothing) As VELBERIOParseExpressionClass
        ' The changes table holds request updates keyed by the lower-case attribute name, as
        ' IsPresentFollowsTheRequest sets them up; a missing table becomes an empty one.
        Return New VELBERIOParseExpressionClass(Nothing, target, If(changes, New Hashtable), New Hashtable, New SortedList(Of String, Object))
    End Function

    Private Shared Function Eval(text As String, Optional target As ResourceType = Nothing) As Object
        ' Each call builds a new parser, so no state carries from one expression to the next.
        Return NewParser(target).ParseExpression(text, False).evaluate
    End Function

    Private Shared Function Person() As ResourceType
        Dim target As New ResourceType
        target("FirstName") = "John"
        ' proxyAddresses is multi-valued, held as a List(Of String) for the list functions.
        target("proxyAddresses") = New List(Of String) From {"SMTP:john@x.com", "smtp:js@x.com"}
        Return target
    End Function

    Private Shared Function EvalError(text As String) As String
        Return Assert.ThrowsAny(Of Exception)(Function() Eval(text)).Message
    End Function

    <Fact>
    Public Sub OperatorsNumbersStringsAndBooleans()
        Assert.Equal("7", CStr(Eval("1 + 2 * 3")))
        Assert.Equal("31", CStr(Eval("0x1F")))
        ' Both quote kinds delimit strings and each may hold the other; & joins the parts and
        ' turns the 1 into text.
        Assert.Equal("a""b'1", CStr(Eval("'a""b' & ""'"" & 1")))
        Assert.Equal("1", CStr(Eval("10 Mod 3")))
        ' On integers Or, Xor and And work bit by bit: 1 Or 2 = 3, 6 Xor 3 is 110 Xor 011 = 101 =
        ' 5, and 6 And 3 = 2.
        Assert.Equal("3", CStr(Eval("1 Or 2")))
        Assert.Equal("5", CStr(Eval("6 Xor 3")))
        ' True Xor False is True, but it comes out as the integer -1.
        Assert.Equal("-1", CStr(Eval("(1=1) Xor (1=2)")))
        ' True takes part as -1, whose bits are all set, so 5 Xor -1 flips every bit of 5 and
        ' gives -6.
        Assert.Equal("-6", CStr(Eval("5 Xor (1=1)")))
        Assert.Equal("2", CStr(Eval("6 And 3")))
        Assert.Equal("8", CStr(Eval("2 ^ 3")))
        ' / divides without truncation: 7 / 2 is 3.5.
        Assert.Equal("3.5", CStr(Eval("7 / 2")))
        Assert.Equal("-3", CStr(Eval("-(1 + 2)")))
        Assert.True(CBool(Eval("(1 < 2) AndAlso (2 <= 2) AndAlso (3 > 2) AndAlso (3 >= 3)")))
        Assert.True(CBool(Eval("(1 <> 2) AndAlso (1 != 2) AndAlso (1 = 1)")))
        Assert.True(CBool(Eval("false OrElse true")))
        Assert.True(CBool(Eval("Not(1 = 2)")))
        Assert.False(CBool(Eval("Not(true)")))
        ' ToString on a parsed expression gives back its source text.
        Assert.Equal("1 + 2 * 3", NewParser().ParseExpression("1 + 2 * 3", False).ToString)
    End Sub

    <Fact>
    Public Sub Precedence_PowerBeforeTimesBeforePlus_LeftToRightWithinALevel()
        ' 3 ^ 2 = 9 first, then 2 * 9 = 18, then 1 + 18 = 19.
        Assert.Equal("19", CStr(Eval("1 + 2 * 3 ^ 2")))
        ' Same-level operators group from the left: (10 - 3) - 2 = 5.
        Assert.Equal("5", CStr(Eval("10 - 3 - 2")))
        ' Powers group from the left too: (2 ^ 3) ^ 2 = 64, not 2 ^ 9 = 512.
        Assert.Equal("64", CStr(Eval("2 ^ 3 ^ 2")))
        Assert.Equal("1", CStr(Eval("-2 + 3")))
        Assert.Equal("-6", CStr(Eval("-2 * 3")))
        Assert.Equal("9", CStr(Eval("(1 + 2) * 3")))
        ' Comparisons bind tighter than the arithmetic around them: 2 * (3 = 6).
        Assert.Contains("Unable to convert 'False' to an integer", EvalError("2 * 3 = 6"))
    End Sub

    <Fact>
    Public Sub ShortCircuit_AndAlsoOrElseSkipTheSecondTerm()
        ' Error would throw if it were evaluated, so these results prove the second term is
        ' skipped; plain And (below) evaluates both sides.
        Assert.False(CBool(Eval("false AndAlso Error('evaluated')")))
        Assert.True(CBool(Eval("true OrElse Error('evaluated')")))
        Assert.Equal("evaluated", EvalError("false And Error('evaluated')"))
    End Sub

    <Fact>
    Public Sub TypeConversions_FollowTheLeftOperand()
        ' + makes numbers of both sides, so '1' + 2 is 3, while & makes text, so 12 & 'a' is 12a.
        Assert.Equal("3", CStr(Eval("'1' + 2")))
        Assert.Equal("12a", CStr(Eval("12 & 'a'")))
        Assert.True(CBool(Eval("'5' = 5")))
        Assert.True(CBool(Eval("5 = '5'")))
        ' With a string on the left the comparison is textual: "10" sorts before "9", so '10' > 9
        ' is False and '10' < 9 is True.
        Assert.Equal("False/True/False/True", CStr(Eval("('10' > 9) & '/' & ('10' <= 9) & '/' & ('10' >= 9) & '/' & ('10' < 9)")))
        Assert.False(CBool(Eval("'abc' <= 5")))
        ' In concatenation True becomes -1.
        Assert.Equal("-1x", CStr(Eval("true & 'x'")))
        Assert.Contains("Unable to convert 'a' to an integer", EvalError("'a' + 1"))
        ' With a number on the left the right side must convert to an integer, so 'x' fails.
        Assert.Contains("Unable to convert 'x' to an integer", EvalError("5 = 'x'"))
        ' If needs a Boolean condition, and the text 'x' cannot be converted.
        Assert.Contains("Conversion from string ""x"" to type 'Boolean'", EvalError("If('x', 1, 2)"))
    End Sub

    <Fact>
    Public Sub StringFunctions()
        Assert.True(CBool(Eval("Contains('abcdef', 'cd')")))
        ' Contains is case-sensitive.
        Assert.False(CBool(Eval("Contains('abcdef', 'CD')")))
        Assert.Equal("xcdx", CStr(Eval("Replace('abcdab', 'ab', 'x')")))
        Assert.True(CBool(Eval("StartsWith('First', 'Fir') AndAlso EndsWith('First', 'rst')")))
        ' Substr's start is counted from 0: starting at 2 for 3 characters gives cde.
        Assert.Equal("cde", CStr(Eval("Substr('abcdef', 2, 3)")))
        ' Split's index is also counted from 0, so part 1 after '@' is x.com.
        Assert.Equal("x.com", CStr(Eval("Split('ab@x.com', 1, '@')")))
        ' Word splits on a separator of several characters.
        Assert.Equal("def", CStr(Eval("Word('abcXXdef', 1, 'XX')")))
        Assert.Equal("ab", CStr(Eval("Left('abc', 2)")))
        Assert.Equal("bc", CStr(Eval("Right('abc', 2)")))
        Assert.Equal("3", CStr(Eval("Len('abc')")))
        Assert.Equal("abc1", CStr(Eval("Tolower('AbC1')")))
        Assert.Equal("ABC1", CStr(Eval("Toupper('AbC1')")))
        Assert.Equal("a b", CStr(Eval("Trim('  a b ')")))
        Assert.Equal("65", CStr(Eval("Asc('A')")))
        Assert.Equal("B", CStr(Eval("Chr(66)")))
        Assert.Equal("123", CStr(Eval("ToString(123)")))
        Assert.Equal("False", CStr(Eval("ToString(1 = 2)")))
        ' ToInt accepts the leading space.
        Assert.Equal("42", CStr(Eval("ToInt(' 42')")))
    End Sub

    <Fact>
    Public Sub SubstrLeftRightSplit_ClampOrFailAtTheirBounds()
        ' A length past the end is clamped: from 2, at most 4 characters remain, giving cdef.
        Assert.Equal("cdef", CStr(Eval("Substr('abcdef', 2, 10)")))
        ' A negative length takes the rest of the string: from 1 in abc gives bc.
        Assert.Equal("bc", CStr(Eval("Substr('abc', 1, -1)")))
        ' A start beyond the last character fails, as does a negative length for Left.
        EvalError("Substr('abc', 4, 1)")
        Assert.Equal("abc", CStr(Eval("Left('abc', 5)")))
        Assert.Equal("abc", CStr(Eval("Right('abc', 5)")))
        EvalError("Left('abc', -1)")
        ' An index past the last part gives an empty result rather than an error.
        Assert.Equal("", CStr(Eval("Split('a@b', 5, '@')")))
    End Sub

    <Fact>
    Public Sub Dates()
        Dim now As DateTime = CDate(Eval("Now()"))
        ' Now() is in UTC; the window allows 5 seconds before and 1 second after the check.
        Assert.InRange(now, DateTime.UtcNow.AddSeconds(-5), DateTime.UtcNow.AddSeconds(1))
        Assert.Equal("2009-06-12", CStr(Eval("FormatDate(ConvertToDate('2009.06.12', 'yyyy.MM.dd'), 'yyyy-MM-dd')")))
        Assert.Equal(New DateTime(2009, 6, 12, 13, 30, 0).ToFileTime, CLng(Eval("ConvertToFileTime(ConvertToDate('2009-06-12 13:30', 'yyyy-MM-dd HH:mm'))")))
        Assert.Equal(New DateTime(2009, 6, 12, 13, 30, 0), CDate(Eval("ConvertFromFileTime(ConvertToFileTime(ConvertToDate('2009-06-12 13:30', 'yyyy-MM-dd HH:mm')))")))
        ' A text that does not match the format fails with the date parser's own message.
        Assert.Contains("was not recognized", EvalError("ConvertToDate('12/06/2009', 'yyyy.MM.dd')"))
    End Sub

    <Theory>
    <InlineData("y", "2010-06-12 13:30:00")>
    <InlineData("M", "2009-07-12 13:30:00")>
    <InlineData("d", "2009-06-13 13:30:00")>
    <InlineData("h", "2009-06-12 14:30:00")>
    <InlineData("m", "2009-06-12 13:31:00")>
    <InlineData("s", "2009-06-12 13:30:01")>
    Public Sub AddToDate_EachUnit(unit As String, expected As String)
        ' Each case adds one unit to 2009-06-12 13:30; the units are case-sensitive, so M is
        ' months and m is minutes.
        Assert.Equal(expected, CStr(Eval(String.Format("FormatDate(AddToDate(ConvertToDate('2009-06-12 13:30', 'yyyy-MM-dd HH:mm'), '{0}', 1), 'yyyy-MM-dd HH:mm:ss')", unit))))
    End Sub

    <Fact>
    Public Sub AddToDate_UnknownUnitFails()
        ' An upper-case D is not a unit and fails.
        Assert.Contains("Unknown date format value 'D'", EvalError("AddToDate(Now(), 'D', 1)"))
    End Sub

    <Fact>
    Public Sub Lists()
        Assert.True(CBool(Eval("InList(proxyAddresses, 'SMTP:JOHN@x.com', true)", Person())))
        Assert.False(CBool(Eval("InList(proxyAddresses, 'SMTP:JOHN@x.com', false)", Person())))
        Assert.Equal({"smtp:js@x.com", "smtp:JOHN@x.com"}, CType(Eval("AppendValueToList(proxyAddresses, 'smtp:JOHN@x.com')", Person()), List(Of String)).ToArray)
        ' Removal also matches ignoring case.
        Assert.Equal({"smtp:js@x.com"}, CType(Eval("RemoveValueFromList(proxyAddresses, 'smtp:JOHN@X.COM')", Person()), List(Of String)).ToArray)
    End Sub

    <Fact>
    Public Sub ListFunctions_TakeTheNoValueMarkerAsAnEmptyList()
        ' otherMailbox is not set on the target, so it counts as an empty list; a plain string is
        ' not taken as a list.
        Assert.False(CBool(Eval("InList(otherMailbox, 'a', true)", Person())))
        Assert.Equal({"a"}, CType(Eval("AppendValueToList(otherMailbox, 'a')", Person()), List(Of String)).ToArray)
        Assert.Empty(CType(Eval("RemoveValueFromList(otherMailbox, 'a')", Person()), List(Of String)))
        Assert.Contains("cannot be converted to a list of strings", EvalError("InList('plain', 'a', true)"))
    End Sub

    <Fact>
    Public Sub ControlFunctions()
        ' Only the chosen branch is evaluated, so the Error in the other branch never throws.
        Assert.Equal("yes", CStr(Eval("If(1 = 1, 'yes', Error('not chosen'))")))
        Assert.Equal("no", CStr(Eval("If(1 = 2, Error('not chosen'), 'no')")))
        Assert.Equal("employeeID missing", EvalError("Error('employeeID missing')"))
        ' GUID() gives upper-case hex wrapped in braces.
        Assert.Matches("^\{[0-9A-F]{8}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{12}\}$", CStr(Eval("GUID()")))
        Assert.True(CBool(Eval("IsPresent(FirstName)", Person())))
        Assert.False(CBool(Eval("IsPresent(LastName)", Person())))
        ' IsPresent needs a variable, not a string literal.
        Assert.Contains("IsPresent only takes variables", EvalError("IsPresent('FirstName')"))
    End Sub

    <Fact>
    Public Sub IsPresentFollowsTheRequest()
        Dim changes As New Hashtable
        ' The delete makes FirstName absent although the target has it, and the add makes LastName
        ' present with the request's value, Smith.
        changes("firstname") = New WorkflowPart.RequestUpdate("FirstName", WorkflowPart.RequestUpdate.modificationTypeEnum.delete, AttributeTypeEnum.String, "")
        changes("lastname") = New WorkflowPart.RequestUpdate("LastName", WorkflowPart.RequestUpdate.modificationTypeEnum.add, AttributeTypeEnum.String, "Smith")
        Assert.False(CBool(NewParser(Person(), changes).ParseExpression("IsPresent(FirstName)", False).evaluate))
        Assert.True(CBool(NewParser(Person(), changes).ParseExpression("IsPresent(LastName)", False).evaluate))
        Assert.Equal("Smith", CStr(NewParser(Person(), changes).ParseExpression("LastName", False).evaluate))
    End Sub

    <Fact>
    Public Sub CreatePassword()
        Dim password As String = CStr(Eval("CreatePassword(true, true, true, true, false, '', 8)"))
        ' Each enabled class must appear at least once, within exactly 8 characters.
        Assert.Matches("^(?=.*[a-z])(?=.*[A-Z])(?=.*[0-9])[a-zA-Z0-9]{8}$", password)
        Dim extra As String = VELBERIOParseExpressionClass.passwordGenerator.generate(True, False, False, True, False, "#", 6)
        Assert.Matches("^(?=.*#)(?=.*[0-9])[0-9#]{6}$", extra)
        ' This overload draws only from the given alphabet.
        Assert.Matches("^[xy]{5}$", VELBERIOParseExpressionClass.passwordGenerator.generate("xy", 5))
    End Sub

    <Fact>
    Public Sub CreatePassword_FailsWhenTheLengthCannotHoldEveryClass()
        ' Five classes cannot each get a character in a password of length 3.
        Assert.Contains("impossible to generate a complex tested password", EvalError("CreatePassword(true, true, true, true, true, '', 3)"))
        ' With every class off and no extra characters there is nothing to draw from.
        Assert.Contains("No alphabet", EvalError("CreatePassword(false, false, false, false, false, '', 4)"))
    End Sub

    <Fact>
    Public Sub LookupXML()
        TestFolder.WriteFile("C:\FIMProject\stores.xml", "<VELBERIO><store loc='London'>LON-DB1</store><store loc='*'>DEFAULT-DB</store></VELBERIO>")
        ' The file name is taken relative to C:\FIMProject; the first XPath is tried, and the
        ' second is the fallback.
        Assert.Equal("LON-DB1", CStr(Eval("LookupXML('stores.xml', ""//VELBERIO/store[@loc='London']"", ""//VELBERIO/store[@loc='*']"")")))
    End Sub

    <Fact>
    Public Sub LookupXML_FallsBackThenFails()
        TestFolder.WriteFile("C:\FIMProject\stores.xml", "<VELBERIO><store loc='London'>LON-DB1</store><store loc='*'>DEFAULT-DB</store></VELBERIO>")
        Assert.Equal("DEFAULT-DB", CStr(Eval("LookupXML('stores.xml', ""//VELBERIO/store[@loc='Paris']"", ""//VELBERIO/store[@loc='*']"")")))
        ' The call fails when both XPaths find nothing.
        Assert.Contains("returned nothing", EvalError("LookupXML('stores.xml', '//VELBERIO/x', '//VELBERIO/y')"))
        Assert.Contains("Unable to load xml parameter file 'C:\FIMProject\missing.xml'", EvalError("LookupXML('missing.xml', '//a', '//b')"))
        TestFolder.WriteFile("C:\FIMProject\other.xml", "<OTHER/>")
        ' The file's root must be VELBERIO.
        Assert.Contains("Node <VELBERIO> is not in the root", EvalError("LookupXML('other.xml', '//a', '//b')"))
    End Sub

    <Fact>
    Public Sub SyntaxErrorsTellWhereTheyAre()
        Dim parser As VELBERIOParseExpressionClass = NewParser()
        Dim message As String = Assert.ThrowsAny(Of Exception)(Function() parser.ParseExpression("'x' & a/b/c+1", False)).Message
        ' The message names the faulty symbol and ends with the text read up to it.
        Assert.StartsWith("Error: Attribute via a reference must be of the format referenceAttribute/attributeName: a/b/c", message)
        Assert.EndsWith("Characters read: 'x' & a/b/c", message)
        ' The start is counted from 1: "'x' & " takes 6 characters, so a/b/c starts at 7 and is 5
        ' characters long.
        Assert.Equal(7, parser.errorSymbolStart)
        Assert.Equal(5, parser.errorSymbolLength)
    End Sub

    <Fact>
    Public Sub SyntaxErrors_UnknownFunctionsSymbolsAndBrackets()
        Assert.Contains("Unknown function: Foo", EvalError("1 + Foo(2)"))
        Assert.Contains("Unknown symbol start character '#'", EvalError("1 + #"))
        Assert.Contains("Expected one of the following symbols ''RightParenth''", EvalError("(1 + 2"))
        Assert.Contains("Expected one of the following symbols ''EndOfString''", EvalError("1 2"))
        ' Two operators in a row are rejected, so there is no unary minus after *.
        Assert.Contains("Illegal operator: *-", EvalError("3*-2"))
        ' A [ opens an XPath expression, which needs a closing ].
        Assert.Contains("Xpath expession has missing ']'", EvalError("[//Target/x"))
    End Sub

    <Fact>
    Public Sub Arity_IsCheckedAtParseTime()
        Dim message As String = Assert.ThrowsAny(Of Exception)(Function() NewParser().ParseExpression("Left('abc')", False)).Message
        ' ParseExpression alone raises this, without evaluate, so the arity is checked while
        ' parsing.
        Assert.Contains("Function ' Left ' needs 2 paramater(s), 1 supplied", message)
        Assert.Contains("GenerateUniqueString expects a minimum of 3 parameters", EvalError("GenerateUniqueString('id', 'type')"))
    End Sub

    <Fact>
    Public Sub ParameterHelp()
        Dim parser As VELBERIOParseExpressionClass = NewParser()
        ' Function names ignore case; parameters are numbered from 1, and an index past the last
        ' parameter gives the too-many text.
        Assert.Equal("Left: String expression", parser.getParameterName("left", 1))
        Assert.Equal("Left: Number of chracters", parser.getParameterName("Left", 2))
        Assert.Equal("Left: Too many parameters for this function", parser.getParameterName("Left", 3))
        Assert.Equal("GUID: Takes no parameters", parser.getParameterName("GUID", 1))
        Assert.Equal("Contains: String in which to search", parser.getParameterName("Contains", 1))
        Assert.Equal("Replace: Replacement string", parser.getParameterName("Replace", 3))
        Assert.Equal("InList: No description available for this parameter", parser.getParameterName("InList", 1))
        Assert.Equal("AppendValueToList: No description available for this parameter.", parser.getParameterName("AppendValueToList", 2))
        Assert.Equal("GenerateUniqueString: ID of identity that owns the account, may be blank", parser.getParameterName("GenerateUniqueString", 2))
        ' An unknown function gives a message rather than an exception.
        Assert.Equal("xyz: Unknown function", parser.getParameterName("xyz", 1))
    End Sub

End Class
