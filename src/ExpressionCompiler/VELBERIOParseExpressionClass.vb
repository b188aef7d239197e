' Parses a small expression language into a tree and evaluates that tree against a resource and
' its pending request changes. ParseExpression wraps the text in an InputStream, which turns
' characters into Symbol tokens and can hold one token of pushback. Exp1 through Exp4 and Vars
' then build the tree by precedence. Every node is another instance of this class, made by
' createNewVELBERIOParseExpressionClass, and all nodes share the same target, request table, xpath
' table and reference table. XPath and reference names are recorded in those shared tables while
' parsing, so the caller can supply their values before evaluation. evaluate and evaluateValue
' walk the tree through evaluateNow, which passes ExpressionParserNode value-and-type pairs up
' from eval_Operator, eval_function and getVariable.
Imports VELBERIO
Imports System.Text
Imports Microsoft.ResourceManagement.WebServices.WSResourceManagement
Imports System.Security.Cryptography
Imports Microsoft.ResourceManagement
Imports Microsoft.ResourceManagement.WebServices
Imports System.Workflow.ComponentModel
Imports System.Management.Automation
Imports Microsoft.ResourceManagement.Automation.ObjectModel
Imports Microsoft.ResourceManagement.Automation
Imports System.Xml
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32
Imports System.Globalization
Imports System.Web
Imports System.Security.Principal

Namespace ExpressionCompiler
    ''' <summary>
    ''' Each instance is one node of a parsed tree and also the parser that built it. nodeType
    ''' decides how evaluateNow treats the node: binary operators use leftBranch and rightBranch,
    ''' functions use paramList, and leaves keep their text in NodeValue.
    ''' </summary>
    <Serializable()> Public Class VELBERIOParseExpressionClass

#Region "Types - enums etc"
        ''' <summary>
        ''' Kinds shared by tokens and tree nodes. InputStream sets SymbolType from these, and Vars
        ''' copies the leaf kinds straight into nodeType, so evaluateNow switches on the same
        ''' values. Numbering starts at 1, and EndOfString is fixed at 99, apart from the rest.
        ''' </summary>
        Public Enum SymbolTypes
            Variable = 1
            XPathExpression
            ConstantNumber
            ConstantString
            ConstantBoolean
            [Operator]
            LeftParenth
            RightParenth
            Comma
            [Function]
            Reference
            EndOfString = 99
        End Enum

        ''' <summary>
        ''' Categories returned by getCharacterType for a single character. letter covers a to z,
        ''' '_' and '.', while quote1 and quote2 are the double and the single quote.
        ''' </summary>
        Public Enum characterTypeEnum
            none
            letter
            number
            quote1
            quote2
            maths
        End Enum

        Public Enum symbolTypeEnum
            none
            name
            constantString1
            constantString2
            constantNumber
            [operator]
        End Enum

        ''' <summary>
        ''' Identifies each operator and built-in function. OperatorArray maps names to these
        ''' values, and eval_Operator and eval_function branch on them. One value may have several
        ''' names: opNotEqual serves both '&lt;&gt;' and '!=', and opSplit serves both Split and
        ''' Word.
        ''' </summary>
        Public Enum OpTypes
            opAdd = 1
            opStrAdd
            opMinus
            opTimes
            opDivide
            opModulus
            opPower
            opNot
            opOr
            opOrElse
            opAnd
            opAndAlso
            opXor
            opEqual
            opLessThan
            opGreaterThan
            opLessEqual
            opGreaterEqual
            opNotEqual
            'if you add or switch the numbers at this point you need to look at getParameterName and several other references need to be updated!
            opContains
            opLookup
            opReplace
            opStartsWith
            opEndsWith
            opCreatePassword
            opGenerateUniqueString
            opReadData
            opIf
            opGUID
            opNow
            opFormatDate
            opAddToDate
            opConvertFromFileTime
            opConvertToFileTime
            opConvertToDate
            opTolower
            opToupper
            opIsPresent
            opToString
            opToInt
            opAsc
            opChr
            opTrim
            opLookupXML
            opSubstr
            opLeft
            opRight
            opLen
            opSplit
            opError
            opRequestType
            opRequestValue
            opInList
            opAppendValueToList
            opRemoveValueFromList

            ''' <summary>
            ''' Shared by every function loaded from an extension assembly. Because many functions
            ''' carry this one value, such nodes are resolved by their name through LookupOperator
            ''' rather than by their type.
            ''' </summary>
            opFunctionExtension
        End Enum

#End Region


        ''' <summary>
        ''' Lowercased attribute names mapped to their types, filled by loadVariableNames. It stays
        ''' Nothing when no names could be read, and ValidName then accepts any name.
        ''' </summary>
        Private mListOfVariables As SortedList(Of String, AttributeTypeEnum) = Nothing
        ''' <summary>
        ''' Set when reading the names fails, so this instance does not query the database again.
        ''' </summary>
        Private mUnableToReadNames As Boolean = False
        Private Const FUNCTION_EXTENSIONS_FILE_NAME As String = "VELBERIO.FunctionExtensions.xml"

        ''' <summary>
        ''' Created on the first readData call and reused by later calls on the same node.
        ''' </summary>
        Private _getFIMData As GetDataFromFIMClass = Nothing

        ''' <summary>
        ''' Compiles an expression and returns an instance of the class
        '''</summary>
        Public Function ParseExpression(ByVal Exp As String, ByVal dontCompile As Boolean) As VELBERIOParseExpressionClass
            ' The stream is created before the dontCompile check. An instance that only holds text
            ' therefore still answers expressionStr, ToString and the error position properties.
            mInputStream = New InputStream(Me, Exp)

            If dontCompile = True Then
                Return Me
            End If

            ' At the top level only EndOfString may follow a complete expression. Leftover input,
            ' such as the ')' in 'a)', makes Exp1 throw and list the symbols it expected.
            Dim allExpectedSymbolsSoFar As New ArrayList

            allExpectedSymbolsSoFar.Add(SymbolTypes.EndOfString)
            Try
                ' Empty or whitespace-only text returns Nothing instead of a tree. The root
                ' carries the text, so expressionStr and ToString also read it from the tree.
                Dim tree As VELBERIOParseExpressionClass = Exp1(allExpectedSymbolsSoFar)
                If tree IsNot Nothing Then tree.mInputStream = mInputStream
                Return tree
            Catch ex As Exception
                ' The message adds the consumed prefix from charactersReadSoFar, and the caught
                ' exception is replaced by this plain one. For 'a + + b', reading fails at the
                ' second '+', so the text ends with 'a + +'.
                Dim errorMessage As String = "Error: " + ex.Message + vbCrLf
                errorMessage += "Characters read: " + mInputStream.charactersReadSoFar

                Throw New Exception(errorMessage)
            End Try

        End Function

        ''' <summary>
        ''' 1-based position in the text where the most recently read symbol began, after white
        ''' space was skipped. Together with errorSymbolLength it lets a caller mark the symbol that
        ''' caused a parse error.
        ''' </summary>
        Public ReadOnly Property errorSymbolStart As Integer
            Get
                Return mInputStream.errorSymbolStart
            End Get
        End Property

        ''' <summary>
        ''' Length of that symbol's text. It is 0 for brackets, commas and the end of input, and for
        ''' string constants it is the content length without the quotes.
        ''' </summary>
        Public ReadOnly Property errorSymbolLength As Integer
            Get
                Return mInputStream.errorSymbolLength
            End Get
        End Property

        ''' <summary>
        ''' Carries one evaluation result up the tree: the raw value plus a type tag that the
        ''' conversion helpers and operators check before using the value. Each evaluateNow call
        ''' makes fresh nodes, so helpers that rewrite a node in place do not change the parsed
        ''' tree.
        ''' </summary>
        Public Class ExpressionParserNode
            Private _DataType As FunctionEvaluator.AttributeTypeEnum
            Private _multiValued As Boolean
            Private _value As Object
            Private _present As Boolean

            Public Property value As Object
                Get
                    Return _value
                End Get
                Set(ByVal value As Object)
                    _value = value
                End Set
            End Property

            Public Property ValueType As FunctionEvaluator.AttributeTypeEnum
                Get
                    Return _DataType
                End Get
                Set(ByVal value As FunctionEvaluator.AttributeTypeEnum)
                    _DataType = value
                End Set
            End Property

            ''' <summary>
            ''' is the value a multivalued attribute
            ''' </summary>
            Public Property isMultivalued As Boolean
                Get
                    Return _multiValued
                End Get
                Set(ByVal value As Boolean)
                    _multiValued = value
                End Set
            End Property

            Public Property isPresent As Boolean
                Get
                    Return _present
                End Get
                Set(ByVal value As Boolean)
                    _present = value
                End Set
            End Property

            ''' <summary>
            ''' Reduces the value to a 64-bit integer according to its tag. Integer values pass
            ''' through, Boolean True gives -1 and False gives 0, and an empty string gives 0. Other
            ''' strings go through Convert.ToInt64, so '42' gives 42 and 'x' throws a conversion
            ''' message. Binary and Reference tags throw.
            ''' </summary>
            Function toInteger() As Int64
                Select Case ValueType
                    Case FunctionEvaluator.AttributeTypeEnum.Binary
                        Throw New Exception
                    Case FunctionEvaluator.AttributeTypeEnum.Reference
                        Throw New Exception("Unable to convert a reference value to integer")
                    Case FunctionEvaluator.AttributeTypeEnum.Integer
                        Return value
                    Case FunctionEvaluator.AttributeTypeEnum.Boolean
                        Return IIf(value, -1, 0)
                    Case FunctionEvaluator.AttributeTypeEnum.String
                        Try
                            If value = "" Then
                                Return 0
                            Else
                                Return Convert.ToInt64(value)
                            End If
                        Catch ex As Exception
                            Throw New Exception(String.Format("Problem converting '{0}' string to integer", value))
                        End Try
                End Select
            End Function

            ''' <summary>
            ''' convert value to a string
            ''' </summary>
            Public Overrides Function ToString() As String
                ' Renders the value according to its tag. Strings and references are returned as
                ' they are, Booleans as lowercase 'true' or 'false', and dates with DATE_FORMAT. A
                ' list is joined with commas, so a list of 'a' and 'b' gives 'a,b'. Binary and
                ' unknown tags throw.
                Select Case ValueType
                    Case FunctionEvaluator.AttributeTypeEnum.Binary
                        Throw New Exception("Unable to convert a binary value")
                    Case FunctionEvaluator.AttributeTypeEnum.String, FunctionEvaluator.AttributeTypeEnum.Reference
                        Return value
                    Case FunctionEvaluator.AttributeTypeEnum.Integer
                        Dim tmp As String = value
                        Return tmp.ToString
                    Case FunctionEvaluator.AttributeTypeEnum.Boolean
                        Return IIf(value, "true", "false")
                    Case FunctionEvaluator.AttributeTypeEnum.DateTime
                        Return CDate(value).ToString(DATE_FORMAT)
                    Case FunctionEvaluator.AttributeTypeEnum.List
                        ' In this class the List tag is only ever paired with a List(Of String)
                        ' value, which this cast relies on.
                        Dim list As IList(Of String) = value
                        Dim str As String = ""
                        For Each item As String In list
                            If str <> "" Then
                                str += ","
                            End If
                            str += item
                        Next
                        Return str
                    Case Else
                        Throw New Exception("Don't know what to do with a ValueType of " & ValueType)
                End Select
            End Function

            ''' <summary>
            ''' conver value to a boolean - -1=true, 0=false
            ''' </summary>
            Function toBoolean() As Boolean
                ' Any nonzero integer is true, so -1, 1 and the string '7' are true, while 0 and
                ' the empty string are false.
                Return toInteger() <> 0
            End Function
        End Class

#Region "FIM registry entries"
        Public Const FIM_SERVICE_REGISTRY_PATH As String = "System\\CurrentControlSet\\Services\\FIMService"
        ''' <summary>
        ''' Name of the SQL script kept in the project folder. generateUniqueString's error messages
        ''' point to it, and UpdateCreateUniqueStringFile writes the service account into it.
        ''' </summary>
        Private Const SQL_SCRIPT_FILE_NAME As String = "VELBERIO_FE_SQL_-for-unique-name-generation.txt"
        ''' <summary>
        ''' Placeholder inside that script, which UpdateCreateUniqueStringFile replaces with the
        ''' account read from the service's registry key.
        ''' </summary>
        Private Const FIM_SERVICE_ACCOUNT_NAME_IN_SQL_SCRIPT As String = "<FIMserviceAccountName>"
        ''' <summary>
        ''' the registry entry under which the FIM service informaiton is stored
        ''' </summary>
        Public Shared Function getFIMerviceRegistryEntry() As RegistryKey
            'HKLM\System\CurrentControlSet\Services\FIMService
            Return Registry.LocalMachine.OpenSubKey(FIM_SERVICE_REGISTRY_PATH, False)
        End Function
        ''' <summary>
        ''' get the account the FIM service runs under
        ''' </summary>
        Public Shared Function getFIMserviceAccountName() As String
            Dim key As RegistryKey = getFIMerviceRegistryEntry()
            ' Reads the 'objectName' value, which is the account the service is set to run as.
            ' OpenSubKey returns Nothing when the key is absent, so this call fails on a machine
            ' without the service.
            Return key.GetValue("objectName")
        End Function
        ''' <summary>
        ''' Getthe name of the database server that runs the FIMservice database
        ''' </summary>
        Public Shared Function getFIMserviceDatabaseServer() As String
            Dim key As RegistryKey = getFIMerviceRegistryEntry()
            ' The server and database names read from the same key feed the connection strings
            ' built in loadVariableNames and generateUniqueString.
            Return key.GetValue("DatabaseServer")
        End Function

        ''' <summary>
        ''' Get the name of the database that stores the FIMservice database
        ''' </summary>
        ''' <returns>Name of the databaase</returns>
        Public Shared Function getFIMserviceDatabaseName() As String
            Dim key As RegistryKey = getFIMerviceRegistryEntry()
            Return key.GetValue("DatabaseName")
        End Function
#End Region

        ''' <summary>
        ''' Is a variable a valid name
        ''' </summary>
        Public Function ValidName(ByVal name As String) As Boolean
            ' When the attribute list could not be loaded, every name passes. Parsing then does
            ' not reject unknown names.
            If mListOfVariables Is Nothing Then
                Return True
            End If

            ' loadVariableNames stores the keys lowercased, so the lookup lowercases too, which
            ' makes names case-insensitive.
            Return mListOfVariables.ContainsKey(name.ToLower)
        End Function

