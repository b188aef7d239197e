' Example host that plays the FIM Portal's part for the activity's settings form: creates UIpart,
' restores the form's values from its input as a postback would, switches mode, validates,
' generates the activity, reloads it into a fresh part and writes the rendered form as HTML.
Imports System.IO
Imports System.Web.UI
Imports System.Xml
Imports Microsoft.Win32
Imports Microsoft.IdentityManagement.WebUI.Controls
Imports VELBERIO.FunctionEvaluator

Public Module PortalHostProgram

    Public Function Main(args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: PortalHost.exe <input.xml> <form.html>")
            Return 2
        End If
        Dim input As New XmlDocument
        input.Load(args(0))
        Dim root As XmlElement = input.DocumentElement
        ' The FIMService registry key, as the FIM installer leaves it, points at the database.
        Dim registryValues As XmlNode = root.SelectSingleNode("Registry")
        If registryValues IsNot Nothing Then
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ExpressionCompiler.VELBERIOParseExpressionClass.FIM_SERVICE_REGISTRY_PATH)
                For Each value As XmlAttribute In registryValues.Attributes
                    key.SetValue(value.Name, value.Value)
                Next
            End Using
        End If

        ' The posted form: one element per setting, named as PersistSettings names it.
        Dim posted As New ActivitySettingsPartData
        For Each setting As XmlElement In root.SelectNodes("Form/*")
            posted(setting.Name) = setting.InnerText
        Next
        Dim mode As ActivitySettingsPartMode = CType([Enum].Parse(GetType(ActivitySettingsPartMode), root.GetAttribute("Mode")), ActivitySettingsPartMode)

        Dim part As New UIpart
        part.RestoreSettings(posted)
        part.SwitchMode(mode)
        Console.WriteLine("Title: " & part.Title)
        Console.WriteLine("Valid: " & part.ValidateInputs())
        Dim activity As WorkflowPart = CType(part.GenerateActivityOnWorkflow(New Microsoft.ResourceManagement.Workflow.Activities.SequentialWorkflow), WorkflowPart)
        Console.WriteLine("Message: " & CStr(part.PersistSettings()("ErrorMessage")))
        If activity Is Nothing Then
            Console.WriteLine("Generated activity: Nothing")
        Else
            Console.WriteLine("Generated activity: WorkflowEnabled={0}, LogMessage={1}, ControlTitle={2}, FunctionText={3}, DestinationType={4}, Destination={5}",
                              activity.WorkflowEnabled, activity.LogMessage, activity.ControlTitle, activity.FunctionText, activity.DestinationType, activity.Destination)
            Dim reopened As New UIpart
            reopened.LoadActivitySettings(activity)
            Dim saved As ActivitySettingsPartData = reopened.PersistSettings()
            Console.WriteLine("Reopened form: Enabled={0}, Logging={1}, ControlTitle={2}, FunctionText={3}, DestinationType={4}, Destination={5}",
                              saved("Enabled"), saved("Logging"), saved("ControlTitle"), saved("FunctionText"), saved("DestinationType"), saved("Destination"))
        End If

        Using writer As New StreamWriter(args(1))
            part.RenderControl(New HtmlTextWriter(writer))
        End Using
        Console.WriteLine("Form written to " & args(1))
        Return 0
    End Function

End Module
