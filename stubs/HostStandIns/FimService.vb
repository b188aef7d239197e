' Stand-in for the FIM Service (Microsoft.ResourceManagement.*): an in-memory store of resources and
' requests that the host fills, the resource and request types, the service's workflow activities
' (current request, read, update, resolve grammar) and the Automation export that reads the same
' store. Only the members the project and the example hosts call.
Imports System.Text.RegularExpressions
Imports System.Workflow.ComponentModel
Imports System.Workflow.Activities
Imports Microsoft.ResourceManagement.WebServices
Imports Microsoft.ResourceManagement.WebServices.WSResourceManagement
Imports Microsoft.ResourceManagement.Workflow.Activities

Namespace HostStandIns
    ''' <summary>
    ''' The service's data: resources by ObjectID and requests by request ID, filled by the host.
    ''' </summary>
    Public NotInheritable Class ServiceStore
        Public Shared ReadOnly Resources As New Dictionary(Of Guid, ResourceType)
        Public Shared ReadOnly Requests As New Dictionary(Of Guid, RequestType)

        Friend Shared Function GetResource(id As Guid) As ResourceType
            If Not Resources.ContainsKey(id) Then
                Throw New InvalidOperationException(String.Format("No resource with ObjectID {0}", id))
            End If
            Return Resources(id)
        End Function
    End Class
End Namespace

Namespace Microsoft.ResourceManagement.WebServices
    Public Class UniqueIdentifier
        Private ReadOnly mGuid As Guid

        Public Sub New(value As Guid)
            mGuid = value
        End Sub

        Public Function GetGuid() As Guid
            Return mGuid
        End Function

        Public Overrides Function ToString() As String
            Return "urn:uuid:" & mGuid.ToString
        End Function
    End Class
End Namespace

Namespace Microsoft.ResourceManagement.WebServices.WSResourceManagement
    Public Enum OperationType
        Create
        Put
        Delete
    End Enum

    Public Enum UpdateMode
        Insert
        Modify
        Remove
    End Enum

    Public Class UpdateRequestParameter
        Public Property Calculated As Boolean
        Public Property Mode As UpdateMode
        Public Property Operation As OperationType
        Public Property PropertyName As String
        Public Property Target As Guid
        Public Property Value As Object

        Public Sub New()
        End Sub

        Public Sub New(propertyName As String, mode As UpdateMode, value As Object)
            Me.PropertyName = propertyName
            Me.Mode = mode
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' A request: its operation and its parameters as RequestParameter XML strings.
    ''' </summary>
    Public Class RequestType
        Public Property Operation As OperationType
        Public Property RequestParameters As New List(Of String)
        Public Property ActionWorkflowInstances As UniqueIdentifier()
    End Class

    ''' <summary>
    ''' A resource: its attributes by name as the resource spells them. Values are String, Long,
    ''' Boolean, DateTime, UniqueIdentifier or List(Of String).
    ''' </summary>
    Public Class ResourceType
        Public ReadOnly Property ResourceProperties As New Dictionary(Of String, Object)

        Public ReadOnly Property PropertyNames As ICollection(Of String)
            Get
                Return ResourceProperties.Keys
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the resource has no such attribute.
        ''' </summary>
        Default Public Property Item(name As String) As Object
            Get
                Dim value As Object = Nothing
                ResourceProperties.TryGetValue(name, value)
                Return value
            End Get
            Set(value As Object)
                ResourceProperties(name) = value
            End Set
        End Property

        ''' <summary>
        ''' The attribute's name as this resource spells it, or Nothing.
        ''' </summary>
        Friend Function FindName(name As String) As String
            Return PropertyNames.FirstOrDefault(Function(key) String.Equals(key, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class
End Namespace

Namespace Microsoft.ResourceManagement.Workflow.Activities
    ''' <summary>
    ''' The workflow the service runs for one request on one target.
    ''' </summary>
    Public Class SequentialWorkflow
        Inherits SequenceActivity

        Public Property TargetId As Guid
        Public Property RequestId As Guid
        Public ReadOnly Property WorkflowDictionary As New Dictionary(Of String, Object)

        Public Shared Function TryGetContainingWorkflow(activity As Activity, ByRef workflow As SequentialWorkflow) As Boolean
            Dim current As Activity = activity
            Do While current IsNot Nothing AndAlso Not TypeOf current Is SequentialWorkflow
                current = current.Parent
            Loop
            workflow = TryCast(current, SequentialWorkflow)
            Return workflow IsNot Nothing
        End Function

        Friend Shared Function Containing(activity As Activity) As SequentialWorkflow
            Dim workflow As SequentialWorkflow = Nothing
            If Not TryGetContainingWorkflow(activity, workflow) Then
                Throw New InvalidOperationException(activity.Name & " is not inside a SequentialWorkflow")
            End If
            Return workflow
        End Function
    End Class

    ''' <summary>
    ''' Hands on the request the workflow runs for.
    ''' </summary>
    Public Class CurrentRequestActivity
        Inherits Activity

        Public Shared ReadOnly CurrentRequestProperty As DependencyProperty = DependencyProperty.Register("CurrentRequest", GetType(RequestType), GetType(CurrentRequestActivity))

        Public Property CurrentRequest As RequestType
            Get
                Return CType(GetValue(CurrentRequestProperty), RequestType)
            End Get
            Set(value As RequestType)
                SetValue(CurrentRequestProperty, value)
            End Set
        End Property

        Protected Friend Overrides Sub Execute()
            ' FIM's activity fetches the request from the service. This stub only looks it up in
            ' ServiceStore.Requests by the workflow's RequestId, so a request the host did not
            ' store there throws KeyNotFoundException.
            CurrentRequest = HostStandIns.ServiceStore.Requests(SequentialWorkflow.Containing(Me).RequestId)
        End Sub
    End Class

    ''' <summary>
    ''' Reads the resource ResourceId; only SelectionAttributes when they are set.
    ''' </summary>
    Public Class ReadResourceActivity
        Inherits Activity

        Public Shared ReadOnly ResourceProperty As DependencyProperty = DependencyProperty.Register("Resource", GetType(ResourceType), GetType(ReadResourceActivity))

        Public Property ActorId As Guid
        Public Property ResourceId As Guid
        Public Property SelectionAttributes As String()

        Public Property Resource As ResourceType
            Get
                Return CType(GetValue(ResourceProperty), ResourceType)
            End Get
            Set(value As ResourceType)
                SetValue(ResourceProperty, value)
            End Set
        End Property

        Protected Friend Overrides Sub Execute()
            ' ActorId is never read here or in UpdateResourceActivity, so no rights of the actor
            ' are checked. FIM performs these reads and updates as that actor.
            Dim stored As ResourceType = HostStandIns.ServiceStore.GetResource(ResourceId)
            Dim copy As New ResourceType
            For Each pair As KeyValuePair(Of String, Object) In stored.ResourceProperties
                If SelectionAttributes Is Nothing OrElse SelectionAttributes.Contains(pair.Key, StringComparer.OrdinalIgnoreCase) Then
                    Dim list As List(Of String) = TryCast(pair.Value, List(Of String))
                    copy(pair.Key) = If(list Is Nothing, pair.Value, New List(Of String)(list))
                End If
            Next
            Resource = copy
        End Sub
    End Class

    ''' <summary>
    ''' Applies UpdateParameters to the resource ResourceId: Modify sets (Nothing or "" clears),
    ''' Insert adds to a list, Remove takes from it.
    ''' </summary>
    Public Class UpdateResourceActivity
        Inherits Activity

        Public Property ActorId As Guid
        Public Property ResourceId As Guid
        Public Property UpdateParameters As UpdateRequestParameter()

        Protected Friend Overrides Sub Execute()
            Dim stored As ResourceType = HostStandIns.ServiceStore.GetResource(ResourceId)
            For Each parameter As UpdateRequestParameter In UpdateParameters
                Dim name As String = If(stored.FindName(parameter.PropertyName), parameter.PropertyName)
                Select Case parameter.Mode
                    Case UpdateMode.Modify
                        If parameter.Value Is Nothing OrElse parameter.Value.Equals("") Then
                            stored.ResourceProperties.Remove(name)
                        Else
                            stored(name) = parameter.Value
                        End If
                    Case UpdateMode.Insert
                        If stored(name) Is Nothing Then stored(name) = New List(Of String)
                        CType(stored(name), List(Of String)).Add(CStr(parameter.Value))
                    Case UpdateMode.Remove
                        Dim list As List(Of String) = TryCast(stored(name), List(Of String))
                        If list IsNot Nothing Then list.Remove(CStr(parameter.Value))
                End Select
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Resolves [//Target/A], [//Target/Ref/A] and [//WorkflowData/K] in GrammarExpression into
    ''' ResolvedExpression, XML-escaped; a missing value resolves to "".
    ''' </summary>
    Public Class ResolveGrammarActivity
        Inherits Activity

        Public Shared ReadOnly GrammarExpressionProperty As DependencyProperty = DependencyProperty.Register("GrammarExpression", GetType(String), GetType(ResolveGrammarActivity))
        Public Shared ReadOnly ResolvedExpressionProperty As DependencyProperty = DependencyProperty.Register("ResolvedExpression", GetType(String), GetType(ResolveGrammarActivity))

        Public Property WorkflowDictionaryKey As String

        Public Property GrammarExpression As String
            Get
                Return CType(GetValue(GrammarExpressionProperty), String)
            End Get
            Set(value As String)
                SetValue(GrammarExpressionProperty, value)
            End Set
        End Property

        Public Property ResolvedExpression As String
            Get
                Return CType(GetValue(ResolvedExpressionProperty), String)
            End Get
            Set(value As String)
                SetValue(ResolvedExpressionProperty, value)
            End Set
        End Property

        Protected Friend Overrides Sub Execute()
            Dim workflow As SequentialWorkflow = SequentialWorkflow.Containing(Me)
            ResolvedExpression = Regex.Replace(GrammarExpression, "\[//(Target|WorkflowData)/([^\]]+)\]",
                Function(m) System.Security.SecurityElement.Escape(asText(resolve(workflow, m.Groups(1).Value, m.Groups(2).Value))), RegexOptions.IgnoreCase)
        End Sub

        Private Shared Function resolve(workflow As SequentialWorkflow, root As String, path As String) As Object
            If root.ToLower = "workflowdata" Then
                Dim value As Object = Nothing
                workflow.WorkflowDictionary.TryGetValue(path, value)
                Return value
            End If
            Dim resource As ResourceType = HostStandIns.ServiceStore.GetResource(workflow.TargetId)
            Dim names As String() = path.Split("/"c)
            For i As Integer = 0 To names.Length - 1
                Dim name As String = resource.FindName(names(i))
                Dim value As Object = If(name Is Nothing, Nothing, resource(name))
                If i = names.Length - 1 OrElse value Is Nothing Then Return value
                resource = HostStandIns.ServiceStore.GetResource(CType(value, UniqueIdentifier).GetGuid)
            Next
            Return Nothing
        End Function

        Private Shared Function asText(value As Object) As String
            If value Is Nothing Then Return ""
            If TypeOf value Is UniqueIdentifier Then Return CType(value, UniqueIdentifier).GetGuid.ToString
            If TypeOf value Is List(Of String) Then Return String.Join(";", CType(value, List(Of String)))
            If TypeOf value Is DateTime Then Return CType(value, DateTime).ToString("yyyy-MM-ddTHH:mm:ss")
            Return value.ToString
        End Function
    End Class
End Namespace

Namespace Microsoft.ResourceManagement.Automation
    ''' <summary>
    ''' Exports every resource whose ObjectType is in CustomConfig, from the service's store.
    ''' </summary>
    Public Class ExportConfig
        Public Property Uri As String
        Public Property CustomConfig As String()

        Public Function Invoke() As IEnumerable(Of ObjectModel.ExportObject)
            ' Uri is ignored. FIM's ExportConfig takes XPath filters in CustomConfig, such as
            ' "/Person", but this stub compares each entry with the ObjectType as a plain name,
            ' ignoring case.
            Return HostStandIns.ServiceStore.Resources.Values.
                Where(Function(r) CustomConfig.Contains(CStr(r("ObjectType")), StringComparer.OrdinalIgnoreCase)).
                Select(Function(r) New ObjectModel.ExportObject(r)).ToList
        End Function
    End Class
End Namespace

Namespace Microsoft.ResourceManagement.Automation.ObjectModel
    Public Class ExportObject
        Public ReadOnly Property ResourceManagementObject As ResourceManagementObject

        Friend Sub New(resource As ResourceType)
            ResourceManagementObject = New ResourceManagementObject(resource)
        End Sub
    End Class

    Public Class ResourceManagementObject
        Public ReadOnly Property ResourceManagementAttributes As ResourceManagementAttribute()

        Friend Sub New(resource As ResourceType)
            ResourceManagementAttributes = resource.ResourceProperties.Select(Function(p) New ResourceManagementAttribute(p.Key, p.Value)).ToArray
        End Sub
    End Class

    ''' <summary>
    ''' One attribute as text: references as urn:uuid:GUID, lists joined with ";".
    ''' </summary>
    Public Class ResourceManagementAttribute
        Public ReadOnly Property AttributeName As String
        Public ReadOnly Property Value As String

        Friend Sub New(name As String, value As Object)
            AttributeName = name
            If TypeOf value Is List(Of String) Then
                Me.Value = String.Join(";", CType(value, List(Of String)))
            Else
                Me.Value = If(value Is Nothing, Nothing, value.ToString)
            End If
        End Sub
    End Class
End Namespace