#Region "Extension functions"
        ''' <summary>
        ''' List of all typed functions extensions to load
        '''</summary>
        Private Shared mFunctionExtensions As Hashtable = Nothing
        ''' <summary>
        ''' Write time of the extension XML file when mFunctionExtensions was last filled. Both
        ''' fields are Shared, so one load serves all instances until the file's write time changes.
        ''' </summary>
        Private Shared mLastChangeDate As DateTime = Nothing

#End Region

#Region "OperatorsObj"
        ''' <summary>
        ''' List of the expected possible operators
        ''' </summary>
        ''' <remarks>
        ''' if this is changed take Exp1 etc should be checked!
        ''' </remarks>
        Public Const OPERATOR_LIST As String = "-&+*/^=<>!"
        ''' <summary>
        ''' OPERATOR_LIST above holds every character that can start an operator in GetSymbol or be
        ''' its second character in parseOperator. This marker is passed as the template of the
        ''' infix entries, and OperatorObject.isANOperator compares against it. That is how
        ''' parseName tells the word operators And, Or, Xor, AndAlso, OrElse and Mod apart from
        ''' function names.
        ''' </summary>
        Private Const IS_AN_OPERATOR_DESC As String = "is and operator"

        ''' <summary>
        ''' Instance table of built-ins, consulted by LookupOperator, LookupOperatorType and
        ''' getParameterName. Each entry gives a name, whether it is an infix operator or a
        ''' function, its OpTypes value and its argument count, where -1 means any number and Vars
        ''' then skips the count check. Each also has a description and a template. Descriptions
        ''' follow the layout 'summary#Params:#first#second', which getParameterName splits. Names
        ''' are matched case-insensitively and the first match wins.
        ''' </summary>
        Public OperatorArray() As OperatorObject = {New OperatorObject("And", SymbolTypes.Operator, OpTypes.opAnd, 0, "Bitwise and", IS_AN_OPERATOR_DESC), _
            New OperatorObject("AndAlso", SymbolTypes.Operator, OpTypes.opAndAlso, 0, "Logical and, if first term is false the second is not eveluated", IS_AN_OPERATOR_DESC), _
            New OperatorObject("Or", SymbolTypes.Operator, OpTypes.opOr, 0, "Bitwise or", IS_AN_OPERATOR_DESC), _
            New OperatorObject("OrElse", SymbolTypes.Operator, OpTypes.opOrElse, 0, "Logical or, if the first term is true the second is not evaluated", IS_AN_OPERATOR_DESC), _
            New OperatorObject("Xor", SymbolTypes.Operator, OpTypes.opXor, 0, "Bitwize excllusive or", IS_AN_OPERATOR_DESC), _
            New OperatorObject("Mod", SymbolTypes.Operator, OpTypes.opModulus, 0, "Returns the modulus - e.g. 10 mod 3 returns 1", IS_AN_OPERATOR_DESC), _
            New OperatorObject("^", SymbolTypes.Operator, OpTypes.opPower, 0, "Power operator", IS_AN_OPERATOR_DESC), _
            New OperatorObject("+", SymbolTypes.Operator, OpTypes.opAdd, 0, "Numeric   addition", IS_AN_OPERATOR_DESC), _
            New OperatorObject("&", SymbolTypes.Operator, OpTypes.opStrAdd, 0, "String concatination", IS_AN_OPERATOR_DESC), _
            New OperatorObject("-", SymbolTypes.Operator, OpTypes.opMinus, 0, "Numeric subtraction", IS_AN_OPERATOR_DESC), _
            New OperatorObject("*", SymbolTypes.Operator, OpTypes.opTimes, 0, "Numeric multiplication", IS_AN_OPERATOR_DESC), _
            New OperatorObject("/", SymbolTypes.Operator, OpTypes.opDivide, 0, "Numeric division", IS_AN_OPERATOR_DESC), _
            New OperatorObject("=", SymbolTypes.Operator, OpTypes.opEqual, 0, "Test for equality", IS_AN_OPERATOR_DESC), _
            New OperatorObject("<", SymbolTypes.Operator, OpTypes.opLessThan, 0, "Less than operator", IS_AN_OPERATOR_DESC), _
            New OperatorObject(">", SymbolTypes.Operator, OpTypes.opGreaterThan, 0, "Greater than operator", IS_AN_OPERATOR_DESC), _
            New OperatorObject("<=", SymbolTypes.Operator, OpTypes.opLessEqual, 0, "Less than or equal", IS_AN_OPERATOR_DESC), _
            New OperatorObject(">=", SymbolTypes.Operator, OpTypes.opGreaterEqual, 0, "Greater than or equal", IS_AN_OPERATOR_DESC), _
            New OperatorObject("<>", SymbolTypes.Operator, OpTypes.opNotEqual, 0, "Not equal", IS_AN_OPERATOR_DESC), _
            New OperatorObject("!=", SymbolTypes.Operator, OpTypes.opNotEqual, 0, "Not equal", IS_AN_OPERATOR_DESC), _
             New OperatorObject("Not", SymbolTypes.Function, OpTypes.opNot, 1, _
                    "Bitwise not, must be followed with '(' - e.g. Not(Abc=3)" & _
                    "#Params:" & _
                    "#Boolean expression", _
                    " Not(True = False) "), _
            New OperatorObject("Contains", SymbolTypes.Function, OpTypes.opContains, 2, _
                    "Returns true if the second string in contained in the first - e.g. Contains('First string to be searched','to be') returns True" & _
                    "#Params:" & _
                    "#String in which to search" & _
                    "#String to search for", _
                    " Contains('searched string','search') "), _
             New OperatorObject("Replace", SymbolTypes.Function, OpTypes.opReplace, 3, _
                    "Replaces all occurances of a string with another string. - e.g. Replace('abcdab','ab',xy') returns 'xycdxy" & _
                    "#Params:" & _
                    "#String in which to search" & _
                    "#String to search for" & _
                    "#Replacement string", _
                    " Replace('searched string','search','new string') "), _
            New OperatorObject("StartsWith", SymbolTypes.Function, OpTypes.opStartsWith, 2, _
                    "Returns true if the first string starts with the second - e.g. StartsWith('First string','Fir') returns True" & _
                    "#Params:" & _
                    "#String to be tested" & _
                    "#Test string", _
                    "StartWith('abc','ab')"), _
            New OperatorObject("EndsWith", SymbolTypes.Function, OpTypes.opEndsWith, 2, _
                    "Returns true if the first string ends with the second - e.g. EndWith('First string','ing') returns True" & _
                    "#Params:" & _
                    "#String to be tested" & _
                    "#Test string", _
                    "EndWith('First string','ing')"), _
             New OperatorObject("ReadData", SymbolTypes.Function, OpTypes.opReadData, 4, _
                    "Returns the value of an attribute from the portal." & _
                    "#Params:" & _
                    "#Object type name" & _
                    "#Name of attribute to search" & _
                    "#Value to be searched" & _
                    "#Name of attribute to return", _
                    "ReadData('mailServers','location','London','homeMdb')"), _
             New OperatorObject("CreatePassword", SymbolTypes.Function, OpTypes.opCreatePassword, 7, _
                    "Returns a randomally generated password." & _
                    "#Params:" & _
                    "#Perform a compexity test (True/False)" & _
                    "#Include lower case letters (True/False)" & _
                    "#Include uppercase letters (True/False)" & _
                    "#Include numbers (True/False)" & _
                    "#Include symbols (True/False)" & _
                    "#Extra characters to be included (string)" & _
                    "#Password length (number)", _
                    "CreatePassword(True, True, True, True, True, '', 8)"), _
             New OperatorObject("GenerateUniqueString", SymbolTypes.Function, OpTypes.opGenerateUniqueString, -1, _
                    String.Format("Returns a unique string. Assumes a database called {0} on the portal database server with a table called tblUniqueStringList containing 3 nvarchar columns called stringType, string and ID. The combination of these columns is the primary key for the table." & _
                    "#Params:" & _
                    "#ID of identity that owns the account, may be blank" & _
                    "#Type of string to be generated" & _
                    "#Variable number of parameters (min 1) with the base string list, {0} is used in the last parameters for a numeric substition (starting at 1 and a maximum of 999999) if the string is not unique).", _
                     "T4FIMdatabase"), _
                    "GenerateUniqueString(employeeID, 'samAccountName',left(LastName,5) & left(FirstName,1),left(LastName,5) & Initials & '{0}')"), _
             New OperatorObject("If", SymbolTypes.Function, OpTypes.opIf, 3, _
                    "Evaluates an expresion and returns one of two values depending on the true/false state of the expression - e.g. If(mv.employeeStatus='active',1,2) returns 1 if employeeStatus='active' otherwise 2" & _
                    "#Params:" & _
                    "#Expression to be tested (Boolean)" & _
                    "#String if expression is True" & _
                    "#String if expression is False", _
                    "If(1=1,true,false)"), _
             New OperatorObject("Substr", SymbolTypes.Function, OpTypes.opSubstr, 3, _
                    "Returns substring from the supplied string, if the length parameters specifies more characters than are available or a value of -1 is provided, then all characters to the end of string are provided - e.g. Substr('abcdef',2,3) returns 'cd'." & _
                    "#Params:" & _
                    "#String expression" & _
                    "#Zero based start position of string" & _
                    "#Number of characters to be returned", _
                    "subStr('abc',1,1)"), _
             New OperatorObject("Split", SymbolTypes.Function, OpTypes.opSplit, 3, _
                    "Returns substring from the supplied string by spliting it into substrings. If the there is no substring for the supplied index, an empty string is returned - e.g. Split('abcdef@x.con',0,'@') returns 'abcdef'." & _
                    "#Params:" & _
                    "#String expression" & _
                    "#Zero based index" & _
                    "#Delimiter string", _
                    "Split('abcXXdef',0,'XX')"), _
             New OperatorObject("Word", SymbolTypes.Function, OpTypes.opSplit, 3, _
                    "Returns substring from the supplied string by spliting it into substrings. If the there is no substring for the supplied index, an empty string is returned - e.g. Word('abcdef@x.con',0,'@') returns 'abcdef'." & _
                    "#Params:" & _
                    "#String expression" & _
                    "#Zero based index" & _
                    "#Delimiter string", _
                    "Word('abcXXdef',0,'XX')"), _
               New OperatorObject("Left", SymbolTypes.Function, OpTypes.opLeft, 2, _
                      "Left part of string" & _
                    "#Params:" & _
                    "#String expression" & _
                    "#Number of chracters", _
                    "left('abc',1)"), _
               New OperatorObject("Right", SymbolTypes.Function, OpTypes.opRight, 2, _
                      "Right part of string" & _
                    "#Params:" & _
                    "#String expression" & _
                    "#Number of chracters", _
                    "right('abc',1)"), _
               New OperatorObject("Len", SymbolTypes.Function, OpTypes.opLen, 1, _
                      "Length of string" & _
                    "#Params:" & _
                    "#String expression" & _
                    "#Number of chracters#", _
                    "len('abc')"), _
             New OperatorObject("GUID", SymbolTypes.Function, OpTypes.opGUID, 0, _
                    "Returns a randomally generated GUID as a string", _
                    "GUID()"), _
             New OperatorObject("Tolower", SymbolTypes.Function, OpTypes.opTolower, 1, _
                    "Converts letters in a string to lower case - e.g. Tolower('Abc123') returns 'abc123'" & _
                    "#Params:" & _
                    "#String to be converted to lower case", _
                    " Tolower('Abc123')"), _
             New OperatorObject("Toupper", SymbolTypes.Function, OpTypes.opToupper, 1, _
                    "Converts letters in a string to upper case - e.g. Toupper('Abc123') returns 'ABC123'" & _
                    "#Params:" & _
                    "#String to be converted to upper case", _
                    " Toupper('Abc123')"), _
             New OperatorObject("IsPresent", SymbolTypes.Function, OpTypes.opIsPresent, 1, _
                    "Returns true if an attribute has a value (is not null)" & _
                    "#Params:" & _
                    "#Variable from the target object", _
                    " IsPresent(FirstName)"), _
             New OperatorObject("Now", SymbolTypes.Function, OpTypes.opNow, 0, _
                    "Returns the current date and time as a DateTime field." & _
                    "#Params:", _
                    "Now()"), _
             New OperatorObject("FormatDate", SymbolTypes.Function, OpTypes.opFormatDate, 2, _
                    "Converts a date time to a string" & _
                    "#Params:" & _
                    "#Date time value" & _
                    "#Format to be used", _
                    "FormatDate(EmployeeEndDate,'yyyy-MM-dd hh:mm:ss')"), _
             New OperatorObject("AddToDate", SymbolTypes.Function, OpTypes.opAddToDate, 3, _
                    "Add a value to a date time field" & _
                    "#Params:" & _
                    "#Date time value" & _
                    "#Unit to be added (y,M,D h,m,s)" & _
                    "#Value to be added", _
                    "AddTODate(EmployeeEndDate,'M',-2)"), _
             New OperatorObject("ConvertFromFileTime", SymbolTypes.Function, OpTypes.opConvertFromFileTime, 1, _
                    "Convert a file time integer to a date object" & _
                    "#Params:" & _
                    "#File time integer", _
                    "ConvertFromFileTime(accountExpires)"), _
             New OperatorObject("ConvertToFileTime", SymbolTypes.Function, OpTypes.opConvertToFileTime, 1, _
                    "Convert a date to a file time integer" & _
                    "#Params:" & _
                    "#Date", _
                    "ConvertToFileTime(EmployeeLeaveDate)"), _
             New OperatorObject("ConvertToDate", SymbolTypes.Function, OpTypes.opConvertToDate, 2, _
                    "Convert a date string to a date object" & _
                    "#Params:" & _
                    "#Date string" & _
                    "#Date forat", _
                    "ConvertToDate('2009.06.12','yyyy.MM.dd')"), _
             New OperatorObject("ToInt", SymbolTypes.Function, OpTypes.opToInt, 1, _
                    "Converts a value to an integer" & _
                    "#Params:" & _
                    "#Value to be converted", _
                    "ToInt('123')"), _
             New OperatorObject("Asc", SymbolTypes.Function, OpTypes.opAsc, 1, _
                    "Returns the ASCII value for a single character" & _
                    "#Params:" & _
                    "#Character value", _
                    "Asc('a')"), _
             New OperatorObject("Chr", SymbolTypes.Function, OpTypes.opChr, 1, _
                    "Converts a value to a character string" & _
                    "#Params:" & _
                    "#ASCII value", _
                    "Chr(13)"), _
             New OperatorObject("ToString", SymbolTypes.Function, OpTypes.opToString, 1, _
                    "Converts a value to string" & _
                    "#Params:" & _
                    "#Value to be converted", _
                    "ToString(123)"), _
                    New OperatorObject("InList", SymbolTypes.Function, OpTypes.opInList, 3, _
                    "Tests for the presence of a value in a string", _
                    "InList(proxyAddressCollection,mailmtrue)"), _
             New OperatorObject("AppendValueToList", SymbolTypes.Function, OpTypes.opAppendValueToList, 2, _
                    "Converts a value to string" & _
                    "#Params:" & _
                    "#Value to be converted", _
                    "ToString(123)"), _
             New OperatorObject("RemoveValueFromList", SymbolTypes.Function, OpTypes.opRemoveValueFromList, 2, _
                    "Converts a value to string" & _
                    "#Params:" & _
                    "#Value to be converted", _
                    "ToString(123)"), _
            New OperatorObject("Trim", SymbolTypes.Function, OpTypes.opTrim, 1, _
                    "Removes leading and trailing spaces - e.g. Trim(' abc ') returns 'abc'" & _
                    "#Params:" & _
                    "#String to have spaces removed", _
                    "Trim(' abc ')"), _
             New OperatorObject("Error", SymbolTypes.Function, OpTypes.opError, 1, _
                    "Throws an Exception" & _
                    "#Params:" & _
                    "#String to be displayed in the error", _
                    " Error('employeeID missing')"), _
             New OperatorObject("RequestType", SymbolTypes.Function, OpTypes.opRequestType, 1, _
                    "Returns the request update type for an attribute - possiblue return values are add, modify, delete, none. None is returned if there is no update for the provided attribute name. Only single values attributes may be used" & _
                    "#Params:" & _
                    "#Attribute name", _
                    " If(RequestType('employeeID')='delete',Error('EmployeeID may not be deleted'),'')"), _
             New OperatorObject("RequestValue", SymbolTypes.Function, OpTypes.opRequestValue, 1, _
                    "Returns the request update value an attribute. If there is no update request for the attribute or it is a delete request, then and empty string is return" & _
                    "#Params:" & _
                    "#Name of the attribute", _
                    " If(RequestValue('country')<>'UK',Error('country must be UK for this type employee'),'')"), _
             New OperatorObject("LookupXML", SymbolTypes.Function, OpTypes.opLookupXML, 3, _
                    String.Format("Retrieves a value from an XML file using an XPATH filter" & _
                    "#Params:" & _
                    "#Name of the XML file (must be located in '{0}' folder" & _
                    "#Xpath expression to be used" & _
                    "#Xpath expression to be used if first returns nothing", "C:\FIMProject\"), _
                    " LookupXML('exchangeStores.xml','//VELBERIO/store[@loc=' & Location & ']','//VELBERIO/store[@loc=*]')")}

#End Region

#Region "Instance variables etc"
        ''' <summary>
        ''' Stores stings pulled from the XPAth expressions
        ''' </summary>
        ''' <remarks>
        ''' this target.xpathexpressoin object is used to retrieve block of xml from the attribute
        ''' </remarks>
        Dim mXpathVariables As Hashtable = Nothing

        ''' <summary>
        ''' Reference names of the form 'attribute/attribute' found while parsing. parseName adds
        ''' each key with a Nothing value. evaluateNow returns an empty string while a key's value
        ''' is still Nothing, and throws for non-string values.
        ''' </summary>
        Private mReferenceValues As SortedList(Of String, Object) = Nothing

        ''' <summary>
        ''' Dictionary of updates
        ''' </summary>
        Dim mRequestForModificationList As Hashtable = Nothing

#End Region

        ''' <summary>
        ''' The OperatorObject of the function or operator this node stands for, copied from the
        ''' Symbol. Extension calls depend on it for their name and their FunctionExtension.
        ''' </summary>
        Private mOperatorObj As OperatorObject
        Private _posn As Integer

        ''' <summary>
        ''' Tokenizer over the expression text. It keeps a 1-based cursor iNextChar, the character
        ''' under it in lastCharRead, and one symbol of pushback. GetSymbol dispatches on the first
        ''' character to the parse helpers, and each helper leaves the cursor on the first character
        ''' it did not use. parseName and parseXPATH also register names in the owning parser's
        ''' shared tables.
        ''' </summary>
        <Serializable()> Public Class InputStream

            ''' <summary>
            ''' Public so that expressionStr can replace the text. Replacing it after parsing does
            ''' not rebuild the tree.
            ''' </summary>
            Public strInputStream As String
            Private miNextChar As Integer

            ''' <summary>
            ''' Holds at most one pushed-back symbol. A second PutSymbol before the next GetSymbol
            ''' would replace the first.
            ''' </summary>
            Dim mOldSymbol As Symbol
            Private mParseExpression As VELBERIOParseExpressionClass
            Const QUOTE As String = """"

            Public Property iNextChar As Integer
                Get
                    Return miNextChar
                End Get
                Set(ByVal value As Integer)
                    miNextChar = value
                End Set
            End Property

            Public Sub New(ByVal pParseExpression As VELBERIOParseExpressionClass, ByVal strInput As String)
                strInputStream = strInput
                ' Starts at 1 because the text is read with Mid, which counts characters from 1.
                iNextChar = 1
                mOldSymbol = Nothing
                mParseExpression = pParseExpression
            End Sub

            ''' <summary>
            ''' Set by GetSymbol and parseName for the symbol being read. The outer class exposes
            ''' them to callers after a failure.
            ''' </summary>
            Dim _errorSymbolStart As Integer
            Dim _errorSymbolLength As Integer

            ReadOnly Property errorSymbolLength As Integer
                Get
                    Return _errorSymbolLength
                End Get
            End Property

            ReadOnly Property errorSymbolStart As Integer
                Get
                    Return _errorSymbolStart
                End Get
            End Property

#Region "Variable parsing"
            ''' <summary>
            ''' lookup operator details from the operator type
            ''' </summary>
            Friend Function LookupOperatorType(ByVal opType As OpTypes) As OperatorObject
                ' Linear scan that returns the first entry with the given type, or Nothing. For
                ' types with two entries, such as opNotEqual, the one earlier in OperatorArray is
                ' returned. opFunctionExtension has no entry there, so it gives Nothing.
                Dim Found As Boolean
                Dim i As Integer
                Dim returnValue As OperatorObject = Nothing
                i = 0
                Do While Found = False And i < mParseExpression.OperatorArray.Length
                    Found = mParseExpression.OperatorArray(i).OpType = opType
                    If Found Then
                        returnValue = mParseExpression.OperatorArray(i)
                    Else
                        i = i + 1
                    End If
                Loop
                Return returnValue
            End Function

            Sub skipWhightSpaces()

                ' Only spaces, carriage returns and line feeds are skipped, so a tab reaches
                ' GetSymbol's dispatch and is reported as an unknown symbol start character. The
                ' loop depends on lastCharRead already holding the current character, which
                ' GetSymbol sets just before calling it.
                While Me.notEndOfInputStream AndAlso (lastCharRead = " " OrElse Asc(lastCharRead) = 13 OrElse Asc(lastCharRead) = 10)
                    iNextChar = iNextChar + 1
                    lastCharRead = getCurrentChar()
                End While
            End Sub

            ''' <summary>
            ''' returns a string containing the section of the expression read up to and including the error
            ''' </summary>
            Function charactersReadSoFar() As String
                Try
                    ' iNextChar points at the next unread character, so the first iNextChar - 1
                    ' characters are the consumed ones. For 'a+b' with the cursor at 3, this gives
                    ' 'a+'. If the cursor has run past the end, Substring throws and the whole
                    ' text is returned.
                    Return strInputStream.Substring(0, Me.iNextChar - 1)
                Catch ex As Exception
                    Return strInputStream
                End Try
            End Function

            ''' <summary>
            ''' Get the current character
            ''' </summary>
            Private Function getCurrentChar() As String
                ' Mid returns an empty string past the end, so lastCharRead becomes '' there. This
                ' is why the read loops also test notEndOfInputStream.
                Return Mid(strInputStream, iNextChar, 1)
            End Function

            ''' <summary>
            ''' At the end of the input stream?
            ''' </summary>
            Private Function endOfInputStream() As Boolean
                Return Not notEndOfInputStream()
            End Function

            ''' <summary>
            ''' not at the end of the stream
            ''' </summary>
            Private Function notEndOfInputStream() As Boolean
                ' The stream has ended once the cursor passes the last character. An empty text is
                ' at its end at once, so GetSymbol returns EndOfString.
                Return (iNextChar <= Len(strInputStream))
            End Function

            Dim lastCharRead As String

            ''' <summary>
            ''' parse an operator - <, <=, etc.
            ''' </summary>
            Function parseOperator() As Symbol
                ' Reads a one- or two-character operator starting at lastCharRead. If the next
                ' character is also in OPERATOR_LIST the two are joined, so '<=' becomes
                ' opLessEqual and '!=' becomes opNotEqual. The join happens before any table
                ' check, so 'a=-1' looks up '=-' and throws 'Illegal operator'. Writing 'a=(-1)'
                ' keeps the two apart.
                Dim operatorTemp As String = lastCharRead
                Dim sym As New Symbol() ' return object
                If InStr(VELBERIOParseExpressionClass.OPERATOR_LIST, Mid(strInputStream, iNextChar + 1, 1)) <> 0 Then
                    iNextChar = iNextChar + 1
                    operatorTemp = operatorTemp + getCurrentChar()
                End If
                Dim opTypeObj As OperatorObject = mParseExpression.LookupOperator(operatorTemp)
                If opTypeObj Is Nothing Then
                    Throw New Exception(String.Format("Illegal operator: {0}", operatorTemp))
                End If
                sym.SymbolType = SymbolTypes.Operator
                sym.opType = opTypeObj.OpType
                ' For operators, FunctionName receives the template, which for these entries is
                ' the IS_AN_OPERATOR_DESC marker.
                sym.FunctionName = opTypeObj.template

                sym.operatorObj = opTypeObj

                iNextChar = iNextChar + 1
                ' The symbol text runs from the start GetSymbol recorded up to the new cursor, for
                ' example '<=' or '+'. Its length becomes errorSymbolLength.
                sym.SymbolValue = Mid(strInputStream, _errorSymbolStart, iNextChar - _errorSymbolStart)
                Return sym

            End Function

            ''' <summary>
            ''' Reads a bracketed XPath term such as [a[b]='x'] into one symbol, outer brackets
            ''' included. Nested brackets are counted so the term ends at the matching ']', and
            ''' brackets inside single quotes are ignored. The text is stored in the shared xpath
            ''' table with itself as the value. Until the caller replaces that entry, evaluateNow
            ''' yields the bracketed text.
            ''' </summary>
            Function parseXPATH() As Symbol
                Dim sym As New Symbol() ' return object
                Dim xpathExpression As String = "["
                Dim bracketDepth As Integer = 1
                Dim insideQuotes As Boolean = False
                Do
                    iNextChar = iNextChar + 1
                    ' The cursor moves before the depth test. After the closing ']', the loop
                    ' therefore leaves the cursor one past it, ready for the next symbol.
                    If endOfInputStream() OrElse bracketDepth = 0 Then Exit Do
                    lastCharRead = Me.getCurrentChar
                    xpathExpression = xpathExpression + lastCharRead

                    If insideQuotes Then
                        If lastCharRead = "'" Then
                            insideQuotes = False
                        End If
                    Else
                        If lastCharRead = "'" Then
                            insideQuotes = True
                        ElseIf lastCharRead = "]" Then
                            bracketDepth = bracketDepth - 1
                        ElseIf lastCharRead = "[" Then
                            bracketDepth = bracketDepth + 1
                        End If
                    End If
                Loop

                ' Running out of text with brackets still open, as in '[a[b]', ends here.
                If bracketDepth <> 0 Then
                    Throw New System.Exception(String.Format("Xpath expession has missing ']'. Exp='{0}'.", xpathExpression))
                End If

                sym.SymbolType = SymbolTypes.XPathExpression
                sym.SymbolValue = xpathExpression

                ' The same text met twice, for instance '[x]' used in two places, is stored once.
                If Not mParseExpression.mXpathVariables.Contains(xpathExpression) Then
                    mParseExpression.mXpathVariables.Add(xpathExpression, xpathExpression)
                End If

                Return sym
            End Function

            ''' <summary>
            ''' Reads a decimal or hexadecimal constant. A '0x' or '0X' prefix switches to hex, and
            ''' the digits are converted at once, so '0x1F' is stored as the text '31'. Otherwise
            ''' decimal digits are collected as text. There is no sign, decimal point or exponent:
            ''' '3.5' stops at '.', which GetSymbol then rejects as an unknown symbol start.
            ''' </summary>
            Function parseNumber() As Symbol
                Dim Symbol As New Symbol()
                Symbol.SymbolType = SymbolTypes.ConstantNumber
                Dim found As Boolean = False

                ' Substring takes a 0-based index, so Substring(iNextChar) starts at the character
                ' after the current '0'.
                If lastCharRead = "0" AndAlso Me.strInputStream.Substring(Me.iNextChar).ToLower.StartsWith("x") Then
                    Dim hexInt64 As String = ""
                    Me.iNextChar = Me.iNextChar + 2
                    lastCharRead = Me.getCurrentChar

                    While Me.notEndOfInputStream And InStr(HEX_CHARACTER_LIST, lastCharRead.ToLower) <> 0
                        hexInt64 += lastCharRead
                        Me.iNextChar = Me.iNextChar + 1
                        lastCharRead = Me.getCurrentChar
                    End While

                    ' evaluateNow later turns the symbol text into a 32-bit Integer, so hex values
                    ' outside that range are read here but fail when evaluated.
                    Dim valueInt64 As Int64 = Convert.ToInt64(hexInt64, 16)
                    Symbol.SymbolValue = valueInt64
                    found = True
                End If

                If Not found Then
                    While Me.notEndOfInputStream And (InStr(DIGIT_LIST, lastCharRead) <> 0)
                        Symbol.SymbolValue = Symbol.SymbolValue + lastCharRead
                        Me.iNextChar = Me.iNextChar + 1
                        lastCharRead = Me.getCurrentChar
                    End While
                End If

                Return Symbol
            End Function

            ''' <summary>
            ''' get symbol from the input stream
            ''' </summary>
            Function GetSymbol() As Symbol
                ' Returns the pushed-back symbol if there is one. Otherwise it skips white space,
                ' records the symbol start and dispatches on the first character. Operators are
                ' tested before names, so a leading '/' means division, while a '/' inside a name
                ' is kept by parseName. That makes 'a/b' one reference name and 'a / b' a
                ' division. '(' and '{' both open a bracket, and ')' and '}' both close one, with
                ' no pairing check.
                Dim s As Symbol
                If mOldSymbol IsNot Nothing Then
                    s = mOldSymbol
                    mOldSymbol = Nothing
                Else
                    s = New Symbol()
                    lastCharRead = getCurrentChar()
                    skipWhightSpaces()

                    _errorSymbolStart = iNextChar

                    If endOfInputStream() Then
                        s.SymbolType = SymbolTypes.EndOfString
                        Return s
                    End If
                    If (InStr(VELBERIOParseExpressionClass.OPERATOR_LIST, lastCharRead) <> 0) Then
                        s = parseOperator()
                        Return s
                    End If
                    If InStr(VARIABLE_CHARACTER_LIST & VARIABLE_ESCAPE_CHARACTER, lastCharRead.ToLower) <> 0 Then
                        s = parseName()
                    ElseIf lastCharRead = "[" Then
                        s = parseXPATH()
                    ElseIf InStr(DIGIT_LIST, lastCharRead) <> 0 Then
                        s = parseNumber()
                    ElseIf (lastCharRead = "'") OrElse (lastCharRead = QUOTE) Then
                        s = parseStringConst(lastCharRead)
                    ElseIf InStr(LEFT_PARENTH, lastCharRead) <> 0 Then
                        s.SymbolType = SymbolTypes.LeftParenth
                        iNextChar = iNextChar + 1
                    ElseIf InStr(RIGHT_PARENTH, lastCharRead) <> 0 Then
                        s.SymbolType = SymbolTypes.RightParenth
                        iNextChar = iNextChar + 1
                    ElseIf lastCharRead = "," Then
                        s.SymbolType = SymbolTypes.Comma
                        iNextChar = iNextChar + 1
                    Else
                        Throw New Exception(String.Format("Unknown symbol start character '{0}' - '{1}'", lastCharRead, Asc(lastCharRead)))
                    End If
                End If

                If s.SymbolValue Is Nothing Then
                    _errorSymbolLength = 0
                Else
                    _errorSymbolLength = s.SymbolValue.Length
                End If

                Return s
            End Function

            ''' <summary>
            ''' Reads a string constant up to the next quote of the same kind, so a double-quoted
            ''' string may contain single quotes and the other way round. There is no escape for the
            ''' closing quote. If the text ends first, the rest becomes the value without an error,
            ''' so 'abc yields abc.
            ''' </summary>
            Function parseStringConst(ByVal endChar As String) As Symbol
                Dim sym As New Symbol()
                sym.SymbolType = SymbolTypes.ConstantString
                sym.SymbolValue = ""
                iNextChar = iNextChar + 1
                lastCharRead = Me.getCurrentChar
                Do While notEndOfInputStream() And lastCharRead <> endChar
                    sym.SymbolValue = sym.SymbolValue + lastCharRead
                    iNextChar = iNextChar + 1
                    lastCharRead = Me.getCurrentChar()
                Loop
                If notEndOfInputStream() Then
                    ' The closing quote is stepped over only when it was found.
                    iNextChar = iNextChar + 1 'skip over closing quote
                End If
                Return sym
            End Function

            ''' <summary>
            ''' Characters after the first may be letters, digits, '_', '/' and '.', compared in
            ''' lower case, so 'Attr2' and 'a.b' each read as a single name.
            ''' </summary>
            Private Function isValidNameChar(ByVal ch As String) As Boolean
                Dim allLetters As String = VARIABLE_CHARACTERS_OTHERS & DIGIT_LIST
                Return InStr(allLetters, ch.ToLower) <> 0
            End Function

            ''' <summary>
            ''' Reads a name and decides what it denotes. A leading '$' is dropped and is not part
            ''' of the name. Spaces after the name are skipped, so 'Left (' is still a call. A name
            ''' followed by '(' must be a built-in or extension function, though word operators fall
            ''' through to the checks below. Without '(', the name becomes a word operator, true or
            ''' false, a reference 'x/y' whose two parts must both be valid names, or a variable
            ''' that ValidName accepts.
            ''' </summary>
            Function parseName() As Symbol
                Dim functionSymbol As OperatorObject
                Dim Symbol As New Symbol ' return object
                If lastCharRead.ToLower = VARIABLE_ESCAPE_CHARACTER Then
                    iNextChar = iNextChar + 1
                    lastCharRead = getCurrentChar()
                End If
                While notEndOfInputStream() And isValidNameChar(lastCharRead)
                    Symbol.SymbolValue = Symbol.SymbolValue + lastCharRead
                    iNextChar = iNextChar + 1
                    lastCharRead = getCurrentChar()
                End While
                While lastCharRead = " " And notEndOfInputStream()
                    iNextChar = iNextChar + 1
                    lastCharRead = getCurrentChar()
                End While
                If lastCharRead = "(" Then
                    functionSymbol = mParseExpression.LookupOperator(Symbol.SymbolValue)
                    If (functionSymbol IsNot Nothing) AndAlso (functionSymbol.symbolType = SymbolTypes.Operator) Then
                        'Do nothing - allowed to use operator as name
                    ElseIf (functionSymbol Is Nothing) OrElse (functionSymbol.symbolType <> SymbolTypes.Function) Then
                        ' A name followed by '(' that is neither in OperatorArray nor in the
                        ' extension table stops here. For example, 'Lenght(x)' reports 'Unknown
                        ' function: Lenght'.
                        Throw New Exception("Unknown function: " & Symbol.SymbolValue)
                    Else
                        ' The name stays in SymbolValue. Vars copies it to NodeValue, which
                        ' LookupOperator uses to find extension functions.
                        Symbol.SymbolType = SymbolTypes.Function
                        Symbol.opType = functionSymbol.OpType
                        Symbol.operatorObj = functionSymbol
                        Return Symbol
                    End If
                End If

                functionSymbol = mParseExpression.LookupOperator(Symbol.SymbolValue)
                Dim tmp As String
                If functionSymbol Is Nothing Then
                    tmp = Symbol.SymbolValue.ToLower
                    If tmp = "true" OrElse tmp = "false" Then
                        Symbol.SymbolType = SymbolTypes.ConstantBoolean
                    ElseIf Symbol.SymbolValue.Contains("/") Then
                        Dim sections As String() = Symbol.SymbolValue.Split("/")
                        ' Exactly one '/' is allowed: 'a/b/c' splits into three parts and is
                        ' rejected.
                        If sections.Length <> 2 Then
                            Me._errorSymbolLength = Symbol.SymbolValue.Length
                            Throw New Exception("Attribute via a reference must be of the format referenceAttribute/attributeName: " & Symbol.SymbolValue)
                        End If

                        If mParseExpression.ValidName(sections(0)) Then
                            If mParseExpression.ValidName(sections(1)) Then
                                Symbol.SymbolType = SymbolTypes.Reference
                                ' The reference is registered once, with no value. Until a value
                                ' is stored under this key, evaluateNow returns an empty string
                                ' for it.
                                If Not mParseExpression.mReferenceValues.ContainsKey(Symbol.SymbolValue) Then
                                    mParseExpression.mReferenceValues.Add(Symbol.SymbolValue, Nothing)
                                End If
                            Else
                                Throw New Exception("Unknown variable: " & sections(1) & " in " & Symbol.SymbolValue)
                            End If
                        Else
                            Throw New Exception("Unknown variable: " & sections(0) & " in " & Symbol.SymbolValue)
                        End If
                    Else
                        If mParseExpression.ValidName(Symbol.SymbolValue.ToLower) Then
                            Symbol.SymbolType = SymbolTypes.Variable
                        Else
                            Me._errorSymbolLength = Symbol.SymbolValue.Length
                            Throw New Exception("Unknown variable: " & Symbol.SymbolValue)
                        End If
                    End If
                Else
                    ' Word operators such as 'Mod' become operator symbols. Other table names
                    ' written without brackets are checked as variable names.
                    If functionSymbol.isANOperator Then
                        Symbol.SymbolType = SymbolTypes.Operator
                        Symbol.opType = functionSymbol.OpType
                    Else
                        If mParseExpression.ValidName(Symbol.SymbolValue.ToLower) Then
                            Symbol.SymbolType = SymbolTypes.Variable
                        Else
                            Me._errorSymbolLength = Symbol.SymbolValue.Length
                            Throw New Exception("Unknown variable: " & Symbol.SymbolValue)
                        End If
                    End If
                End If
                Return Symbol
            End Function

            ''' <summary>
            ''' Characters that may start a name. '/' is listed here, but GetSymbol tests operators
            ''' first, so a name can only start with '/' after the '$' prefix.
            ''' </summary>
            Const VARIABLE_CHARACTER_LIST As String = "abcdefghijklmnopqrstuvwxyz_/"
            Const VARIABLE_ESCAPE_CHARACTER As String = "$"
            Const VARIABLE_CHARACTERS_OTHERS As String = "abcdefghijklmnopqrstuvwxyz_/."
            Const DIGIT_LIST As String = "0123456789"
            Const HEX_CHARACTER_LIST As String = "0123456789abcdef"

            Const LEFT_PARENTH As String = "({"
            Const RIGHT_PARENTH As String = ")}"


            ''' <summary>
            ''' Single-slot pushback. Every Exp level uses it to hand the symbol that ended its loop
            ''' back to the caller.
            ''' </summary>
            Public Sub PutSymbol(ByVal sym As Symbol)
                mOldSymbol = sym
            End Sub

#End Region


        End Class

        ''' <summary>
        ''' A generator for random complex passwords
        '''</summary>
        Public Class passwordGenerator

            ''' <summary>
            ''' Builds 'a' through 'z' from character codes. lettersUpper and numbers do the same
            ''' for 'A' to 'Z' and '0' to '9'.
            ''' </summary>
            Private Shared Function lettersLower() As String
                Dim alphaBet As String = ""
                For i As Integer = 0 To 25
                    alphaBet = alphaBet & Chr(Asc("a") + i)
                Next
                Return alphaBet
            End Function
            Private Shared Function lettersUpper() As String
                Dim alphaBet As String = ""
                For i As Integer = 0 To 25
                    alphaBet = alphaBet & Chr(Asc("A") + i)
                Next
                Return alphaBet
            End Function
            Private Shared Function numbers() As String
                Dim alphaBet As String = ""
                For i As Integer = 0 To 9
                    alphaBet = alphaBet & Chr(Asc("0") + i)
                Next
                Return alphaBet
            End Function
            ''' <summary>
            ''' Fixed symbol set. complexEnough checks passwords against this same string, so
            ''' changing it changes both generation and the symbol test.
            ''' </summary>
            Private Shared Function symbols() As String
                Return "!$%&*-_+=:@;'<>?/.,"
            End Function
            Private Const defaultSize As Integer = 14
            ''' <summary>
            ''' randomly generates a complex password
            ''' </summary>
            ''' <param name="alphabet">the set of characters to use in creating the password</param>
            ''' <param name="passwordLength">length of password</param>
            Public Shared Function generate(ByVal alphabet As String, Optional ByVal passwordLength As Integer = defaultSize) As String
                ' Picks each character from a fresh random key of DESCryptoServiceProvider. Every
                ' key supplies 8 bytes, one per character, and a new key is made every 8
                ' characters. Each byte is reduced modulo the alphabet length: with 62 characters,
                ' a byte of 200 picks index 200 mod 62 = 14, the 15th character. A length of 0 or
                ' less returns an empty string.
                If alphabet = "" Then
                    Throw New Exception("No alphabet from which to create a password")
                End If

                Dim chars As String = ""
                Dim sma As SymmetricAlgorithm = New DESCryptoServiceProvider()
                ' Starting at 8 forces a key to be generated for the first character.
                Dim count As Integer = 8
                Dim alphabetLength As Integer = alphabet.Length
                For i As Integer = 1 To passwordLength
                    If count = 8 Then
                        sma.GenerateKey()
                        count = 0
                    End If
                    Dim b As Byte = sma.Key(count) Mod alphabetLength
                    chars = chars + alphabet.Substring(b, 1)
                    count = count + 1
                Next
                Return chars
            End Function

            Private Shared Function charactersPresent(ByVal password As String, ByVal symbols As String) As Boolean
                For Each ch As Char In password
                    If symbols.IndexOf(ch) >= 0 Then
                        Return True
                    End If
                Next
                Return False
            End Function
            ''' <summary>
            ''' Each requested class must appear at least once. When extra characters were given, at
            ''' least one of them must appear too. For example, a password with only lowercase
            ''' letters and digits fails when symbols were also requested. The checks stop at the
            ''' first failure.
            ''' </summary>
            Private Shared Function complexEnough(ByVal password As String, ByVal includeLowerLetters As Boolean, ByVal includeUpperLetters As Boolean, ByVal includeNumbers As Boolean, ByVal includeSymbols As Boolean, ByVal includeTheseCharacters As String) As Boolean
                Dim returnVal As Boolean = True
                If returnVal AndAlso includeLowerLetters Then
                    returnVal = charactersPresent(password, lettersLower)
                End If
                If returnVal AndAlso includeUpperLetters Then
                    returnVal = charactersPresent(password, lettersUpper)
                End If
                If returnVal AndAlso includeNumbers Then
                    returnVal = charactersPresent(password, numbers)
                End If
                If returnVal AndAlso includeSymbols Then
                    returnVal = charactersPresent(password, symbols)
                End If
                If returnVal AndAlso (includeTheseCharacters <> "") Then
                    returnVal = charactersPresent(password, includeTheseCharacters)
                End If
                Return returnVal
            End Function

            ''' <summary>
            ''' randomly generates 
            ''' </summary>
            ''' <param name="checkComplexity">if true then password is complex enough to have an uppercase, lower case, numeric and  sybol</param>
            Public Shared Function generate(ByVal checkComplexity As Boolean, _
                    ByVal includeLowerLetters As Boolean, _
                    ByVal includeUpperLetters As Boolean, _
                    ByVal includeNumbers As Boolean, _
                    ByVal includeSymbols As Boolean, _
                    Optional ByVal includeTheseCharacters As String = "", _
                    Optional ByVal passwordLength As Integer = defaultSize) As String
                ' Joins the requested character sets into one alphabet and counts how many sets
                ' were chosen. With the complexity check, each chosen set needs at least one
                ' place, so five sets with a length of 4 are refused up front. Passwords are then
                ' drawn until one passes complexEnough; without the check, the first draw is
                ' returned. Choosing no set leaves the alphabet empty, and the inner generate
                ' throws.
                Dim Alphabet As String = String.Empty
                Dim passwordCriteria As Integer = 0
                If includeLowerLetters Then
                    Alphabet = lettersLower()
                    passwordCriteria = passwordCriteria + 1
                End If
                If includeUpperLetters Then
                    Alphabet = Alphabet & lettersUpper()
                    passwordCriteria = passwordCriteria + 1
                End If
                If includeNumbers Then
                    Alphabet = Alphabet & numbers()
                    passwordCriteria = passwordCriteria + 1
                End If
                If includeSymbols Then
                    Alphabet = Alphabet & VELBERIOParseExpressionClass.passwordGenerator.symbols()
                    passwordCriteria = passwordCriteria + 1
                End If
                If (includeTheseCharacters <> "") Then
                    Alphabet = Alphabet + includeTheseCharacters
                    passwordCriteria = passwordCriteria + 1
                End If

                'first check there are enough characters in the list.
                'if not then an error will otherwise drop out later
                If checkComplexity Then
                    If passwordCriteria > passwordLength Then
                        Throw New Exception("It is impossible to generate a complex tested password of this length. Increase the password length, remove the complexity requirement or remove some of the included alphabets")
                    End If
                End If

                Dim returnPassword As String

                ' There is no attempt limit. Each draw is independent, so the loop ends once a
                ' draw contains every required set.
                Do
                    returnPassword = generate(Alphabet, passwordLength)
                    If Not checkComplexity Then
                        Exit Do
                    End If
                    If complexEnough(returnPassword, includeLowerLetters, includeUpperLetters, includeNumbers, includeSymbols, includeTheseCharacters) Then
                        Exit Do
                    End If
                Loop
                Return returnPassword
            End Function

        End Class

        ''' <summary>
        ''' Describes one operator or function: its name, how it is displayed, its OpTypes value,
        ''' its argument count, a description and a template. Extension functions also carry, in
        ''' FunctionExtension, the object that executes them.
        ''' </summary>
        <Serializable()> Public Class OperatorObject
            Public Name As String
            Public displayName As String
            Public OpType As OpTypes
            Public symbolType As SymbolTypes
            Public Parameters As Integer 'number of parameters the function has - if -1 then it can handle a variable number of parameters
            Public description As String
            Public template As String
            ''' <summary>
            ''' True only for entries built with IS_AN_OPERATOR_DESC as their template. Entries
            ''' given no template get their displayName instead, so they are not operators.
            ''' </summary>
            Public ReadOnly Property isANOperator As Boolean
                Get
                    Return template = IS_AN_OPERATOR_DESC
                End Get
            End Property

            Public Sub New(ByVal pname As String, _
                    ByVal pSymbolType As SymbolTypes, _
                    ByVal pOpType As OpTypes, _
                    ByVal pParameters As Integer, _
                    ByVal pDescription As String, _
                    ByVal pTemplate As String)
                Name = pname
                OpType = pOpType
                symbolType = pSymbolType
                Parameters = pParameters
                description = pDescription
                ' Names starting with a letter are padded with spaces, so 'And' shows as ' And '
                ' while '+' stays '+'. The padded form also appears in Vars' wrong-argument-count
                ' message.
                If Name.Substring(0, 1).ToLower >= "a" And Name.Substring(0, 1).ToLower <= "z" Then
                    displayName = " " + Name + " "
                Else
                    displayName = Name
                End If
                ' An empty template, which is what extension functions are given, falls back to
                ' displayName.
                If pTemplate = "" Then
                    template = displayName
                Else
                    template = pTemplate
                End If
            End Sub

            Public FunctionExtension As IT4FIMFunctionExtension
        End Class

        ''' <summary>
        ''' One token from InputStream: its kind and its source text or constant value. Operators
        ''' and functions also carry their OpTypes value and table entry, and FunctionName holds the
        ''' template for operators.
        ''' </summary>
        <Serializable()> Public Class Symbol
            Public SymbolType As SymbolTypes
            Public SymbolValue As String
            Public opType As OpTypes
            Public FunctionName As String
            Public operatorObj As OperatorObject
        End Class
#Region "Instance variables"


        ''' <summary>
        ''' Taken from the token that made this node. For leaves, _strNodeValue holds the constant
        ''' or name text; for calls, it holds the function name.
        ''' </summary>
        Private _nodeType As SymbolTypes
        Private _strNodeValue As String
        Private _opType As OpTypes
        ''' <summary>
        ''' Binary operators set both branches. Unary minus and Not set only the right branch, and
        ''' eval_Operator recognises unary minus by a Nothing left value.
        ''' </summary>
        Private _left As VELBERIOParseExpressionClass
        Private _right As VELBERIOParseExpressionClass
        Private _paramList As Collection 'collection of parameters - collection of ParamList objects - used for functions
#End Region

        ''' <summary>
        ''' May be Nothing. log then does nothing, and extensions are initialised without a logger.
        ''' </summary>
        Private mWorkflowPart As WorkflowPart
        Private mInputStream As InputStream


#Region "Properties"
        ''' <summary>
        ''' Resource whose properties getVariable and eval_IsPresent read. It may be Nothing, in
        ''' which case any variable without a pending update reads as missing.
        ''' </summary>
        Private mTarget As ResourceType

        Public Property nodeType As SymbolTypes
            Get
                Return _nodeType
            End Get
            Set(ByVal value As SymbolTypes)
                _nodeType = value
            End Set
        End Property

        Public Property NodeValue As String
            Get
                Return _strNodeValue
            End Get
            Set(ByVal value As String)
                _strNodeValue = value
            End Set
        End Property

        Public Property operatorType As OpTypes
            Get
                Return _opType
            End Get
            Set(ByVal value As OpTypes)
                _opType = value
            End Set
        End Property

        Public Property OperatorObj As OperatorObject
            Get
                Return mOperatorObj
            End Get
            Set(ByVal value As OperatorObject)
                mOperatorObj = value
            End Set
        End Property

        Public Property leftBranch As VELBERIOParseExpressionClass
            Get
                Return _left
            End Get
            Set(ByVal value As VELBERIOParseExpressionClass)
                _left = value
            End Set
        End Property

        Public Property rightBranch As VELBERIOParseExpressionClass
            Get
                Return _right
            End Get
            Set(ByVal value As VELBERIOParseExpressionClass)
                _right = value
            End Set
        End Property

        Public Property paramList As Collection
            Get
                Return _paramList
            End Get
            Set(ByVal value As Collection)
                _paramList = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Stores the shared context handed down to every node. The two Hashtables and the
        ''' SortedList are kept as references, so entries added through any node during parsing are
        ''' seen by the whole tree and by the caller that passed them in. Extensions are reloaded
        ''' only when their file exists and its write time differs from the last load. If the file
        ''' is absent, the earlier shared table stays in use.
        ''' </summary>
        Sub New(ByVal workflow As WorkflowPart, _
                    ByVal target As ResourceType, _
                    ByVal requestForModificationList As Hashtable, _
                    ByRef xpathVariables As Hashtable, _
                    ByRef references As SortedList(Of String, Object))

            mRequestForModificationList = requestForModificationList
            mXpathVariables = xpathVariables
            mReferenceValues = references
            mTarget = target
            mWorkflowPart = workflow

            Dim path As String = "C:\FIMProject\" & FUNCTION_EXTENSIONS_FILE_NAME

            If File.Exists(path) Then
                Dim ChangeDate As DateTime = File.GetLastWriteTime(path)
                If mFunctionExtensions Is Nothing OrElse ChangeDate <> mLastChangeDate Then
                    mFunctionExtensions = New Hashtable
                    mLastChangeDate = ChangeDate
                    loadFunctionExtensions()
                End If
            End If

            ' Runs for every node, including each one made by
            ' createNewVELBERIOParseExpressionClass, because the name list belongs to each
            ' instance.
            loadVariableNames()
        End Sub

        ''' <summary>
        ''' create new parse object
        ''' </summary>
        Private Function createNewVELBERIOParseExpressionClass() As VELBERIOParseExpressionClass
            ' Child nodes receive the same workflow, target and tables, so every node of one tree
            ' reads from and records into the same data.
            Return New VELBERIOParseExpressionClass(mWorkflowPart, mTarget, mRequestForModificationList, mXpathVariables, mReferenceValues)
        End Function

#Region "Inialise namespace and case statment functions"

        ''' <summary>
        ''' load all variable names and types
        ''' </summary>
        Private Sub loadVariableNames()
            ' Skips the query once this instance already has names or has already failed.
            If mUnableToReadNames OrElse mListOfVariables IsNot Nothing Then
                Return
            End If
            Dim db As SqlConnection = Nothing
            Dim reader As SqlDataReader = Nothing
            Try
                Dim databaseName As String = getFIMserviceDatabaseName()
                Dim databaseServer As String = getFIMserviceDatabaseServer()
                ' Connects to the service's own database with the process's Windows credentials,
                ' using the server and database named in the service's registry key.
                Dim str As String = String.Format("Initial Catalog={0}; Data Source={1}; Integrated Security=SSPI;", _
                    databaseName, _
                    databaseServer)
                db = New SqlConnection(str)
                db.Open()

                ' NOLOCK reads without waiting on locks held by other sessions.
                Const SQLstring As String = "SELECT Name,DataType FROM [FIMService].[fim].[AttributeInternal] WITH (NOLOCK)"
                Dim com1 As New SqlCommand(SQLstring, db)

                reader = com1.ExecuteReader
                Dim values(1) As Object
                Dim name As String
                Dim types As String
                Dim typeEnum As AttributeTypeEnum
                ' Each row gives a name and the name of its data type. Names are lowercased so
                ' that ValidName can match case-insensitively. A name that repeats after
                ' lowercasing makes Add throw; the Catch then sets the failure flag but keeps the
                ' names read so far.
                Do While reader.Read
                    reader.GetValues(values)
                    name = values(0)
                    name = name.ToLower
                    types = values(1)
                    Select Case types
                        Case "Binary"
                            typeEnum = AttributeTypeEnum.Binary
                        Case "Boolean"
                            typeEnum = AttributeTypeEnum.Boolean
                        Case "DateTime"
                            typeEnum = AttributeTypeEnum.DateTime
                        Case "Integer"
                            typeEnum = AttributeTypeEnum.Integer
                        Case "Reference"
                            typeEnum = AttributeTypeEnum.Reference
                        Case "String"
                            typeEnum = AttributeTypeEnum.String
                        Case "Text"
                            typeEnum = AttributeTypeEnum.Text
                    End Select
                    If mListOfVariables Is Nothing Then
                        mListOfVariables = New SortedList(Of String, AttributeTypeEnum)
                    End If
                    mListOfVariables.Add(name, typeEnum)
                Loop
            Catch ex As Exception
                ' Any failure, such as a missing registry key or an unreachable server, only sets
                ' the flag. The list stays Nothing if nothing was read, and ValidName then accepts
                ' all names.
                mUnableToReadNames = True
            Finally
                If db IsNot Nothing Then
                    db.Close()
                    db = Nothing
                End If
                If reader IsNot Nothing Then
                    reader.Close()
                    reader = Nothing
                End If
            End Try
        End Sub

#End Region
#Region "Extension functions"
        ''' <summary>
        ''' load function extension dll's and run the load funcition then each of the interfaces return
        ''' </summary>
        Public Sub loadFunctionExtensions()
            ' Reads the extension XML file from the project folder and loads each listed assembly.
            ' The extension object's getInterface lists the functions it offers. Each function is
            ' stored in the shared table under its lowercased name with opFunctionExtension. An
            ' error with one assembly is logged, and the loop moves on to the next.
            Try
                Dim doc As New XmlDocument
                ' With no resolver, the document is loaded without fetching any external resources
                ' it refers to.
                doc.XmlResolver = Nothing
                doc.Load("C:\FIMProject\" & FUNCTION_EXTENSIONS_FILE_NAME)
                ' Each child of the root VELBERIO element names an assembly relative to the service
                ' folder. A missing root makes this loop throw, which the outer handler logs.
                For Each node1 As XmlNode In doc.SelectSingleNode("VELBERIO")
                    ' getFIMSerrviceFolder ends in a backslash, so the node text is a file name or
                    ' a relative path such as Ext\a.dll.
                    Dim path As String = getFIMSerrviceFolder() & node1.InnerText
                    Try
                        Dim extensionObject As Object = Nothing
                        Dim assembly As System.Reflection.Assembly
                        Try
                            assembly = System.Reflection.Assembly.LoadFrom(path)
                        Catch ex As Exception

                            ' Only the 'could not load' message gets an extra hint and a log entry
                            ' before being rethrown. Any other load error is rethrown unchanged.
                            ' Both end in the per-assembly handler below.
                            If ex.Message.StartsWith("Could not load file or assembly") Then
                                Dim errMsg As String = String.Format("Could not load Extension assembly '{0}'. Has it been correctly registered in the GAC using the gacutil utility?" & vbCrLf & _
                                                "Full error message reads '{1}'.", path, ex.Message)
                                log(errMsg, LoggingClass.LoggingLevelEnum.Errors)
                                Throw New Exception(errMsg)
                            Else
                                Throw
                            End If
                        End Try
                        For Each t1 As Type In assembly.GetExportedTypes
                            If t1.GetInterface(GetType(IT4FIMFunctionExtension).FullName) IsNot Nothing Then
                                extensionObject = assembly.CreateInstance(t1.FullName)
                                Exit For
                            End If
                        Next
                        If extensionObject IsNot Nothing Then
                            ' Only the first exported type that implements IT4FIMFunctionExtension
                            ' is created; other exported types are left alone.
                            Dim funExtension As IT4FIMFunctionExtension = extensionObject
                            Dim newOperators As List(Of VELBERIOFunctionExtensionDescriptionClass)
                            If mWorkflowPart Is Nothing Then
                                ' Without a workflow, the extension receives Nothing as its
                                ' logger.
                                newOperators = funExtension.getInterface(Nothing)
                            Else
                                newOperators = funExtension.getInterface(mWorkflowPart.logging)
                            End If

                            For Each newOperator As VELBERIOFunctionExtensionDescriptionClass In newOperators
                                Dim itemNameLower As String = newOperator.FunctionName.ToLower()

                                ' A name already registered, compared in lower case, is skipped
                                ' with a warning, so the first assembly to offer a name keeps it.
                                ' Because LookupOperator checks OperatorArray first, an extension
                                ' named like a built-in, such as 'left', is never reached.
                                If mFunctionExtensions.ContainsKey(itemNameLower) Then
                                    log(String.Format("Duplicate function name from {0}. Name ={1}", _
                                                            path, newOperator.FunctionName), _
                                                            LoggingClass.LoggingLevelEnum.Warning)
                                Else
                                    ' The extension entry's template is empty, so isANOperator is
                                    ' false and the name always parses as a function call.
                                    Dim operatorObject As New OperatorObject(itemNameLower, _
                                                  SymbolTypes.Function, _
                                                  OpTypes.opFunctionExtension, _
                                                  newOperator.NumberOfParameters, "", "")
                                    operatorObject.FunctionExtension = funExtension

                                    mFunctionExtensions.Add(itemNameLower, operatorObject)
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        log(String.Format("Problem loading extension function '{0}' - '{1}'", path, ex.Message), LoggingClass.LoggingLevelEnum.Errors)
                    End Try
                Next
            Catch ex As Exception
                log(String.Format("Problem loading extension functions - '{0}'", ex.Message), LoggingClass.LoggingLevelEnum.Errors)
            End Try
        End Sub
        ''' <summary>
        ''' Does nothing without a workflow and swallows any exception from the logger. A logging
        ''' problem therefore does not change the outcome of parsing or evaluation.
        ''' </summary>
        Private Sub log(ByVal msg As String, Optional ByVal loggingLevel As LoggingClass.LoggingLevelEnum = LoggingClass.LoggingLevelEnum.Information)
            Try
                If Me.mWorkflowPart IsNot Nothing Then
                    mWorkflowPart.logging.log(msg, loggingLevel)
                End If
            Catch ex As Exception
                'nothing
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Prefix of the placeholder that getVariable returns for a missing attribute, for example
        ''' '#No value for mail#'. getListOfString reads such a value as an empty list, and
        ''' generateUniqueString treats an ID starting with it as no ID.
        ''' </summary>
        Public Const NO_VALUE_PREFIX As String = "#No value for "

#Region "lookup operator types"
        ''' <summary>
        ''' 24-hour format down to the second. It is used to print dates and, through
        ''' convertDateToFIMFormat, to cut off fractions of a second.
        ''' </summary>
        Private Const DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss"

        ''' <summary>
        ''' get ther string for display from a function object
        ''' </summary>
        ''' <returns>- string for display or nothing if op is not a function</returns>
        ''' <remarks>returns nothing if the object is not a function type symbol</remarks>
        Private Function LookupOperator(ByVal op As String) As OperatorObject
            ' Matches case-insensitively against OperatorArray first and then against the shared
            ' extension table, and returns Nothing when neither has the name. Built-ins therefore
            ' win over an extension of the same name.
            For Each item As OperatorObject In OperatorArray
                If op.ToLower = item.Name.ToLower Then
                    Return item
                End If
            Next

            If mFunctionExtensions IsNot Nothing AndAlso mFunctionExtensions.ContainsKey(op.ToLower) Then
                Return mFunctionExtensions(op.ToLower)
            End If

            Return Nothing
        End Function
        Private Function LookupOperator(ByVal operatorType As OpTypes) As OperatorObject
            ' Returns the first entry with this type, so opNotEqual resolves to '<>' and opSplit
            ' resolves to Split.
            For Each item As OperatorObject In OperatorArray
                If item.OpType = operatorType Then
                    Return item
                End If
            Next
            Return Nothing
        End Function
        Private Function LookupOperator(ByVal returnNode As VELBERIOParseExpressionClass) As Object
            ' Extension nodes all share opFunctionExtension, so their entry is found by the name
            ' stored in NodeValue. Other nodes are found by their type.
            If returnNode.operatorType = OpTypes.opFunctionExtension Then
                Return LookupOperator(returnNode.NodeValue)
            End If
            Return LookupOperator(returnNode.operatorType)
        End Function

#End Region

        ''' <summary>
        ''' is a variable of a supplied varible name
        ''' </summary>
        Function getCharacterType(ByVal ch As String) As characterTypeEnum
            If ch.ToLower >= "a" And ch <= "z" Or ch = "_" Or ch = "." Then
                'contains a variable reference
                Return characterTypeEnum.letter
            ElseIf InStr("+-*/<>=,&", ch) > 0 Then
                Return characterTypeEnum.maths
            ElseIf ch >= "0" And ch <= "9" Then
                'constant string
                Return characterTypeEnum.number
            ElseIf ch = Chr(34) Then
                'start of a constant
                Return characterTypeEnum.quote1
            ElseIf ch = "'" Then
                'start of a constant
                Return characterTypeEnum.quote2
            Else
                'This theoretically should allow characters like linefeed, tab, etc
                Return characterTypeEnum.none
            End If
        End Function

        ''' <summary>
        ''' get the parmeter name from the function descriptions
        ''' </summary>
        Function getParameterName(ByVal expName As String, ByVal paramNumber As Integer) As String
            ' Builds help text for one argument of a built-in, in the form 'Name: text', from the
            ' entry's description. 'Params:' becomes '!', and the part after it is split on '#'.
            ' Because that part starts with '#', the first piece is empty and argument n sits at
            ' index n: for Contains, argument 2 gives 'Contains: String to search for'. Names not
            ' in OperatorArray, extensions included, give 'Unknown function'.
            For Each item As OperatorObject In OperatorArray
                If item.Name.ToLower = expName.ToLower Then
                    Dim str1 As String = item.Name & ": "
                    ' For fixed counts, an argument past the last one gives either 'Takes no
                    ' parameters' or 'Too many parameters'.
                    If item.Parameters >= 0 And paramNumber > item.Parameters Then
                        If item.Parameters = 0 Then
                            str1 = str1 + "Takes no parameters"
                        Else
                            str1 = str1 + "Too many parameters for this function"
                        End If
                        Return str1
                    End If
                    ' A function taking any number of arguments always describes its argument 1.
                    If item.Parameters < 0 Then 'it's a variable number of parameters
                        paramNumber = 1
                    End If
                    Dim str2 As String = item.description.Replace("Params:", "!")
                    Dim lst() As String = str2.Split("!")
                    If lst.Length > 1 Then
                        Dim lst2() As String = lst(1).Split("#")
                        If lst2.Length <= paramNumber Then
                            str1 += "No description available for this parameter."
                            Return str1
                        End If
                        Return str1 + lst2(paramNumber)
                    End If
                    str1 += "No description available for this parameter"
                    Return str1
                End If
            Next
            Return expName + ": Unknown function"
        End Function

        ''' <summary>
        ''' the expression to be calculated
        ''' </summary>
        Public Property expressionStr() As String
            Get
                ' Only the object ParseExpression was called on, and the root it returned, hold an
                ' InputStream. Other nodes have none, so this property and ToString need one of
                ' those two objects.
                Return Me.mInputStream.strInputStream
            End Get
            Set(ByVal value As String)
                Me.mInputStream.strInputStream = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Me.mInputStream.strInputStream
        End Function

        ''' <summary>
        ''' the top level routine to parse an expression
        ''' </summary>
        ''' <param name="expectedSymbols">list of the expected symbol references to next read from the input stream</param>
        Function Exp1(ByVal expectedSymbols As ArrayList) As VELBERIOParseExpressionClass
            ' Lowest precedence level: '+', '&', '-', 'Or' and 'OrElse', applied left to right
            ' over Exp2 terms, so 'a - b + c' is (a - b) + c. A leading '+' is dropped. A leading
            ' '-' becomes a minus node whose right branch holds the first Exp2 term, so '-a*b' is
            ' -(a*b). The stopping symbol is pushed back and must be in expectedSymbols, so this
            ' one routine can end at end of input, at ')' or at ','.
            Dim Tree1 As VELBERIOParseExpressionClass = Nothing, Tree2 As VELBERIOParseExpressionClass = Nothing
            Dim Sym As Symbol = mInputStream.GetSymbol()
            If Sym.SymbolType = SymbolTypes.EndOfString Then
                Return Nothing
            End If
            If Sym.SymbolType = SymbolTypes.Operator And (Sym.opType = OpTypes.opAdd Or Sym.opType = OpTypes.opMinus) Then
                If Sym.opType <> OpTypes.opAdd Then
                    Tree1 = createNewVELBERIOParseExpressionClass()
                    Tree1.nodeType = SymbolTypes.Operator
                    Tree1.operatorType = OpTypes.opMinus
                    Tree1.rightBranch = Exp2()
                Else
                    'Do nothing
                End If
            Else
                mInputStream.PutSymbol(Sym)
            End If
            If Tree1 Is Nothing Then
                Tree1 = Exp2()
            End If
            Sym = mInputStream.GetSymbol()
            Do While (Sym.SymbolType = SymbolTypes.Operator) And (Sym.opType = OpTypes.opAdd Or Sym.opType = OpTypes.opStrAdd Or Sym.opType = OpTypes.opMinus Or Sym.opType = OpTypes.opOrElse Or Sym.opType = OpTypes.opOr)
                Tree2 = createNewVELBERIOParseExpressionClass()
                Tree2.nodeType = Sym.SymbolType
                Tree2.operatorType = Sym.opType
                Tree2.OperatorObj = Sym.operatorObj
                Tree2.leftBranch = Tree1
                Tree2.rightBranch = Exp2()
                Tree1 = Tree2
                Sym = mInputStream.GetSymbol()
            Loop
            ' In 'Len(a b)', the symbol after 'a' is the variable b, which is neither ')' nor ','.
            ' The error therefore lists both expected kinds.
            mInputStream.PutSymbol(Sym)
            If Not expectedSymbols.Contains(Sym.SymbolType) Then
                Dim s As String = ""
                For Each item As SymbolTypes In expectedSymbols
                    If s <> "" Then
                        s = s + ","
                    End If
                    s = s + "'" + item.ToString + "'"
                Next
                Throw New Exception(String.Format("Expected one of the following symbols '{0}', but found '{1}' value='{2}'", _
                             s, Sym.SymbolType.ToString, Sym.SymbolValue))
            End If
            Return Tree1
        End Function

        ''' <summary>
        ''' Multiplicative level: '*', '/', 'Mod', 'And', 'AndAlso' and 'Xor' over Exp3 terms, left
        ''' to right. Because And sits here and Or sits in Exp1, 'a Or b And c' is a Or (b And c).
        ''' </summary>
        Function Exp2() As VELBERIOParseExpressionClass
            Dim Tree1 As VELBERIOParseExpressionClass
            Dim Tree2 As VELBERIOParseExpressionClass
            Tree1 = Exp3()
            Dim Sym As Symbol = mInputStream.GetSymbol()
            Do While (Sym.SymbolType = SymbolTypes.Operator) And (Sym.opType = OpTypes.opTimes Or Sym.opType = OpTypes.opDivide Or Sym.opType = OpTypes.opModulus Or Sym.opType = OpTypes.opAnd Or Sym.opType = OpTypes.opAndAlso Or Sym.opType = OpTypes.opXor)
                Tree2 = createNewVELBERIOParseExpressionClass()
                Tree2.nodeType = Sym.SymbolType
                Tree2.OperatorObj = Sym.operatorObj
                Tree2.operatorType = Sym.opType
                Tree2.leftBranch = Tree1
                Tree2.rightBranch = Exp3()
                Tree1 = Tree2
                Sym = mInputStream.GetSymbol()
            Loop
            mInputStream.PutSymbol(Sym)
            Return Tree1
        End Function

        ''' <summary>
        ''' Comparison level over Exp4 terms. It sits below the arithmetic levels, so comparisons
        ''' bind tighter than '+' and '*'. 'a + b = c' parses as a + (b = c), while 'x = 1 And y =
        ''' 2' parses as (x = 1) And (y = 2). Chains group from the left, so '1 &lt; 2 &lt; 3' is (1
        ''' &lt; 2) &lt; 3.
        ''' </summary>
        Function Exp3() As VELBERIOParseExpressionClass
            Dim Tree1 As VELBERIOParseExpressionClass, Tree2 As VELBERIOParseExpressionClass
            Tree1 = Exp4()
            Dim Sym As Symbol = mInputStream.GetSymbol()
            Do While (Sym.SymbolType = SymbolTypes.Operator) And (Sym.opType = OpTypes.opEqual Or Sym.opType = OpTypes.opLessThan Or Sym.opType = OpTypes.opGreaterThan Or Sym.opType = OpTypes.opLessEqual Or Sym.opType = OpTypes.opGreaterEqual Or Sym.opType = OpTypes.opNotEqual)
                Tree2 = createNewVELBERIOParseExpressionClass()
                Tree2.OperatorObj = Sym.operatorObj
                Tree2.nodeType = Sym.SymbolType
                Tree2.operatorType = Sym.opType
                Tree2.leftBranch = Tree1
                Tree2.rightBranch = Exp4()
                Tree1 = Tree2
                Sym = mInputStream.GetSymbol()
            Loop
            mInputStream.PutSymbol(Sym)
            Return Tree1
        End Function

        ''' <summary>
        ''' Highest binary level: '^' over Vars terms, grouped from the left, so 2 ^ 3 ^ 2 is (2 ^
        ''' 3) ^ 2 = 64.
        ''' </summary>
        Function Exp4() As VELBERIOParseExpressionClass

            Dim Tree1 As VELBERIOParseExpressionClass, Tree2 As VELBERIOParseExpressionClass

            Tree1 = Vars()

            Dim Sym As Symbol = mInputStream.GetSymbol()

            Do While Sym.SymbolType = SymbolTypes.Operator And Sym.opType = OpTypes.opPower

                Tree2 = createNewVELBERIOParseExpressionClass()

                Tree2.nodeType = Sym.SymbolType
                Tree2.operatorType = Sym.opType
                Tree2.OperatorObj = Sym.operatorObj
                Tree2.leftBranch = Tree1
                Tree2.rightBranch = Vars()
                Tree1 = Tree2
                Sym = mInputStream.GetSymbol()

            Loop

            mInputStream.PutSymbol(Sym)

            Return Tree1

        End Function

        ''' <summary>
        ''' Reads one primary term. This can be a bracketed expression, a constant, variable,
        ''' reference or XPath leaf, or a function call with its arguments. The node created at the
        ''' start is replaced when the term is bracketed, because the inner Exp1 returns its own
        ''' tree.
        ''' </summary>
        Function Vars() As VELBERIOParseExpressionClass

            Dim Tree1 As VELBERIOParseExpressionClass = createNewVELBERIOParseExpressionClass()

            Dim Sym As Symbol = Me.mInputStream.GetSymbol()

            If Sym.SymbolType = SymbolTypes.LeftParenth Then

                Dim allExpectedSymbols As ArrayList = New ArrayList
                allExpectedSymbols.Add(SymbolTypes.RightParenth)
                ' Inside brackets, the only allowed follow-up is ')'. Exp1 checks it, and the line
                ' below consumes it.
                Tree1 = Exp1(allExpectedSymbols)

                Sym = Me.mInputStream.GetSymbol()

                If Sym.SymbolType <> SymbolTypes.RightParenth Then
                    Throw New Exception("Missing closing bracket")
                End If

            ElseIf Sym.SymbolType = SymbolTypes.Variable Or Sym.SymbolType = SymbolTypes.ConstantNumber Or Sym.SymbolType = SymbolTypes.XPathExpression Or Sym.SymbolType = SymbolTypes.Reference Or Sym.SymbolType = SymbolTypes.ConstantString Or Sym.SymbolType = SymbolTypes.ConstantBoolean Then

                Tree1.nodeType = Sym.SymbolType
                Tree1.NodeValue = Sym.SymbolValue

            ElseIf Sym.SymbolType = SymbolTypes.Function Then

                Tree1.nodeType = SymbolTypes.Function
                Tree1.OperatorObj = Sym.operatorObj
                Tree1.operatorType = Sym.opType
                Tree1.NodeValue = Sym.SymbolValue
                Tree1.paramList = New Collection

                Sym = Me.mInputStream.GetSymbol()

                ' Even a function that takes no arguments needs brackets, as in 'GUID()'.
                If Sym.SymbolType <> SymbolTypes.LeftParenth Then
                    Throw New Exception("Expected open bracket after function")
                End If

                Dim foundEndOfParameters As Boolean = False
                ' Arguments are read one Exp1 at a time, each ending at ',' or ')'. 'f()' yields
                ' no arguments. A ',' directly before ')' ends the list without adding an
                ' argument, so 'Left(x,)' counts one.
                While Not foundEndOfParameters
                    If Sym.SymbolType = SymbolTypes.RightParenth Then
                        foundEndOfParameters = True
                    Else
                        Sym = Me.mInputStream.GetSymbol
                        If Sym.SymbolType = SymbolTypes.RightParenth Then
                            foundEndOfParameters = True
                        Else
                            'Found a parameter
                            Me.mInputStream.PutSymbol(Sym)
                            Dim allExpectedSymbols As ArrayList = New ArrayList
                            allExpectedSymbols.Add(SymbolTypes.RightParenth)
                            allExpectedSymbols.Add(SymbolTypes.Comma)
                            Tree1.paramList.Add(Exp1(allExpectedSymbols))
                            Sym = Me.mInputStream.GetSymbol
                            If Sym.SymbolType = SymbolTypes.Comma OrElse Sym.SymbolType = SymbolTypes.RightParenth Then
                                'this delt with via while check
                            Else
                                Throw New Exception("Syntax error found in parameters list")
                            End If
                        End If
                    End If
                End While
                ' Extension calls are checked against their registered count too, because
                ' LookupOperator finds them by name. For Left('abc'), the message says that ' Left
                ' ' needs 2 parameters and 1 was supplied.
                Dim tmp As OperatorObject = LookupOperator(Tree1)
                If tmp.Parameters >= 0 Then
                    If tmp.Parameters <> Tree1.paramList.Count Then
                        Throw New Exception(String.Format("Function '{0}' needs {1} paramater(s), {2} supplied, {3}", _
                        tmp.displayName, _
                        tmp.Parameters, _
                        Tree1.paramList.Count, _
                        tmp.description.Replace("\", vbCrLf)))
                    End If
                End If
            Else
                If (Sym.SymbolType = SymbolTypes.Operator) AndAlso (Sym.opType = OpTypes.opNot) Then
                    Tree1.nodeType = SymbolTypes.Operator
                    Tree1.OperatorObj = Sym.operatorObj
                    Tree1.operatorType = OpTypes.opNot
                    Tree1.rightBranch = Vars()
                ElseIf Sym.SymbolType = SymbolTypes.EndOfString Then
                    Tree1.nodeType = SymbolTypes.EndOfString
                Else
                    Throw New Exception(String.Format("Variable/constant/function/not expected - '{0}' found", Sym.SymbolType.ToString))
                End If
            End If
            Return Tree1

        End Function

        ''' <summary>
        ''' convert the value to a specific type
        ''' </summary>
        Function evaluateValue(ByVal attribType As AttributeTypeEnum) As Object
            ' Evaluates the tree and converts the result to the requested attribute type. Boolean
            ' uses toBoolean and Integer uses toInteger. String and List both become text through
            ' ExpressionParserNode.ToString, so a list comes back comma-joined. Reference and
            ' Binary are refused, and any other type, DateTime included, falls to Case Else.
            Dim tmp As VELBERIOParseExpressionClass.ExpressionParserNode = evaluateNow()
            Select Case attribType
                Case AttributeTypeEnum.Boolean
                    Return tmp.toBoolean
                Case AttributeTypeEnum.String
                    Return tmp.ToString
                Case AttributeTypeEnum.Integer
                    Return tmp.toInteger
                Case AttributeTypeEnum.List
                    Return tmp.ToString
                Case AttributeTypeEnum.Reference, AttributeTypeEnum.Binary
                    Throw New Exception("Unable to convert to Reference or Binary")
                Case Else
                    Throw New Exception("Unknown attribType in expression")
            End Select

        End Function


        ''' <summary>
        ''' get ref to list of object in target assicated with a variable name
        ''' </summary>
        ''' <param name="varName">variable name</param>
        Function getVariable(ByVal varName As String) As VELBERIOParseExpressionClass.ExpressionParserNode
            ' Looks up a variable during evaluation. A pending update for the name in the request
            ' table wins over the target's stored value. Otherwise the target's property names are
            ' matched case-insensitively. A missing value becomes the NO_VALUE_PREFIX text typed
            ' as String. A present value is typed from its CLR type name, so a System.Int64
            ' becomes Integer and a List(Of String) becomes List. Any failure is logged with its
            ' stack trace and rethrown.
            log(String.Format("Load variable '{0}' from target.", varName), LoggingClass.LoggingLevelEnum.Information)
            Dim returnVal As New VELBERIOParseExpressionClass.ExpressionParserNode
            Try
                ' Request table keys are lowercased names, as the lookups here and in
                ' eval_function assume.
                If mRequestForModificationList.Contains(varName.ToLower) Then
                    log(String.Format("Load variable '{0}' from modification list.", varName), LoggingClass.LoggingLevelEnum.Information)
                    returnVal.ValueType = CType(mRequestForModificationList(varName.ToLower), WorkflowPart.RequestUpdate).attributeType
                    returnVal.value = CType(mRequestForModificationList(varName.ToLower), WorkflowPart.RequestUpdate).value
                Else
                    Dim temp As Object = Nothing
                    If mTarget IsNot Nothing Then
                        For Each key As String In mTarget.PropertyNames
                            If key.ToLower = varName.ToLower Then
                                temp = mTarget(key)
                                Exit For
                            End If
                        Next
                    End If
                    returnVal.value = temp
                    If returnVal.value Is Nothing Then
                        'No data
                        returnVal.value = NO_VALUE_PREFIX & varName & "#"
                        returnVal.ValueType = AttributeTypeEnum.String
                    Else
                        Dim type As String = temp.GetType.ToString.ToLower
                        If type = "system.datetime" Then
                            returnVal.ValueType = AttributeTypeEnum.DateTime
                        ElseIf type = "system.string" Then
                            returnVal.ValueType = AttributeTypeEnum.String
                        ElseIf (type = "system.integer") Or (type = "system.int64") Then
                            returnVal.ValueType = AttributeTypeEnum.Integer
                        ElseIf type = "system.boolean" Then
                            returnVal.ValueType = AttributeTypeEnum.Boolean
                        ElseIf type = "microsoft.resourcemanagement.webservices.uniqueidentifier" Then
                            returnVal.ValueType = AttributeTypeEnum.Reference
                        ElseIf type = "system.collections.generic.list`1[system.string]" Then
                            returnVal.ValueType = AttributeTypeEnum.List
                        Else
                            Throw New Exception(String.Format("Unknown type for variable '{0}' - '{1}'", varName, mTarget(varName).GetType.ToString))
                        End If
                    End If
                End If
                log(vbTab + String.Format("Value = '{0}' type='{1}'", returnVal.value, returnVal.ValueType.ToString), LoggingClass.LoggingLevelEnum.Information)
            Catch ex As Exception
                log(String.Format("Exception: {0} {1}", ex.Message, ex.StackTrace), LoggingClass.LoggingLevelEnum.Errors)
                Throw
            End Try
            Return returnVal
        End Function

