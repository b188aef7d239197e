' Example host that plays the FIM Service: reads an input file (registry values, resources, the
' request and the activity's settings), sets the FIMService registry key, runs a SequentialWorkflow
' holding a WorkflowPart with the workflow engine stand-in and prints the target afterwards, the
' WorkflowData and any fault.
Imports System.Xml
Imports Microsoft.Win32
Imports HostStandIns
Imports Microsoft.ResourceManagement.WebServices
Imports Microsoft.ResourceManagement.WebServices.WSResourceManagement
Imports Microsoft.ResourceManagement.Workflow.Activities
Imports VELBERIO.FunctionEvaluator

Public Module ServiceHostProgram

    ''' <summary>
    ''' Returns 2 for a wrong argument count, 1 when the workflow faulted and 0 otherwise. The
    ''' target and WorkflowData are printed in both of the last two cases, so the state a failing
    ''' run left behind can still be inspected.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: ServiceHost.exe <input.xml>")
            Return 2
        End If
        Dim workflow As SequentialWorkflow = Load(args(0))
        Dim fault As Exception = Nothing
        Try
            ' Run executes the whole tree synchronously on this thread. Any exception that no
            ' fault handler takes ends up here, and it is kept rather than rethrown so that the
            ' printing below still happens.
            System.Workflow.ComponentModel.Activity.Run(workflow)
        Catch ex As Exception
            fault = ex
        End Try
        Console.WriteLine("Target {0}:", workflow.TargetId)
        ' If the request's Target GUID matches no Resource element, this lookup throws
        ' KeyNotFoundException outside the Try.
        Dim target As ResourceType = ServiceStore.Resources(workflow.TargetId)
        ' The names are sorted so that the output does not depend on the order in which attributes
        ' were added or updated.
        For Each name As String In target.PropertyNames.OrderBy(Function(n) n)
            Console.WriteLine("  {0} = {1}", name, AsText(target(name)))
        Next
        Console.WriteLine("WorkflowData:")
        For Each pair As KeyValuePair(Of String, Object) In workflow.WorkflowDictionary
            Console.WriteLine("  {0} = {1}", pair.Key, AsText(pair.Value))
        Next
        If fault IsNot Nothing Then
            Console.WriteLine("Fault: " & fault.Message)
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Fills the registry and the service's store from the input file and builds the workflow.
    ''' </summary>
    Public Function Load(inputFile As String) As SequentialWorkflow
        Dim input As New XmlDocument
        input.Load(inputFile)
        Dim root As XmlElement = input.DocumentElement

        ' The Registry element is required here. Without it, SelectSingleNode gives Nothing and
        ' reading its Attributes throws. Each value is written as a string, and the key lives
        ' under HKLM, so creating it needs rights to write there.
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ExpressionCompiler.VELBERIOParseExpressionClass.FIM_SERVICE_REGISTRY_PATH)
            For Each value As XmlAttribute In root.SelectSingleNode("Registry").Attributes
                key.SetValue(value.Name, value.Value)
            Next
        End Using

        ' The FIM project folder holds the SQL script that the code names for the unique-string table.
        Dim script As String = "C:\FIMProject\VELBERIO_FE_SQL_-for-unique-name-generation.txt"
        ' The script is copied from the program's folder only when it is absent, so an existing
        ' copy is never overwritten.
        If Not IO.File.Exists(script) Then
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VELBERIO_FE_SQL_-for-unique-name-generation.txt"), script)
        End If

        ' The store is shared and static, so it is emptied first to stop resources from an earlier
        ' Load from staying visible.
        ServiceStore.Resources.Clear()
        For Each node As XmlElement In root.SelectNodes("Resource")
            Dim resource As New ResourceType
            Dim id As New Guid(node.GetAttribute("ObjectID"))
            ' ObjectID and ObjectType are set before the Attribute elements are read, so an
            ' Attribute with either name replaces them.
            resource("ObjectID") = New UniqueIdentifier(id)
            resource("ObjectType") = node.GetAttribute("ObjectType")
            For Each attribute As XmlElement In node.SelectNodes("Attribute")
                resource(attribute.GetAttribute("Name")) = ParseValue(attribute)
            Next
            ServiceStore.Resources(id) = resource
        Next

        Dim requestNode As XmlElement = root.SelectSingleNode("Request")
        Dim request As New RequestType
        ' The parse ignores case, so "put" gives Put. A name not in OperationType throws
        ' ArgumentException.
        request.Operation = CType([Enum].Parse(GetType(OperationType), requestNode.GetAttribute("Operation"), True), OperationType)
        ' When the attribute is empty or missing, ActionWorkflowInstances stays Nothing. When it
        ' is set, it holds exactly one GUID.
        If requestNode.GetAttribute("ActionWorkflowInstances") <> "" Then
            request.ActionWorkflowInstances = {New UniqueIdentifier(New Guid(requestNode.GetAttribute("ActionWorkflowInstances")))}
        End If
        For Each parameter As XmlElement In requestNode.SelectNodes("RequestParameter")
            request.RequestParameters.Add(parameter.OuterXml)
        Next
        Dim workflow As New SequentialWorkflow
        workflow.Name = "SequentialWorkflow"
        ' Each Load gets a fresh request ID, and the request is stored under it.
        ' CurrentRequestActivity finds the request through the containing workflow's RequestId.
        workflow.RequestId = Guid.NewGuid
        workflow.TargetId = New Guid(requestNode.GetAttribute("Target"))
        ServiceStore.Requests(workflow.RequestId) = request

        Dim settings As XmlElement = root.SelectSingleNode("Activity")
        Dim part As New WorkflowPart
        ' CBool needs text such as "True" or "False". An empty or missing attribute throws
        ' InvalidCastException.
        part.WorkflowEnabled = CBool(settings.GetAttribute("WorkflowEnabled"))
        part.LogMessage = settings.GetAttribute("LogMessage")
        part.FunctionText = settings.GetAttribute("Function")
        part.DestinationType = settings.GetAttribute("DestinationType")
        part.Destination = settings.GetAttribute("Destination")
        workflow.Activities.Add(part)
        Return workflow
    End Function

    ''' <summary>
    ''' Chooses the type from the Type attribute, and a missing or unknown type keeps the text. For
    ''' example, Type="List" with Value children "a" and "b" gives a List(Of String) holding "a" and
    ''' "b". CLng and CBool use the current culture, and only DateTime is parsed invariantly.
    ''' </summary>
    Private Function ParseValue(attribute As XmlElement) As Object
        Dim text As String = attribute.InnerText
        Select Case attribute.GetAttribute("Type")
            Case "Long"
                Return CLng(text)
            Case "Boolean"
                Return CBool(text)
            Case "DateTime"
                Return DateTime.Parse(text, Globalization.CultureInfo.InvariantCulture)
            Case "Reference"
                Return New UniqueIdentifier(New Guid(text))
            Case "List"
                Return (From v As XmlElement In attribute.SelectNodes("Value") Select v.InnerText).ToList
            Case Else
                Return text
        End Select
    End Function

    ''' <summary>
    ''' Lists print as "[a, b]" and references as a bare GUID without "urn:uuid:". Nothing becomes
    ''' an empty string through Convert.ToString.
    ''' </summary>
    Private Function AsText(value As Object) As String
        If TypeOf value Is List(Of String) Then Return "[" & String.Join(", ", CType(value, List(Of String))) & "]"
        If TypeOf value Is UniqueIdentifier Then Return CType(value, UniqueIdentifier).GetGuid.ToString
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
