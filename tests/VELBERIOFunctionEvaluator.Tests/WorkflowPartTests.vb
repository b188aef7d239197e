Imports Xunit
Imports HostStandIns
Imports Microsoft.ResourceManagement.WebServices.WSResourceManagement
Imports Microsoft.ResourceManagement.Workflow.Activities

''' <summary>
''' WorkflowPart run for a request on a target, loaded and started as the
''' example service host does it.
''' </summary>
Public Class WorkflowPartTests

    ''' <summary>
    ''' Object IDs for the target person and the manager. The manager's ID is also the value of the
    ''' target's Manager reference attribute.
    ''' </summary>
    Private Const JOHN_ID As String = "7f3c2a10-0000-4000-8000-000000000001"
    Private Const MARY As String = "7f3c2a10-0000-4000-8000-000000000002"
    ''' <summary>
    ''' The control file holds the trace logging level. Tests create, edit and delete it under this
    ''' name in the test folder.
    ''' </summary>
    Private Const CONTROL_FILE As String = "C:\FIMProject\T4FIMcontrolFile.xml"

    ''' <summary>
    ''' This constructor only enters the folder. Database settings come from the Registry element of
    ''' each host input.
    ''' </summary>
    Public Sub New()
        TestFolder.Enter()
    End Sub

    ''' <summary>
    ''' Runs the activity on John Smith (manager Mary Jones) with the given settings and request
    ''' parameters; returns the workflow and the fault, if any.
    ''' </summary>
    Private Shared Function RunHost(functionText As String, destinationType As String, destination As String,
                                    Optional requestParameters As String = "", Optional operation As String = "Put",
                                    Optional enabled As Boolean = True, Optional actionWorkflow As Boolean = True,
                                    Optional ByRef fault As Exception = Nothing) As SequentialWorkflow
        ' Host input with the registry values, two person resources, one request and the activity
        ' settings. The placeholders are: 0 target ID, 1 manager ID, 2 operation, 3 a new action
        ' workflow ID or empty, 4 request parameters, 5 enabled, 6 to 8 destination type,
        ' destination and function. The function is escaped so quotes and ampersands survive
        ' inside the single-quoted attribute. The target's display name carries an escaped
        ' ampersand for the unescaping test.
        Dim input As String = String.Format(
            "<ServiceHost xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" &
            "<Registry DatabaseServer='np:unreachable' DatabaseName='FIMService' objectName='FIM\svc' ImagePath='C:\FIM\Service\Service.exe' />" &
            "<Resource ObjectID='{0}' ObjectType='Person'><Attribute Name='DisplayName'>John &amp; Sons</Attribute>" &
            "<Attribute Name='FirstName'>John</Attribute><Attribute Name='LastName'>Smith</Attribute>" &
            "<Attribute Name='Manager' Type='Reference'>{1}</Attribute>" &
            "<Attribute Name='ProxyAddresses' Type='List'><Value>a</Value><Value>B</Value></Attribute></Resource>" &
            "<Resource ObjectID='{1}' ObjectType='Person'><Attribute Name='DisplayName'>Mary Jones</Attribute>" &
            "<Attribute Name='Email'>mary@x.com</Attribute></Resource>" &
            "<Request Operation='{2}' Target='{0}' ActionWorkflowInstances='{3}'>{4}</Request>" &
            "<Activity WorkflowEnabled='{5}' LogMessage='workflow test' DestinationType='{6}' Destination='{7}' Function='{8}' />" &
            "</ServiceHost>",
            JOHN_ID, MARY, operation, If(actionWorkflow, Guid.NewGuid.ToString, ""), requestParameters, enabled,
            destinationType, destination, Security.SecurityElement.Escape(functionText))
        ' WriteFile re-enters the test folder before writing, so Load reads the same relative
        ' file.
        TestFolder.WriteFile("host-input.xml", input)
        ' Tests later read the resources back through ServiceStore.Resources to see what the run
        ' wrote.
        Dim workflow As SequentialWorkflow = ServiceHost.ServiceHostProgram.Load("host-input.xml")
        ' This reset stops a fault from an earlier call with the same variable from carrying over.
        fault = Nothing
        ' Any exception from the run is captured instead of failing the test, so tests can check
        ' its message. The workflow is returned either way.
        Try
            System.Workflow.ComponentModel.Activity.Run(workflow)
        Catch ex As Exception
            fault = ex
        End Try
        Return workflow
    End Function

    ''' <summary>
    ''' Shortcut for the WorkflowData destination under the key "result". It asserts the run did not
    ''' fault and returns what the activity stored.
    ''' </summary>
    Private Shared Function RunToWorkflowData(functionText As String, Optional requestParameters As String = "",
                                              Optional operation As String = "Put", Optional actionWorkflow As Boolean = True) As Object
        Dim fault As Exception = Nothing
        Dim workflow As SequentialWorkflow = RunHost(functionText, "WorkflowData", "result", requestParameters, operation, True, actionWorkflow, fault)
        Assert.Null(fault)
        Return workflow.WorkflowDictionary("result")
    End Function

    ''' <summary>
    ''' Builds one RequestParameter element. A Nothing type leaves out Value, giving a parameter
    ''' with no value, and a Nothing mode leaves out Mode. For example, Parameter("A", "Insert",
    ''' "xsd:string", "x") yields Operation Modify, Mode Insert and a string Value of x.
    ''' </summary>
    Private Shared Function Parameter(name As String, mode As String, Optional type As String = Nothing, Optional value As String = Nothing, Optional operation As String = "Modify") As String
        Dim valueXml As String = If(type Is Nothing, "", String.Format("<Value xsi:type='{0}'>{1}</Value>", type, value))
        Return String.Format("<RequestParameter><PropertyName>{0}</PropertyName><Operation>{1}</Operation>{2}{3}</RequestParameter>",
                             name, operation, If(mode Is Nothing, "", "<Mode>" & mode & "</Mode>"), valueXml)
    End Function

    ''' <summary>
    ''' Reads the target back from the store after a run, so assertions see what the activity wrote.
    ''' </summary>
    Private Shared Function John() As ResourceType
        Return ServiceStore.Resources(New Guid(JOHN_ID))
    End Function

    ''' <summary>
    ''' Makes an extra person with a fresh ObjectID. Nothing leaves DisplayName unset.
    ''' </summary>
    Private Shared Function OtherPerson(displayName As String) As ResourceType
        Dim person As New ResourceType
        person("ObjectID") = New Microsoft.ResourceManagement.WebServices.UniqueIdentifier(Guid.NewGuid)
        person("ObjectType") = "Person"
        If displayName IsNot Nothing Then person("DisplayName") = displayName
        Return person
    End Function

    ''' <summary>
    ''' The trace file name is built from today's date. The result is empty when no trace was
    ''' written.
    ''' </summary>
    Private Shared Function TraceText() As String
        Dim name As String = String.Format("C:\FIMProject\logs\{0}-trace.txt", Now.ToString("yyyy-MM-dd"))
        Return If(IO.File.Exists(name), IO.File.ReadAllText(name), "")
    End Function

    <Fact>
    Public Sub TargetSingleValueIsWrittenAsTheTargetSpellsIt()
        ' The destination is given in lower case, but the value is written under the target's own
        ' spelling "LastName". No "lastname" attribute is added.
        RunHost("Toupper(LastName) & ', ' & FirstName", "Target", "lastname")
        Assert.Equal("SMITH, John", John()("LastName"))
        Assert.Null(John()("lastname"))
    End Sub

    <Fact>
    Public Sub WorkflowDataDestination()
        Dim fault As Exception = Nothing
        Dim workflow As SequentialWorkflow = RunHost("Left(FirstName, 2)", "WorkflowData", "short", fault:=fault)
        Assert.Null(fault)
        Assert.Equal("Jo", workflow.WorkflowDictionary("short"))
        Assert.Equal("John", John()("FirstName"))
    End Sub

    <Fact>
    Public Sub TargetMultiValueInsertsMissingAndRemovesExtraValues()
        ' Removing 'A' drops "a", so matching ignores case. The target then gets "c" inserted and
        ' "a" removed, leaving {"B", "c"}.
        RunHost("AppendValueToList(RemoveValueFromList(ProxyAddresses, 'A'), 'c')", "Target", "proxyaddresses")
        Assert.Equal({"B", "c"}, CType(John()("ProxyAddresses"), List(Of String)).ToArray)
    End Sub

    <Fact>
    Public Sub NoDifferenceFallsToWorkflowData()
        ' The result matches the target's list apart from case. The target is left as it was, and
        ' the value goes to workflow data under the destination name.
        Dim workflow As SequentialWorkflow = RunHost("AppendValueToList(ProxyAddresses, 'b')", "Target", "ProxyAddresses")
        Assert.Equal({"a", "B"}, CType(John()("ProxyAddresses"), List(Of String)).ToArray)
        Assert.Equal({"a", "b"}, CType(workflow.WorkflowDictionary("ProxyAddresses"), List(Of String)).ToArray)
    End Sub

    <Fact>
    Public Sub RequestValuesOfEachTypeFeedTheFunction()
        ' One parameter for each value type converted here: string, boolean, dateTime, guid,
        ' base64Binary and long.
        Dim parameters As String = Parameter("Department", "Modify", "xsd:string", "Sales") &
            Parameter("Active", "Modify", "xsd:boolean", "True") &
            Parameter("Hired", "Modify", "xsd:dateTime", "2024-01-31T12:30:45.123Z") &
            Parameter("Manager", "Modify", "q1:guid", MARY) &
            Parameter("Photo", "Modify", "xsd:base64Binary", "AQID") &
            Parameter("Count", "Modify", "xsd:long", "42")
        ' Each request value is read under its parameter name. Count + 1 shows the long arrives as
        ' a number (42 + 1 = 43), and Mode Modify gives RequestType "modify".
        Dim result As String = CStr(RunToWorkflowData("Department & '|' & ToString(Active) & '|' & FormatDate(Hired, 'yyyy-MM-dd HH:mm:ss') & '|' & ToString(RequestValue(Manager)) & '|' & RequestType(Photo) & '|' & ToString(Count + 1)", parameters))
        Assert.Equal("Sales|True|2024-01-31 12:30:45|" & MARY & "|modify|43", result)
    End Sub

    <Fact>
    Public Sub ModesAndDeletesGiveTheRequestType()
        ' Mode maps to request type: Insert gives add, Modify gives modify, Remove gives delete
        ' and Add gives add. FirstName with no value gives delete, E with no Mode under Create
        ' gives add, and LastName, absent from the request, gives none. IsPresent(FirstName) is
        ' then False.
        Dim parameters As String = Parameter("A", "Insert", "xsd:string", "x") & Parameter("B", "Modify", "xsd:string", "x") &
            Parameter("C", "Remove", "xsd:string", "x") & Parameter("D", "Add", "xsd:string", "x") &
            Parameter("FirstName", "Modify") & Parameter("E", Nothing, "xsd:string", "x", "Create")
        Dim result As String = CStr(RunToWorkflowData("RequestType(A) & RequestType(B) & RequestType(C) & RequestType(D) & RequestType(FirstName) & RequestType(E) & RequestType(LastName) & ToString(IsPresent(FirstName))", parameters))
        Assert.Equal("addmodifydeleteadddeleteaddnoneFalse", result)
    End Sub

    <Fact>
    Public Sub RequestValueFallsBackToTheTargetAndUnknownModesFail()
        ' With no request parameter, RequestValue reads the target's own value.
        Assert.Equal("Smith", RunToWorkflowData("RequestValue(LastName)"))
        Dim fault As Exception = Nothing
        ' "Replace" is not a handled mode, so the run faults.
        RunHost("FirstName", "WorkflowData", "result", Parameter("A", "Replace", "xsd:string", "x"), fault:=fault)
        Assert.NotNull(fault)
        ' A value type with no conversion faults with a message naming the type.
        RunHost("FirstName", "WorkflowData", "result", Parameter("A", "Modify", "xsd:decimal", "1"), fault:=fault)
        Assert.StartsWith("No code for attribute conversion for type 'xsd:decimal'", fault.Message)
    End Sub

    <Fact>
    Public Sub CreateWithoutActionWorkflowInstancesSkipsTheTargetRead()
        ' A Create request with an empty ActionWorkflowInstances does not read the target, so
        ' FirstName is absent. With an instance ID the target is read and FirstName is present.
        Assert.Equal("False", RunToWorkflowData("ToString(IsPresent(FirstName))", "", "Create", False))
        Assert.Equal("True", RunToWorkflowData("ToString(IsPresent(FirstName))", "", "Create", True))
    End Sub

    <Fact>
    Public Sub TargetLookupsAreResolvedAndUnescaped()
        ' [//Target/...] lookups resolve against the target. The escaped "&amp;" comes back as
        ' "&", and a missing attribute gives the "#No value for ...#" text.
        Assert.Equal("John & Sons / #No value for Nickname#", RunToWorkflowData("[//Target/DisplayName] & ' / ' & [//Target/Nickname]"))
    End Sub

    <Fact>
    Public Sub ReferencesReadTheReferencedObject()
        ' A path such as Manager/DisplayName follows the reference and reads the referenced
        ' person's attributes.
        Assert.Equal("Mary Jones <mary@x.com>", RunToWorkflowData("Manager/DisplayName & ' <' & Manager/Email & '>'"))
        Dim fault As Exception = Nothing
        ' A path through a non-reference attribute faults.
        RunHost("FirstName/DisplayName", "WorkflowData", "result", fault:=fault)
        Assert.StartsWith("Attribute FirstName is not a reference attribute", fault.Message)
    End Sub

    <Fact>
    Public Sub DisabledActivityOnlyLogs()
        ' The Information level lets the disabled activity's log line reach the trace. The file is
        ' deleted after the run so later tests start without it.
        IO.File.WriteAllText(CONTROL_FILE, "<VELBERIO><FenvaRa_Function_Evaluator><LoggingLevel>Information</LoggingLevel></FenvaRa_Function_Evaluator></VELBERIO>")
        Dim fault As Exception = Nothing
        ' Error('evaluated') would fault if it ran. A null fault and an unchanged first name show
        ' that a disabled activity does not evaluate its function.
        Dim workflow As SequentialWorkflow = RunHost("Error('evaluated')", "Target", "FirstName", enabled:=False, fault:=fault)
        IO.File.Delete(CONTROL_FILE)
        Assert.Null(fault)
        Assert.Equal("John", John()("FirstName"))
        Assert.Contains("workflow test: Activity disabled", TraceText)
    End Sub

    <Fact>
    Public Sub FaultsEndTheWorkflowWithTheirMessage()
        Dim fault As Exception = Nothing
        ' Error() inside If ends the workflow with exactly its message and leaves the target
        ' unchanged.
        RunHost("If(IsPresent(LastName), Error('employeeID missing'), 'x')", "Target", "FirstName", fault:=fault)
        Assert.Equal("employeeID missing", fault.Message)
        Assert.Equal("John", John()("FirstName"))
        ' The parse error for an unknown function becomes the fault.
        RunHost("Foo(1)", "Target", "FirstName", fault:=fault)
        Assert.StartsWith("Error: Unknown function: Foo", fault.Message)
    End Sub

    <Fact>
    Public Sub ControlFileIsCreatedAndSetsTheTraceLevel()
        ' With no control file, the run creates one at the Errors level, and at that level the
        ' function value is not traced.
        IO.File.Delete(CONTROL_FILE)
        ' A unique marker, so trace text from other runs cannot match.
        Dim marker As String = Guid.NewGuid.ToString
        RunHost("'" & marker & "'", "WorkflowData", "result")
        Dim saved As String = IO.File.ReadAllText(CONTROL_FILE)
        Assert.Contains("<!-- Valid settings are: Errors, Warning, Information -->", saved)
        Assert.Contains("<LoggingLevel>Errors</LoggingLevel>", saved)
        Assert.DoesNotContain(marker, TraceText)
        ' Switching to Information makes the same run write the function value to the trace.
        IO.File.WriteAllText(CONTROL_FILE, saved.Replace(">Errors<", ">Information<"))
        RunHost("'" & marker & "'", "WorkflowData", "result")
        IO.File.Delete(CONTROL_FILE)
        Assert.Contains("workflow test: Function value='" & marker & "'", TraceText)
    End Sub

    <Fact>
    Public Sub ExtensionFunctionsLoadFromTheListedAssemblies()
        ' Copies the test extension assembly into the service folder named by ImagePath in the
        ' host registry element, then lists it in the extensions file.
        Dim extension As String = GetType(TestExtension.GreetingExtension).Assembly.Location
        IO.File.Copy(extension, "C:\FIM\Service\TestExtension.dll", True)
        TestFolder.WriteFile("C:\FIMProject\VELBERIO.FunctionExtensions.xml", "<VELBERIO><Extension>TestExtension.dll</Extension></VELBERIO>")
        IO.File.SetLastWriteTime("C:\FIMProject\VELBERIO.FunctionExtensions.xml", Now.AddMinutes(-1))
        Assert.Equal("Hello John", RunToWorkflowData("Greet(FirstName)"))
        ' A result of nothing is written to the target too: it clears the attribute.
        Dim fault As Exception = Nothing
        RunHost("Greet('')", "Target", "FirstName", fault:=fault)
        Assert.Null(fault)
        Assert.Null(John()("FirstName"))
        ' An extensions file that lists nothing drops Greet, so it becomes an unknown function.
        TestFolder.WriteFile("C:\FIMProject\VELBERIO.FunctionExtensions.xml", "<VELBERIO />")
        RunHost("Greet(FirstName)", "WorkflowData", "result", fault:=fault)
        Assert.StartsWith("Error: Unknown function: Greet", fault.Message)
    End Sub

    <Fact>
    Public Sub ReadDataAndObjectsThroughTheAutomationExport()
        ' The lookup value matches without regard to case: 'mary jones' finds the manager.
        Assert.Equal("mary@x.com", RunToWorkflowData("ReadData('Person', 'DisplayName', 'mary jones', 'Email')"))
        ' Mary comes after a Person without a DisplayName and before a second Mary Jones.
        Dim maryJones As ResourceType = ServiceStore.Resources(New Guid(MARY))
        ServiceStore.Resources.Remove(New Guid(MARY))
        ServiceStore.Resources(Guid.NewGuid) = OtherPerson(Nothing)
        ServiceStore.Resources(New Guid(MARY)) = maryJones
        ServiceStore.Resources(Guid.NewGuid) = OtherPerson("Mary Jones")
        ' Called directly, readData returns the manager's Email even though a second person with
        ' the same display name comes later in the store.
        Dim data As New GetDataFromFIMClass()
        Assert.Equal("mary@x.com", data.readData("Person", "DisplayName", "Mary Jones", "Email"))
        ' getObjects maps display name to object ID. The person with no display name is left out,
        ' and the later duplicate does not replace the earlier entry, so the count is 2 and the
        ' manager's ID is kept.
        Dim objects As Hashtable = data.getObjects("Person")
        Assert.Equal(MARY, objects("Mary Jones"))
        Assert.Equal(2, objects.Count)
        Dim fault As Exception = Nothing
        ' A lookup with no match faults, naming the object type, attribute and value.
        RunHost("ReadData('Person', 'DisplayName', 'nobody', 'Email')", "WorkflowData", "result", fault:=fault)
        Assert.StartsWith("Could not find object type 'Person' where 'DisplayName'='nobody'", fault.Message)
    End Sub

End Class