#Region "Evaluate function"
        Public Function evaluate() As Object
            ' Both entry points return the raw value of the evaluated root without converting it;
            ' evaluateValue is the one that converts.
            Return Me.evaluateNow().value
        End Function
        Public Function evaluateTestMode() As Object
            Return Me.evaluateNow.value
        End Function

        ''' <summary>
        ''' evaluate value of parse tree
        ''' </summary>
        ''' <returns>value</returns>
        Private Function evaluateNow() As ExpressionParserNode
            ' Evaluates this node according to its kind. Constants are typed directly, and calls
            ' and operators recurse through eval_function and eval_Operator. Variables go through
            ' getVariable. References and XPath terms are read from the shared tables, where a
            ' Nothing value gives an empty string and any non-string value throws. Nodes of any
            ' other kind, such as an EndOfString leaf, throw 'Unknown node type'.
            Dim retNode As New ExpressionParserNode
            Select Case nodeType
                Case SymbolTypes.ConstantNumber
                    retNode.ValueType = AttributeTypeEnum.Integer
                    ' The constant text is converted to a 32-bit Integer, so '2147483648' fails
                    ' here even though the tokenizer read it without trouble.
                    Dim tmp As Integer = _strNodeValue
                    retNode.value = tmp
                Case SymbolTypes.ConstantString
                    retNode.ValueType = AttributeTypeEnum.String
                    retNode.value = _strNodeValue
                Case SymbolTypes.ConstantBoolean
                    ' The tag is Integer while the value is a Boolean. toInteger hands back that
                    ' Boolean, which VB turns into -1 for True and 0 for False.
                    retNode.ValueType = AttributeTypeEnum.Integer
                    retNode.value = _strNodeValue.ToLower = "true"
                Case SymbolTypes.Function
                    retNode = eval_function()
                Case SymbolTypes.Operator
                    retNode = eval_Operator()
                Case SymbolTypes.Variable
                    retNode = getVariable(Me.NodeValue)
                Case SymbolTypes.Reference
                    ' The key exists because parseName added it while parsing. The caller may
                    ' since have replaced its Nothing with a string.
                    If mReferenceValues(NodeValue) Is Nothing Then
                        retNode.value = ""
                        retNode.ValueType = AttributeTypeEnum.String
                    Else
                        retNode.value = mReferenceValues(NodeValue)
                        Dim type As String = retNode.value.GetType.ToString.ToLower
                        If type = "system.string" Then
                            retNode.ValueType = AttributeTypeEnum.String
                        Else
                            Throw New Exception(String.Format("Unknown reference return value '{0}' for '{1}'", retNode.value.GetType.ToString, retNode.value))
                        End If
                    End If
                Case SymbolTypes.XPathExpression
                    ' Unlike references, the xpath table starts out holding the bracketed text
                    ' itself, so an entry the caller did not update evaluates to that text.
                    If mXpathVariables(NodeValue) Is Nothing Then
                        retNode.value = ""
                        retNode.ValueType = AttributeTypeEnum.String
                    Else
                        retNode.value = mXpathVariables(NodeValue)
                        Dim type As String = retNode.value.GetType.ToString.ToLower
                        If type = "system.string" Then
                            retNode.ValueType = AttributeTypeEnum.String
                        Else
                            Throw New Exception(String.Format("Unknown xpath return value '{0}' for '{1}'", retNode.value.GetType.ToString, retNode.value))
                        End If
                    End If
                Case Else
                    Throw New Exception(String.Format("Unknown node type '{0}'", nodeType.ToString))
            End Select
            Return retNode
        End Function

        Private Sub getStringParams(ByRef str1 As String)
            ' Evaluates every argument in order into a three-slot buffer and returns the first as
            ' a string. The argument counts checked in Vars keep the buffer large enough for the
            ' built-ins that call this.
            Dim index As Integer = 0
            Dim v(2) As Object
            For Each param As VELBERIOParseExpressionClass In Me.paramList
                v(index) = param.evaluateNow.value
                index += 1
            Next
            str1 = v(0)
        End Sub

        Private Sub getStringParams(ByRef str1 As String, ByRef str2 As String)
            ' Works like the one-argument form but returns the first two values. Contains,
            ' StartsWith and EndsWith use it.
            Dim index As Integer = 0
            Dim v(2) As Object
            For Each param As VELBERIOParseExpressionClass In Me.paramList
                v(index) = param.evaluateNow.value
                index += 1
            Next
            str1 = v(0)
            str2 = v(1)
        End Sub

        Private Sub getStringParams(ByRef str1 As String, ByRef str2 As String, ByRef str3 As String)
            Dim index As Integer = 0
            Dim v(2) As Object
            For Each param As VELBERIOParseExpressionClass In Me.paramList
                v(index) = param.evaluateNow.value
                index += 1
            Next
            str1 = v(0)
            str2 = v(1)
            str2 = v(2)
        End Sub

        ''' <summary>
        ''' convert a node to a string type - can throw exception for some conversions
        ''' </summary>
        ''' <remarks>throwns exceptions for some conversions</remarks>
        Private Function convertToString(ByVal exp As ExpressionParserNode) As ExpressionParserNode
            ' Turns the node into a String-typed node in place and returns it. Integers go through
            ' CLng, and Booleans become 'True' or 'False' with capitals, unlike
            ' ExpressionParserNode.ToString. References become GUID text from either a Guid or a
            ' UniqueIdentifier, and dates use DATE_FORMAT. Other tags, or a failed conversion, are
            ' logged and thrown.
            Select Case exp.ValueType
                Case AttributeTypeEnum.String
                    Return exp
                Case AttributeTypeEnum.Integer
                    Try
                        exp.value = Convert.ToString(CLng(exp.value))
                        exp.ValueType = AttributeTypeEnum.String
                        Return exp
                    Catch ex As Exception
                    End Try
                Case AttributeTypeEnum.Boolean
                    Dim tmp As String = ""
                    Select Case CBool(exp.value)
                        Case False
                            tmp = "False"
                        Case True
                            tmp = "True"
                    End Select
                    exp.value = tmp
                    exp.ValueType = AttributeTypeEnum.String
                    Return exp
                Case AttributeTypeEnum.Reference
                    If exp.value.GetType.ToString = "System.Guid" Then
                        Dim tmp As Guid = exp.value
                        exp.value = tmp.ToString
                        exp.ValueType = AttributeTypeEnum.String
                        Return exp
                    End If
                    Dim tmpId As UniqueIdentifier = exp.value
                    exp.value = tmpId.GetGuid.ToString
                    exp.ValueType = AttributeTypeEnum.String
                    Return exp
                Case AttributeTypeEnum.DateTime
                    Try
                        Dim tmp As DateTime = exp.value
                        exp.value = tmp.ToString(DATE_FORMAT)
                        exp.ValueType = AttributeTypeEnum.String
                        Return exp
                    Catch ex As Exception
                    End Try
            End Select
            Dim message As String = String.Format("Unable to convert '{0}' to an string, it is of type '{1}'", exp.value, exp.ValueType.ToString)
            log(message, LoggingClass.LoggingLevelEnum.Errors)
            Throw New Exception(message)
        End Function

        ''' <summary>
        ''' convert a node to an integer type  - can throw exception for some conversions
        ''' </summary>
        Private Function convertToInt(ByVal exp As ExpressionParserNode) As ExpressionParserNode
            ' Passes Integer nodes through and converts strings with Convert.ToInt64, so '42'
            ' gives 42. An empty or non-numeric string throws here, although toInteger gives 0 for
            ' an empty one. Every other tag throws.
            Select Case exp.ValueType
                Case AttributeTypeEnum.Integer
                    Return exp
                Case AttributeTypeEnum.String
                    Try
                        exp.value = Convert.ToInt64(CStr(exp.value))
                        exp.ValueType = AttributeTypeEnum.Integer
                        Return exp
                    Catch ex As Exception
                    End Try
            End Select
            Throw New Exception(String.Format("Unable to convert '{0}' to an integer, it is of type '{1}'", exp.value, exp.ValueType.ToString))
        End Function

        ''' <summary>
        ''' function handle and is setion - calls the extension library
        ''' </summary>
        Private Function eval_function() As ExpressionParserNode

            ' Evaluates a function call by operatorType. Most cases first evaluate every argument
            ' into a fixed-size buffer, then convert the values by assignment to the types the
            ' function needs. An argument of the wrong kind therefore fails with a VB conversion
            ' error. If, RequestType and RequestValue work on the argument nodes rather than their
            ' values.
            Dim returnVal As New ExpressionParserNode
            Dim returnValType As AttributeTypeEnum
            Select Case operatorType
                Case OpTypes.opFunctionExtension
                    ' Extension calls pass the lowercased registered name and the evaluated
                    ' argument values to the extension's execute. The node then takes
                    ' returnObject1 and returnValType as its value and type.
                    Dim functionName As String = OperatorObj.Name
                    Dim returnObject1 As Object = Nothing
                    Dim args1(paramList.Count - 1) As Object
                    Dim index As Integer = 0
                    For Each param As VELBERIOParseExpressionClass In paramList
                        args1(index) = param.evaluateNow.value
                        index += 1
                    Next

                    OperatorObj.FunctionExtension.execute(functionName, _
                                            args1, _
                                            returnObject1, _
                                            returnValType)

                    returnVal.ValueType = returnValType
                    returnVal.value = returnObject1

                Case OpTypes.opIsPresent
                    returnVal = eval_IsPresent()
                Case OpTypes.opLookup
                    returnVal = eval_Lookup()
                Case OpTypes.opContains
                    Dim str1 As String = String.Empty
                    Dim str2 As String = String.Empty
                    getStringParams(str1, str2)
                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    ' IndexOf finds the second string anywhere in the first, so
                    ' Contains('abc','bc') is true. An empty second string is found at position 0,
                    ' so it is always true.
                    returnVal.value = str1.IndexOf(str2) >= 0

                Case OpTypes.opStartsWith
                    Dim str1 As String = String.Empty
                    Dim str2 As String = String.Empty
                    getStringParams(str1, str2)
                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    returnVal.value = str1.StartsWith(str2)
                Case OpTypes.opEndsWith
                    Dim str1 As String = String.Empty
                    Dim str2 As String = String.Empty
                    getStringParams(str1, str2)
                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    returnVal.value = str1.EndsWith(str2)
                Case OpTypes.opFormatDate
                    Dim index As Integer = 0
                    Dim v(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        v(index) = param.evaluateNow.value
                        index += 1
                    Next
                    ' The first argument must convert to a DateTime. It is cut to whole seconds
                    ' and then formatted with the second argument, for example 'yyyy-MM-dd'.
                    Dim v1 As DateTime = v(0)
                    Dim v2 As String = v(1)
                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = (convertDateToFIMFormat(v1)).ToString(v2)
                Case OpTypes.opConvertFromFileTime
                    Dim index As Integer = 0
                    Dim v(1) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        v(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim v0 As Long = v(0)
                    returnVal.ValueType = AttributeTypeEnum.DateTime
                    ' DateTime.FromFileTime reads the integer as a file time and returns local
                    ' time, which is then cut to whole seconds.
                    returnVal.value = (convertDateToFIMFormat(DateTime.FromFileTime(v0)))
                Case OpTypes.opConvertToFileTime
                    Dim index As Integer = 0
                    Dim v(1) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        v(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim v0 As DateTime = v(0)
                    ' ToFileTime treats the truncated date as local time, because its Kind is
                    ' Unspecified after ParseExact.
                    Dim value As Long = (convertDateToFIMFormat(v0)).ToFileTime()
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    returnVal.value = value

                Case OpTypes.opConvertToDate
                    Dim index As Integer = 0
                    Dim params(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next

                    Dim dateString As String = params(0)
                    Dim dateFormat As String = params(1)

                    ' ParseExact needs the text to match the format exactly, using the current
                    ' culture's date symbols; a mismatch throws.
                    Dim retDate As DateTime = DateTime.ParseExact(dateString, dateFormat, CultureInfo.CurrentCulture.DateTimeFormat)

                    returnVal.ValueType = AttributeTypeEnum.DateTime
                    returnVal.value = convertDateToFIMFormat(retDate)

                Case OpTypes.opAddToDate
                    Dim index As Integer = 0
                    Dim params(3) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim dateValue As DateTime = params(0)
                    dateValue = convertDateToFIMFormat(dateValue)
                    Dim unitValue As String = params(1)
                    Dim valueValue As Integer = params(2)
                    returnVal.ValueType = AttributeTypeEnum.DateTime
                    ' Unit letters are case-sensitive: 'M' adds months while 'm' adds minutes, and
                    ' 'y', 'd', 'h' and 's' add years, days, hours and seconds. Anything else
                    ' throws. AddToDate(x,'M',-2) goes back two months. The amount is converted to
                    ' a 32-bit Integer.
                    Select Case unitValue
                        Case "y" ' year
                            dateValue = dateValue.AddYears(valueValue)
                        Case "M" ' month
                            dateValue = dateValue.AddMonths(valueValue)
                        Case "d" ' day
                            dateValue = dateValue.AddDays(valueValue)
                        Case "h" ' Hours
                            dateValue = dateValue.AddHours(valueValue)
                        Case "m" ' minutes
                            dateValue = dateValue.AddMinutes(valueValue)
                        Case "s" ' seconds
                            dateValue = dateValue.AddSeconds(valueValue)
                        Case Else
                            Throw New Exception(String.Format("Unknown date format value '{0}' for AddToDate function - should be one of y,M,d,h,m,s", unitValue))
                    End Select
                    returnVal.value = convertDateToFIMFormat(dateValue)

                Case OpTypes.opNow
                    returnVal.ValueType = AttributeTypeEnum.DateTime
                    ' Unlike the file-time conversion, the current time is taken in UTC, cut to
                    ' whole seconds.
                    returnVal.value = convertDateToFIMFormat(DateTime.UtcNow)

                Case OpTypes.opTolower
                    Dim str1 As String = String.Empty
                    getStringParams(str1)
                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = str1.ToLower
                Case OpTypes.opToupper
                    Dim str1 As String = String.Empty
                    getStringParams(str1)
                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = str1.ToUpper
                Case OpTypes.opToString
                    ' ToString and ToInt take exactly one argument, so the loop returns the
                    ' converted node on its first pass.
                    For Each param As VELBERIOParseExpressionClass In paramList
                        Return convertToString(param.evaluateNow)
                    Next
                Case OpTypes.opToInt
                    For Each param As VELBERIOParseExpressionClass In paramList
                        Return convertToInt(param.evaluateNow)
                    Next
                Case OpTypes.opAsc
                    Dim index As Integer = 0
                    Dim v(1) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        v(index) = param.evaluateNow.value
                        index += 1
                    Next
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    ' Asc returns the code of the first character of the value, for example 65 for
                    ' 'A'. Chr below does the reverse.
                    returnVal.value = Asc(v(0))
                Case OpTypes.opChr
                    Dim index As Integer = 0
                    Dim v(1) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        v(index) = param.evaluateNow.value
                        index += 1
                    Next
                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = Chr(v(0))
                Case OpTypes.opTrim
                    Dim str1 As String = String.Empty
                    getStringParams(str1)
                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = str1.Trim()
                Case OpTypes.opError
                    Dim str1 As String = String.Empty
                    getStringParams(str1)
                    ' Throws with the argument as the message. Inside If only the chosen branch is
                    ' evaluated, so If(cond, Error('...'), '') fails only when cond holds.
                    Throw New Exception(str1)
                Case OpTypes.opRequestType
                    Dim index As Integer = 0
                    Dim params(1) As VELBERIOParseExpressionClass
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param
                        index += 1
                    Next
                    ' The argument must be a bare variable node, as in RequestType(employeeID). A
                    ' quoted name is a string constant and is refused.
                    If params(0).nodeType <> SymbolTypes.Variable Then
                        Throw New Exception("Request type only takes a variable as a parameter")
                    End If
                    Dim variableName As String = params(0).NodeValue
                    variableName = variableName.ToLower
                    returnVal.ValueType = AttributeTypeEnum.String
                    If mRequestForModificationList.Contains(variableName) Then
                        ' Returns the update's modification type name, lowercased. A name with no
                        ' pending update gives 'none'.
                        returnVal.value = CType(mRequestForModificationList(variableName), WorkflowPart.RequestUpdate).modificationType.ToString.ToLower
                    Else
                        returnVal.value = "none"
                    End If
                Case OpTypes.opRequestValue
                    Dim index As Integer = 0
                    Dim params(1) As VELBERIOParseExpressionClass
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param
                        index += 1
                    Next
                    If params(0).nodeType <> SymbolTypes.Variable Then
                        Throw New Exception("RequestValue only takes a variable as a parameter")
                    End If
                    Dim variableName As String = params(0).NodeValue
                    Dim variableNameLowerCase As String = variableName.ToLower
                    If mRequestForModificationList.Contains(variableNameLowerCase) Then
                        returnVal.ValueType = CType(mRequestForModificationList(variableNameLowerCase), WorkflowPart.RequestUpdate).attributeType
                        returnVal.value = CType(mRequestForModificationList(variableNameLowerCase), WorkflowPart.RequestUpdate).value
                    Else
                        log(String.Format("RequestValue({0}) not available, trying to use variable instead", variableName), LoggingClass.LoggingLevelEnum.Warning)
                        ' With no pending update, the value is read as an ordinary variable after
                        ' a warning is logged.
                        returnVal = getVariable(variableName)
                    End If

                Case OpTypes.opIf
                    Dim index As Integer = 0
                    Dim params(2) As VELBERIOParseExpressionClass
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param
                        index += 1
                    Next
                    returnVal.ValueType = AttributeTypeEnum.String
                    ' Only the condition and the selected branch are evaluated. The condition's
                    ' value is converted to Boolean by assignment, so a comparison result or a
                    ' nonzero number works. The result is tagged String, while the value keeps the
                    ' branch's own type.
                    Dim condition As Boolean = params(0).evaluateNow.value
                    log(String.Format("If evaluates as ({0})", condition.ToString), LoggingClass.LoggingLevelEnum.Information)
                    If condition Then
                        returnVal.value = params(1).evaluateNow.value
                    Else
                        returnVal.value = params(2).evaluateNow.value
                    End If
                Case OpTypes.opReplace
                    Dim index As Integer = 0
                    Dim params(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim v0 As String = params(0)
                    Dim v1 As String = params(1)
                    Dim v2 As String = params(2)
                    returnVal.ValueType = AttributeTypeEnum.String
                    ' Every occurrence is replaced, so Replace('abab','ab','x') gives 'xx'.
                    returnVal.value = v0.Replace(v1, v2)
                Case OpTypes.opInList
                    Dim index As Integer = 0
                    Dim v(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        v(index) = param.evaluateNow.value
                        index += 1
                    Next
                    ' InList takes a list, a value, and a flag for case-insensitive comparison. A
                    ' missing attribute counts as an empty list, giving False.
                    Dim strings As List(Of String) = getListOfString(v(0))
                    Dim str As String = v(1)
                    Dim caseInsensitive As Boolean = v(2)

                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    returnVal.value = False

                    For Each item As String In strings
                        If caseInsensitive Then
                            If item.ToLower = str.ToLower Then
                                returnVal.value = True
                                Exit For
                            End If
                        Else
                            If item = str Then
                                returnVal.value = True
                                Exit For
                            End If
                        End If
                    Next
                Case OpTypes.opAppendValueToList
                    Dim index As Integer = 0
                    Dim v(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        v(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim newList As New List(Of String)
                    Dim strings As List(Of String) = getListOfString(v(0))
                    Dim appendStr As String = v(1)

                    ' Case-insensitive matches are removed before the value is added at the end,
                    ' so the list holds it once: appending 'b' to 'a','B' gives 'a','b'.
                    For Each item As String In strings
                        If item.ToLower <> appendStr.ToLower Then 'Remove string if it's in the list
                            newList.Add(item)
                        End If
                    Next

                    newList.Add(appendStr)

                    returnVal.ValueType = AttributeTypeEnum.List
                    returnVal.value = newList

                Case OpTypes.opRemoveValueFromList
                    Dim index As Integer = 0
                    Dim v(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        v(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim newList As New List(Of String)
                    Dim strings As List(Of String) = getListOfString(v(0))
                    Dim removeStr As String = v(1)

                    ' Every case-insensitive match is dropped, and the rest keep their order.
                    For Each item As String In strings
                        If item.ToLower <> removeStr.ToLower Then
                            newList.Add(item)
                        End If
                    Next

                    returnVal.ValueType = AttributeTypeEnum.List
                    returnVal.value = newList

                Case OpTypes.opSubstr
                    Dim index As Integer = 0
                    Dim params(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim StartInt As Integer = params(1)
                    Dim lengthInt As Integer = params(2)
                    Dim valueStr As String = params(0)

                    ' Start is zero-based. A negative length, or one that runs past the end, is
                    ' cut back to the end, so Substr('abcdef',4,5) gives 'ef'.
                    If lengthInt < 0 Then
                        lengthInt = valueStr.Length - StartInt
                    ElseIf (StartInt + lengthInt) > valueStr.Length Then
                        lengthInt = valueStr.Length - StartInt
                    End If

                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = valueStr.Substring(StartInt, lengthInt)

                Case OpTypes.opSplit
                    Dim index As Integer = 0
                    Dim params(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next

                    Dim valueStr As String = params(0)
                    Dim sectionIndex As Integer = params(1)
                    Dim delimiter As String = params(2)
                    ' Uses VB Split on a delimiter string. An index past the last piece gives an
                    ' empty string, so Split('a@b',1,'@') is 'b' and Split('a@b',5,'@') is ''.
                    Dim sections() As String = Split(valueStr, delimiter)
                    Dim retStr As String = ""
                    If sectionIndex < sections.Length Then
                        retStr = sections(sectionIndex)
                    End If
                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = retStr

                Case OpTypes.opRight
                    Dim index As Integer = 0
                    Dim params(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim valueStr As String = params(0)
                    Dim StartInt As Integer = params(1)

                    ' A count larger than the string returns all of it, so Right('abc',5) is
                    ' 'abc'. Left below clips the same way.
                    If StartInt > valueStr.Length Then
                        StartInt = valueStr.Length
                    End If

                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = valueStr.Substring(valueStr.Length - StartInt)

                Case OpTypes.opLeft
                    Dim index As Integer = 0
                    Dim params(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim valueStr As String = params(0)
                    Dim lengthInt As Integer = params(1)
                    If lengthInt > valueStr.Length Then
                        lengthInt = valueStr.Length
                    End If
                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = valueStr.Substring(0, lengthInt)

                Case OpTypes.opLen
                    Dim index As Integer = 0
                    Dim params(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next

                    Dim valueStr As String = params(0)

                    returnVal.ValueType = AttributeTypeEnum.Integer
                    returnVal.value = valueStr.Length

                Case OpTypes.opGUID
                    returnVal.ValueType = AttributeTypeEnum.String
                    ' The GUID is uppercase and wrapped in braces.
                    returnVal.value = "{" & Guid.NewGuid().ToString.ToUpper & "}"

                Case OpTypes.opReadData
                    Dim index As Integer = 0
                    Dim params(4) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim v0 As String = params(0)
                    Dim v1 As String = params(1)
                    Dim v2 As String = params(2)
                    Dim v3 As String = params(3)
                    returnVal.ValueType = AttributeTypeEnum.String
                    ' The arguments are object type, search attribute, search value and the
                    ' attribute to return, all passed to readData as strings.
                    returnVal.value = (readData(v0, v1, v2, v3))


                Case OpTypes.opGenerateUniqueString
                    Dim index As Integer = 0
                    Dim params(3) As Object
                    ' At least the ID, the string type and one base string are required.
                    If paramList.Count < 3 Then
                        Throw New Exception(String.Format("GenerateUniqueString expects a minimum of 3 parameters"))
                    End If
                    Dim params2 As New Collection
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        Dim param2 As Object = param.evaluateNow.value
                        ' The first two values fill ID and type. The rest go, in order, into a
                        ' 1-based Collection of base strings.
                        If index >= 2 Then
                            params2.Add(param2)
                        Else
                            params(index) = param2
                        End If
                        index += 1
                    Next
                    Dim v0 As String = params(0)
                    Dim v1 As String = params(1)
                    Dim v2 As Boolean = False
                    ' The last value decides the scavenge flag: if it is a Boolean, it is taken as
                    ' the flag and removed from the base strings. For example,
                    ' GenerateUniqueString(id,'name','abc','abc{0}',True) tries 'abc' and then
                    ' 'abc{0}' with scavenging on.
                    Dim tmp As Object = params2(params2.Count)
                    If tmp.GetType.ToString = "System.Boolean" Then
                        v2 = tmp
                        params2.Remove(params2.Count)
                    End If

                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = generateUniqueString(v0, v1, params2, v2)

                Case OpTypes.opCreatePassword
                    Dim index As Integer = 0
                    Dim params(7) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next
                    returnVal.ValueType = AttributeTypeEnum.String
                    ' The seven arguments map, in order, to complexity check, lowercase,
                    ' uppercase, digits, symbols, extra characters and length.
                    returnVal.value = passwordGenerator.generate(CBool(params(0)), CBool(params(1)), CBool(params(2)), CBool(params(3)), CBool(params(4)), CStr(params(5)), CInt(params(6)))

                Case OpTypes.opLookupXML
                    Dim index As Integer = 0
                    Dim params(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim xmlDoc As New Xml.XmlDocument
                    xmlDoc.XmlResolver = Nothing
                    ' The file name is taken relative to the fixed project folder.
                    Dim fileName As String = "C:\FIMProject\" & params(0)
                    Try
                        xmlDoc.Load(fileName)
                    Catch ex As Exception
                        Throw New Exception(String.Format("Unable to load xml parameter file '{0}'", fileName))
                    End Try
                    ' The document root must be named VELBERIO. The first xpath is tried, then the
                    ' second only if the first finds nothing.
                    If xmlDoc.SelectSingleNode("VELBERIO") Is Nothing Then
                        Throw New Exception(String.Format("Node <{1}> is not in the root for the paramater file '{0}'", fileName, "VELBERIO"))
                    End If
                    Dim node1 As XmlNode
                    Try
                        node1 = xmlDoc.SelectSingleNode(params(1))
                    Catch ex As Exception
                        Throw New Exception(String.Format("Problem using xpath filter '{0}' from file '{1}' - {2}", params(1), fileName, ex.Message))
                    End Try
                    If node1 Is Nothing Then
                        Try
                            node1 = xmlDoc.SelectSingleNode(params(2))
                        Catch ex As Exception
                            Throw New Exception(String.Format("Problem using xpath filter '{0}' from file '{1}' - {2}", params(2), fileName, ex.Message))
                        End Try
                        If node1 Is Nothing Then
                            Throw New Exception(String.Format("Xpath filter '{0}'or '{1}' from file '{2}' returned nothing", params(1), params(2), fileName))
                        End If
                    End If
                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = node1.InnerText

                Case OpTypes.opNot
                    Dim index As Integer = 0
                    Dim params(2) As Object
                    For Each param As VELBERIOParseExpressionClass In Me.paramList
                        params(index) = param.evaluateNow.value
                        index += 1
                    Next
                    Dim v0 As Integer = params(0)
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    ' VB Not on an Integer flips all bits, so a true comparison (-1) gives 0 and 0
                    ' gives -1. Not(1=1) therefore yields 0.
                    returnVal.value = Not v0

                Case Else
                    ' A type with no case here is logged by name before the exception is thrown.
                    Dim tmpErrorMessage As String = "No code to handle this function yet: " & operatorType.ToString
                    log(tmpErrorMessage, LoggingClass.LoggingLevelEnum.Errors)
                    Throw New Exception()

            End Select

            Return returnVal
        End Function

        ''' <summary>
        ''' Accepts a List(Of String), which is returned as the same object, or a missing-attribute
        ''' placeholder string, which becomes an empty list. Any other string or type throws.
        ''' </summary>
        Private Function getListOfString(ByVal obj As Object) As List(Of String)
            Dim type As String = obj.GetType.ToString.ToLower
            If type = "system.string" Then
                Dim str As String = obj
                If str.StartsWith(NO_VALUE_PREFIX) Then
                    Return New List(Of String)
                End If
                Throw New Exception(String.Format("Expression cannot be converted to a list of strings- value'{0}'", str))
            ElseIf type = "system.collections.generic.list`1[system.string]" Then
                Return obj
            End If
            Throw New Exception(String.Format("Expression cannot be converted to a list of strings- type='{0}'", obj.GetType.ToString))
        End Function

        ''' <summary>
        ''' convert a date to  a date format where year=4digits, month=2digits, day=2digits, hour=2digits,second=2digits
        ''' </summary>
        Private Function convertDateToFIMFormat(ByVal dt As DateTime) As DateTime
            ' Printing with DATE_FORMAT and parsing back drops the fraction of a second, so
            ' 12:30:45.678 becomes 12:30:45. The result's Kind is Unspecified.
            Return DateTime.ParseExact(dt.ToString(DATE_FORMAT), DATE_FORMAT, CultureInfo.CurrentCulture.DateTimeFormat)
        End Function

        ''' <summary>
        ''' Read data from the FIMservice.
        ''' </summary>
        ''' <param name="objectTypeName">Type of data to be returned</param>
        ''' <param name="srchAttributeName">Seartch attribute name to filter on results</param>
        ''' <param name="srchAttributeValue">Value of search attribute to filter on results</param>
        ''' <param name="returnAttributeName">Attribute whose value is to be returned</param>
        Public Function readData(ByVal objectTypeName As String, ByVal srchAttributeName As String, ByVal srchAttributeValue As String, ByVal returnAttributeName As String) As String
            ' The client for the local resource management service is made on first use and kept
            ' on this node.
            If _getFIMData Is Nothing Then
                _getFIMData = New GetDataFromFIMClass("http://localhost:5725/ResourceManagementService")
            End If
            Return _getFIMData.readData(objectTypeName, srchAttributeName, srchAttributeValue, returnAttributeName)
        End Function

        ''' <summary>
        ''' Get the folder that holds the FIM service executable
        ''' </summary>
        Private Function getFIMSerrviceFolder() As String
            ' Takes the service's ImagePath, drops a leading quote and removes the last path
            ' segment, keeping a trailing backslash. A path such as D:\Svc\bin\svc.exe gives
            ' D:\Svc\bin\.
            Dim key As RegistryKey = getFIMerviceRegistryEntry()
            Dim path As String = key.GetValue("ImagePath").ToString
            If path.StartsWith(Chr(34)) Then
                path = path.Substring(1)
            End If
            Dim temp() As String = path.Split("\")
            Dim valueStr As String = ""
            For i As Integer = 0 To temp.Length - 2
                valueStr = valueStr + temp(i) + "\"
            Next
            Return valueStr
        End Function

        ''' <summary>
        ''' Generates a candidate string for a {0} type variable in the unique string generation algorithm for attempt nimber attemptIndex.
        '''
        ''' if the string contains a term "{0}[" followed by a series of track digits followed by a "]" then this bit is stripped out
        ''' </summary>
        ''' <param name="stringPart">String being used to create a new value witht he {0abc} modifies</param>
        ''' <param name="attemptIndex">Number of times this moifidfer has been used.</param>
        Private Function getUniqueStringStringCandidate(ByVal stringPart As String, ByVal attemptIndex As Integer) As String
            ' Builds the candidate for attempt attemptIndex from a base string. With a '{0}[n]'
            ' suffix, n is a length limit: the text before '{0}' is joined with the attempt number
            ' (none for attempt 0), and characters are cut from the end of that text until the
            ' whole fits. 'abcdef{0}[6]' gives 'abcdef' at attempt 0 and 'abcd12' at attempt 12.
            ' Without a suffix, a lone '{0}' gives the attempt plus one, and 'abc{0}' gives 'abc',
            ' then 'abc3' at attempt 3.
            Dim stringLengthLimit As Integer = 0
            If stringPart.Contains("{0}[") AndAlso stringPart.EndsWith("]") Then
                'Get the maximum length allowed for this value
                'number chars start *after* {0}[
                Dim location As Integer = stringPart.Length - 2
                Dim powerOf10 As Integer = 1
                Dim ch As Char
                ' Digits are read right to left, starting from the character before ']', each
                ' weighted by the next power of 10, until '[' is met. In 'x{0}[12]', the 2 counts
                ' 2 and the 1 counts 10.
                While True
                    If location < 1 Then
                        stringLengthLimit = 0
                    End If
                    ch = stringPart.Substring(location, 1)
                    If ch = "[" Then
                        Exit While
                    ElseIf (ch >= "0") AndAlso (ch <= "9") Then
                        stringLengthLimit = stringLengthLimit + (Asc(ch) - Asc("0")) * powerOf10
                        powerOf10 *= 10
                    Else
                        stringLengthLimit = 0
                    End If
                    location -= 1
                    ch = stringPart.Substring(location, 1)
                    If ch = "[" Then
                        Exit While
                    End If
                End While

                If stringLengthLimit = 0 Then
                    'no length declaration so just replace {0} with the index number
                    Return String.Format(stringPart, attemptIndex)
                Else
                    'now scale this value back from the maximum number of characters
                    Dim nonNumeric As String = stringPart.Substring(0, stringPart.IndexOf("{0}"))
                    Dim numberStr As String = ""
                    If attemptIndex <> 0 Then
                        numberStr = attemptIndex.ToString.Trim
                    End If
                    Dim newstring As String
                    Do
                        newstring = nonNumeric & numberStr
                        If newstring.Length <= stringLengthLimit Then
                            Exit Do
                        End If
                        ' If removing every character still leaves the number longer than the
                        ' limit, no candidate can fit, so this throws.
                        If nonNumeric.Length = 0 Then
                            Throw New Exception("Unable to form unique value for this string")
                        End If
                        nonNumeric = nonNumeric.Substring(0, nonNumeric.Length - 1)
                    Loop
                    Return newstring
                End If
            Else
                If stringPart = "{0}" Then
                    Return String.Format(stringPart, attemptIndex + 1)
                ElseIf attemptIndex = 0 Then
                    Return String.Format(stringPart, "")
                End If
            End If
            Return String.Format(stringPart, attemptIndex)
        End Function

        ''' <summary>
        ''' Create a unique string created from the template string in the parameter list
        ''' </summary>
        ''' <param name="ID">ID of the element (can be Nothing)</param>
        ''' <param name="stringType">Name of the type of string that needs to be generated. This is used by the generator to check for current names that exis in the FIM account take. e.g. SAMaccount name.</param>
        ''' <param name="stringBaseList">A list of strings that can be used to generate a unique string - this is evaluated in order of precidence.</param>
        ''' <param name="scavangeID">if true and ID is present and the incumbent table has an element with this ID for this string type, then use the incoming string if it has already been generated for this ID. This option is not safe for certian sting types.</param>
        ''' <remarks>Assumes that the unique strings are store in a sql server table called 'tblUniqueStringList' in a database called 'T4FIMdatabase':
        ''' Columns are :
        ''' stringType - string type - for example samAccountName - max length nvarcahr(50)
        ''' string - generated string - max length nvarchar(100)
        ''' ID - this is a ID of the object. If the ID is a guid then this should be stored without the {}. Max length nvarchar(50)
        ''' </remarks>
        Private Function generateUniqueString(ByVal ID As String, _
                ByVal stringType As String, _
                ByVal stringBaseList As Collection, _
                ByVal scavangeID As Boolean) As String
            ' Reserves a unique string by inserting candidates into tblUniqueStringList until one
            ' is accepted, trying base strings in order. A base string with '{0}' counts attempts
            ' from 0. One with '{1}' is rewritten to '{0}' and counts from 1, so its first try
            ' already carries '1'. One with neither is tried once. A primary key violation means
            ' the value is taken. With scavengeID and a real ID, a row already owned by the same
            ' ID is reused; otherwise the attempt number grows.
            Dim returnVal As String = Nothing
            Dim db As SqlConnection = Nothing
            Try
                Dim key As RegistryKey
                Try
                    key = getFIMerviceRegistryEntry()
                Catch ex As Exception
                    log(String.Format("Problem reading the FIMservice registry entry '{0}' - '{1}'", FIM_SERVICE_REGISTRY_PATH, ex.Message), LoggingClass.LoggingLevelEnum.Errors)
                    Throw
                End Try
                Dim str As String
                ' Unique strings live in a separate, fixed database on the same server as the
                ' service's database.
                Dim fimUniqueStringDatabase As String = "T4FIMdatabase"
                Dim fimDatabaseServer As String = getFIMserviceDatabaseServer()
                Dim fimserviceAccountName As String = getFIMserviceAccountName()
                str = String.Format("Initial Catalog={0}; Data Source={1}; Integrated Security=SSPI;", _
                    fimUniqueStringDatabase, _
                    fimDatabaseServer)
                Try
                    db = New SqlConnection(str)
                    db.Open()
                Catch ex As Exception
                    Dim errorMessage As String = String.Format("Problem opening connection for generateUniqueString '{0}' - '{1}'", str, ex.Message) & vbCrLf
                    errorMessage = errorMessage & String.Format("Please ensure that a) the database exists, b) the account '{0}' has db_datawriter and db_datareader to the database", fimserviceAccountName, ex.Message) & vbCrLf
                    errorMessage = errorMessage & String.Format("See '{0}' for the SQL script to create the database and table", SQL_SCRIPT_FILE_NAME) & vbCrLf
                    log(errorMessage, LoggingClass.LoggingLevelEnum.Errors)
                    ' Before the exception is rethrown, the setup script on disk gets the service
                    ' account name written into it.
                    UpdateCreateUniqueStringFile()
                    Throw
                End Try
                ' One parameterised INSERT is reused; only @string changes between attempts.
                Dim com1 As New SqlCommand("INSERT INTO tblUniqueStringList (stringType, string, ID) VALUES (@stringType,@string,@ID)", db)
                com1.Parameters.AddWithValue("@string", "")
                com1.Parameters.AddWithValue("@stringType", stringType)
                com1.Parameters.AddWithValue("@ID", ID)

                For Each item As Object In stringBaseList
                    Dim stringPart As String = item
                    Dim stringIndex As Integer
                    If stringPart.Contains("{0}") Then
                        stringIndex = 0
                    ElseIf stringPart.Contains("{1}") Then
                        stringIndex = 1
                        stringPart = stringPart.Replace("{1}", "{0}")
                    Else
                        stringIndex = -1
                    End If
                    While True
                        Dim newStringDB As String = ""
                        If stringIndex < 0 Then
                            newStringDB = stringPart
                        Else
                            If stringIndex > 999999 Then
                                Throw New Exception(String.Format("generateUniqueString: maximum number of attempts ({0}) to make {1} unique exceeded.", 999999, stringPart))
                            End If
                            newStringDB = getUniqueStringStringCandidate(stringPart, stringIndex)
                        End If
                        Try
                            com1.Parameters("@string").Value = newStringDB
                            ' One affected row means the candidate was free and is now reserved
                            ' for this type and ID.
                            If com1.ExecuteNonQuery = 1 Then
                                returnVal = newStringDB
                                Exit For
                            End If
                        Catch ex As Exception
                            ' A taken value is recognised by the start of the SQL Server error
                            ' message for a primary key violation. Any other error is logged with
                            ' a pointer to the setup script and rethrown.
                            If ex.Message.StartsWith("Violation of PRIMARY KEY constraint") Then
                                'extension method needs to ensure that this does not keep calling generate unique string if the existing record contains the same string name but for a different ID.
                                If ID.StartsWith(NO_VALUE_PREFIX) Then
                                    'Do nothing
                                ElseIf scavangeID Then
                                    'Double check that it was this ID that threw the exception and the record was not from another ID
                                    Dim sqlQuery As String = String.Format("SELECT COUNT(*)" & _
                                                                           "FROM [{0}].[dbo].[tblUniqueStringList] where (stringType=@stringType and string=@string and ID=@ID)", "T4FIMdatabase")
                                    ' With scavenging on, a row with the same type, string and ID
                                    ' means this ID already owns the value, so that value is
                                    ' returned instead of a new one.
                                    Dim existingElement As New SqlCommand(sqlQuery, db)
                                    existingElement.Parameters.AddWithValue("@string", newStringDB)
                                    existingElement.Parameters.AddWithValue("@stringType", stringType)
                                    existingElement.Parameters.AddWithValue("@ID", ID)
                                    Dim count As Integer = existingElement.ExecuteScalar
                                    If count = 1 Then
                                        'Already created
                                        returnVal = newStringDB
                                        Exit For
                                    End If
                                End If
                            Else
                                Dim errorMessage As String = String.Format("generateUniqueString: Problem inserting  row into the table '{0}' - '{1}'", com1.CommandText, ex.Message) & vbCrLf
                                errorMessage = errorMessage & String.Format("generateUniqueString: See '{0}' for the SQL script to create the database and table", SQL_SCRIPT_FILE_NAME) & vbCrLf
                                log(errorMessage, LoggingClass.LoggingLevelEnum.Errors)
                                UpdateCreateUniqueStringFile()
                                Throw
                            End If
                        End Try
                        ' Only numbered base strings advance. A fixed string that is taken ends
                        ' its While, and the For moves on to the next base string.
                        If stringIndex >= 0 Then
                            stringIndex += 1
                        Else
                            Exit While
                        End If
                    End While
                Next


            Catch ex As Exception
                log(String.Format("generateUniqueString returned an error - '{0}' - '{1}'", ex.Message, ex.StackTrace), LoggingClass.LoggingLevelEnum.Errors)
                Throw
            Finally
                If db IsNot Nothing Then
                    db.Close()
                End If
                ' When no value was reserved, the Finally throws, so callers get either a string
                ' or an exception.
                If returnVal Is Nothing Then
                    log(String.Format("generateUniqueString could not find a unique string for '{0}' '{1}'.", stringType, stringBaseList), LoggingClass.LoggingLevelEnum.Errors)
                    Throw New Exception(String.Format("generateUniqueString could not find a unique string for '{0}' '{1}'.", stringType, stringBaseList))
                End If
            End Try
            Return returnVal
        End Function

        ''' <summary>
        ''' UPdate the SQL create unique string file to contain the account name for this server
        ''' </summary>
        Public Sub UpdateCreateUniqueStringFile()
            ' Replaces the placeholder in the SQL setup script with the service account name and
            ' writes the file back. After one rewrite the placeholder is gone, so later calls
            ' leave the file alone. A missing file and any read or write error are ignored.
            Dim sr1 As StreamReader = Nothing
            Dim sw As StreamWriter = Nothing
            Try
                Dim fileName As String = "C:\FIMProject\" & SQL_SCRIPT_FILE_NAME
                If File.Exists(fileName) Then
                    sr1 = New StreamReader(fileName)
                    Dim value1 As String = sr1.ReadToEnd()
                    sr1.Close()
                    sr1 = Nothing
                    If value1.Contains(FIM_SERVICE_ACCOUNT_NAME_IN_SQL_SCRIPT) Then
                        value1 = value1.Replace(FIM_SERVICE_ACCOUNT_NAME_IN_SQL_SCRIPT, getFIMserviceAccountName)
                        ' False overwrites the file rather than appending to it.
                        sw = New StreamWriter(fileName, False)
                        sw.Write(value1)
                    End If
                End If
            Catch ex As Exception

            Finally
                Try
                    If sr1 IsNot Nothing Then
                        sr1.Close()
                    End If
                    If sw IsNot Nothing Then
                        sw.Close()
                    End If
                Catch ex As Exception

                End Try
            End Try
        End Sub
#End Region

#Region "Helper funcitons called by other instance functions"
        ''' <summary>
        ''' Converts a node between Integer and String in place; any other pairing throws.
        ''' </summary>
        Private Function convertType(ByVal node As ExpressionParserNode, ByVal newType As AttributeTypeEnum) As Object
            Select Case node.ValueType
                Case AttributeTypeEnum.Integer
                    Select Case newType
                        Case AttributeTypeEnum.Integer
                            Return node
                        Case AttributeTypeEnum.String
                            Try
                                node.ValueType = AttributeTypeEnum.String
                                node.value = Convert.ToString(node.value)
                                Return node
                            Catch ex As Exception
                                Throw New Exception(String.Format("Unable to convert '{0}' from {1} to {2}", node.value, "Integer", "String"))
                            End Try
                        Case Else
                            Throw New Exception(String.Format("Unexpected return type '{0}' for convertType", nodeType.ToString))
                    End Select
                Case AttributeTypeEnum.String
                    Select Case newType
                        Case AttributeTypeEnum.Integer
                            Try
                                node.ValueType = AttributeTypeEnum.Integer
                                node.value = Convert.ToInt64(node.value)
                                Return node
                            Catch ex As Exception
                                Throw New Exception(String.Format("Unable to convert '{0}' from {1} to {2}", node.value, "String", "Integer"))
                            End Try
                        Case AttributeTypeEnum.String
                            Return node
                        Case Else
                            Throw New Exception(String.Format("Unexpected return type '{0}' for convertType", nodeType.ToString))
                    End Select
                Case Else
                    Throw New Exception(String.Format("Unexpected return type '{0}' for convertType", node.ValueType.ToString))
            End Select
        End Function

        ''' <summary>
        ''' convert 2 values into type so a comparison or concatination can occur
        ''' </summary>
        Private Sub convertToCommonType(ByRef Left As VELBERIOParseExpressionClass.ExpressionParserNode, ByRef Right As VELBERIOParseExpressionClass.ExpressionParserNode)
            ' Makes the right operand match the left one's type. An Integer left side converts the
            ' right with convertToInt, and a String left side converts it with convertToString.
            ' Any other left tag with differing types throws, and equal tags are left alone. The
            ' direction matters: 5 = '05' turns '05' into 5 and is true, while '05' = 5 turns 5
            ' into '5' and is false.
            If Left.ValueType = Right.ValueType Then
                'Do nothing
            Else
                Select Case Left.ValueType
                    Case AttributeTypeEnum.Integer
                        'copare string with integer
                        Right = convertToInt(Right)
                    Case AttributeTypeEnum.String
                        Right = convertToString(Right)
                    Case Else
                        Throw New Exception(String.Format("Unable to convert value '{0}' from '{1}' to '{2}'", Right.value, Right.ValueType.ToString, Left.ValueType.ToString))
                End Select
            End If
        End Sub
#End Region

#Region "Eval functions"

        ''' <summary>
        ''' calcate value of a maths operator from an infix tree and type of operator
        ''' </summary>
        ''' <returns>value</returns>
        Private Function eval_Operator() As ExpressionParserNode
            ' Evaluates an operator node. Both branches are evaluated first, except for AndAlso
            ' and OrElse, which evaluate them inside their own cases. '&' joins the string forms,
            ' so 1 & 'a' gives '1a'. Comparisons first bring both sides to a common type.
            ' Arithmetic converts both sides with convertToInt, so '2' + 3 gives 5. And, Or and
            ' Xor work bitwise on toInteger values, which suits comparison results of -1 and 0.
            Dim returnVal As New ExpressionParserNode
            Dim Left As ExpressionParserNode = Nothing
            Dim Right As ExpressionParserNode = Nothing

            If nodeType = SymbolTypes.Operator And (operatorType = OpTypes.opAndAlso Or operatorType = OpTypes.opOrElse) Then
                'Do nothing
            Else
                If leftBranch IsNot Nothing Then
                    Left = leftBranch.evaluateNow()
                End If
                If rightBranch IsNot Nothing Then
                    Right = rightBranch.evaluateNow()
                End If
            End If

            Select Case operatorType
                Case OpTypes.opStrAdd
                    'Convert the constants to either a string or an int
                    returnVal.ValueType = AttributeTypeEnum.String
                    returnVal.value = convertToString(Left).value & convertToString(Right).value
                Case OpTypes.opEqual
                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    convertToCommonType(Left, Right)
                    returnVal.value = (Left.value = Right.value)
                Case OpTypes.opLessThan
                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    convertToCommonType(Left, Right)
                    returnVal.value = (Left.value < Right.value)
                Case OpTypes.opLessEqual
                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    convertToCommonType(Left, Right)
                    returnVal.value = (Left.value <= Right.value)
                Case OpTypes.opGreaterThan
                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    convertToCommonType(Left, Right)
                    returnVal.value = (Left.value > Right.value)
                Case OpTypes.opGreaterEqual
                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    convertToCommonType(Left, Right)
                    returnVal.value = (Left.value >= Right.value)
                Case OpTypes.opNotEqual
                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    convertToCommonType(Left, Right)
                    returnVal.value = (Left.value <> Right.value)
                Case OpTypes.opNot
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    returnVal.value = Not Right.value
                Case OpTypes.opAdd
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    returnVal.value = convertToInt(Left).toInteger + convertToInt(Right).toInteger
                Case OpTypes.opMinus
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    ' A leading minus builds a node with no left branch, so Left is Nothing and
                    ' the right value is negated.
                    If Left Is Nothing Then
                        returnVal.value = -convertToInt(Right).value
                    Else
                        returnVal.value = convertToInt(Left).value - convertToInt(Right).value
                    End If
                Case OpTypes.opDivide
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    returnVal.value = convertToInt(Left).value / convertToInt(Right).value
                Case OpTypes.opModulus
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    ' 10 Mod 3 gives 1.
                    returnVal.value = convertToInt(Left).toInteger Mod convertToInt(Right).toInteger
                Case OpTypes.opTimes
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    returnVal.value = convertToInt(Left).toInteger * convertToInt(Right).toInteger
                Case OpTypes.opPower
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    returnVal.value = convertToInt(Left).value ^ convertToInt(Right).value
                Case OpTypes.opXor
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    returnVal.value = leftBranch.evaluateNow.toInteger Xor Right.toInteger
                Case OpTypes.opAnd
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    returnVal.value = leftBranch.evaluateNow.toInteger And rightBranch.evaluateNow.toInteger
                Case OpTypes.opAndAlso
                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    ' VB OrElse stops after the left side when it is 0, so the right branch is not
                    ' evaluated when the left is false.
                    returnVal.value = If((leftBranch.evaluateNow.toInteger = 0) OrElse (rightBranch.evaluateNow.toInteger = 0), False, True)
                Case OpTypes.opOr
                    returnVal.ValueType = AttributeTypeEnum.Integer
                    returnVal.value = (leftBranch.evaluateNow.toInteger Or rightBranch.evaluateNow.toInteger)
                Case OpTypes.opOrElse
                    returnVal.ValueType = AttributeTypeEnum.Boolean
                    ' AndAlso here skips the right branch when the left side is nonzero, so OrElse
                    ' gives True without evaluating it.
                    returnVal.value = If((leftBranch.evaluateNow.toInteger = 0) AndAlso (rightBranch.evaluateNow.toInteger = 0), False, True)
            End Select
            Return returnVal
        End Function

        Private Function eval_Lookup() As ExpressionParserNode
            Dim returnVal As New ExpressionParserNode
            returnVal.ValueType = AttributeTypeEnum.Boolean
            returnVal.value = False

            Dim items As Integer = 0
            Dim values(2) As VELBERIOParseExpressionClass
            For Each param As VELBERIOParseExpressionClass In Me.paramList
                values(items) = param
                items += 1
            Next
            Dim variableValue As String = values(1).evaluateNow.value

            If values(0).nodeType <> SymbolTypes.Variable Then
                Throw New Exception("Lookup only takes variables as parameters")
            End If
            Dim targetVariable As String = values(0).NodeValue

            Return returnVal
        End Function

        ''' <summary>
        ''' evaluate if ISPresent - test for valid value for all variables in the list
        ''' if any variables do not have a value, then the return value also will not have a value
        ''' </summary>
        Private Function eval_IsPresent() As ExpressionParserNode
            ' Returns True only when every argument counts as present, and stops at the first one
            ' that does not; each argument must be a bare variable. A pending delete in the
            ' request table makes it absent, and any other pending update leaves the result
            ' unchanged. Otherwise the name must appear, compared case-insensitively, among the
            ' target's property names; with no target it is absent.
            Dim returnVal As New ExpressionParserNode
            returnVal.ValueType = AttributeTypeEnum.Boolean
            returnVal.value = True


            For Each param As VELBERIOParseExpressionClass In Me.paramList
                If param.nodeType <> SymbolTypes.Variable Then
                    Throw New Exception("IsPresent only takes variables as parameters")
                End If
                If mRequestForModificationList.Contains(param.NodeValue.ToLower) Then
                    Dim request As WorkflowPart.RequestUpdate = mRequestForModificationList(param.NodeValue.ToLower)
                    If request.modificationType = WorkflowPart.RequestUpdate.modificationTypeEnum.delete Then
                        returnVal.value = False
                        Exit For
                    End If
                Else
                    Dim present As Boolean = False
                    If mTarget IsNot Nothing Then
                        For Each item As String In mTarget.PropertyNames
                            If item.ToLower = param.NodeValue.ToLower Then
                                present = True
                                Exit For
                            End If
                        Next
                    End If
                    returnVal.value = present
                    If Not present Then
                        Exit For
                    End If
                End If
            Next
            Return returnVal
        End Function

#End Region

    End Class


End Namespace
