Imports Xunit
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.IdentityManagement.WebUI.Controls

''' <summary>
''' UIpart, the activity's settings form, used as the FIM Portal uses it.
''' </summary>
Public Class SettingsFormTests

    ''' <summary>
    ''' Row keys in the order the form shows them. Tests take the first six when the error message
    ''' row has no value to compare, as when reopening a saved activity.
    ''' </summary>
    Private Shared ReadOnly ROWS As String() = {"Enabled", "Logging", "ControlTitle", "FunctionText", "DestinationType", "Destination", "ErrorMessage"}

    ''' <summary>
    ''' Each test class starts in the shared test folder and points the registry at a server that
    ''' fails at once, so parsing accepts any attribute name without a database lookup.
    ''' </summary>
    Public Sub New()
        TestFolder.Enter()
        TestFolder.SetDatabaseServer(TestFolder.NO_DATABASE)
    End Sub

    ''' <summary>
    ''' A part holding the form as posted back.
    ''' </summary>
    Private Shared Function PostedPart(functionText As String, Optional destinationType As String = "WorkflowData", Optional enabled As String = "True") As UIpart
        ' Builds the settings data a postback would carry. Logging, title and destination are
        ' fixed, so tests vary only the function, the destination type and the enabled text.
        Dim posted As New ActivitySettingsPartData
        posted("Enabled") = enabled
        posted("Logging") = "form test"
        posted("ControlTitle") = "Account name"
        posted("FunctionText") = functionText
        posted("DestinationType") = destinationType
        posted("Destination") = "AccountName"
        posted("ErrorMessage") = ""
        Dim part As New UIpart
        ' RestoreSettings fills the form controls from the data; without it the part holds only
        ' its empty defaults.
        part.RestoreSettings(posted)
        Return part
    End Function

    ''' <summary>
    ''' Renders the whole part to a string so tests can search the produced HTML.
    ''' </summary>
    Private Shared Function Rendered(part As UIpart) As String
        Dim writer As New IO.StringWriter
        part.RenderControl(New HtmlTextWriter(writer))
        Return writer.ToString
    End Function

    <Fact>
    Public Sub TheFormShowsItsSevenRows()
        Dim html As String = Rendered(PostedPart("FirstName"))
        ' The error message row is matched by a span holding only a colon, not by a text label.
        Dim labels As String() = {"Enabled:", "Logging comment:", "Control title:", "Function:", "Destination type:", "Destination:", "<span>:</span>"}
        ' Each label's first index in the HTML. A -1 would mean a label is missing, and an
        ' ascending array means the rows appear in the listed order.
        Dim positions As Integer() = labels.Select(Function(label) html.IndexOf(label)).ToArray
        Assert.DoesNotContain(-1, positions)
        Assert.Equal(positions.OrderBy(Function(p) p), positions)
        ' Exactly seven table rows: one for each entry in ROWS and no extra row.
        Assert.Equal(7, Text.RegularExpressions.Regex.Matches(html, "<tr>").Count)
        ' The function is edited in a text area named after its row key.
        Assert.Matches("<textarea[^>]*name=""FunctionText""", html)
        ' The posted destination type comes back as the selected option.
        Assert.Matches("<option selected=""selected"" value=""WorkflowData"">", html)
        Assert.Contains("color:Red", html)
    End Sub

    <Fact>
    Public Sub ValidateShowsTheParseResult()
        ' ValidateInputs parses the function text and stores the outcome in the ErrorMessage row,
        ' which PersistSettings then returns.
        Dim good As UIpart = PostedPart("Tolower(FirstName)")
        Assert.True(good.ValidateInputs())
        Assert.Equal("Expression parsed wihout error", good.PersistSettings()("ErrorMessage"))
        ' The closing parenthesis is missing, so validation fails. The message reports the symbols
        ' it expected and the text read so far.
        Dim bad As UIpart = PostedPart("Left(FirstName")
        Assert.False(bad.ValidateInputs())
        Assert.StartsWith("Error: Expected one of the following symbols", CStr(bad.PersistSettings()("ErrorMessage")))
        Assert.Contains("Characters read: Left(FirstName", CStr(bad.PersistSettings()("ErrorMessage")))
    End Sub

    <Fact>
    Public Sub SaveGeneratesTheActivityWithTheFormsValues()
        ' Generation is called with Nothing for the workflow. The result is cast to WorkflowPart
        ' so each form value can be checked on its matching property.
        Dim activity As WorkflowPart = CType(PostedPart("Tolower(FirstName)", "Target").GenerateActivityOnWorkflow(Nothing), WorkflowPart)
        Assert.True(activity.WorkflowEnabled)
        Assert.Equal("form test", activity.LogMessage)
        Assert.Equal("Account name", activity.ControlTitle)
        Assert.Equal("Tolower(FirstName)", activity.FunctionText)
        Assert.Equal("Target", activity.DestinationType)
        Assert.Equal("AccountName", activity.Destination)
        ' An unknown function makes generation return Nothing, so an unparseable form yields no
        ' activity.
        Assert.Null(PostedPart("Foo(1)").GenerateActivityOnWorkflow(Nothing))
    End Sub

    <Fact>
    Public Sub ReopenFillsTheFormFromASavedActivity()
        ' This is the reverse path: a saved activity's properties fill the form through
        ' LoadActivitySettings.
        Dim activity As New WorkflowPart With {.WorkflowEnabled = False, .LogMessage = "saved", .ControlTitle = "Title", .FunctionText = "1 + 1", .DestinationType = "WorkflowData", .Destination = "Sum"}
        Dim part As New UIpart
        part.LoadActivitySettings(activity)
        Dim saved As ActivitySettingsPartData = part.PersistSettings()
        ' Only the first six rows are compared, because ErrorMessage is not set from the activity
        ' here.
        Assert.Equal({"False", "saved", "Title", "1 + 1", "WorkflowData", "Sum"}, ROWS.Take(6).Select(Function(row) CStr(saved(row))).ToArray)
    End Sub

    <Fact>
    Public Sub PersistAndRestoreCarryEveryRow()
        ' Enabled "False" and destination "Target" differ from the defaults, so the round trip
        ' shows they are carried over and not reset.
        Dim first As UIpart = PostedPart("Left(FirstName, 1)", "Target", "False")
        ' Validating first puts the parse result in ErrorMessage, so the seventh row also has a
        ' value to carry.
        first.ValidateInputs()
        Dim saved As ActivitySettingsPartData = first.PersistSettings()
        Dim second As New UIpart
        second.RestoreSettings(saved)
        Dim again As ActivitySettingsPartData = second.PersistSettings()
        Assert.Equal({"False", "form test", "Account name", "Left(FirstName, 1)", "Target", "AccountName", "Expression parsed wihout error"}, ROWS.Select(Function(row) CStr(again(row))).ToArray)
    End Sub

    <Fact>
    Public Sub CheckBoxAndDropDown_KeepTheirValuesAcrossARoundTrip()
        ' "TRUE" in capitals still reads as checked and persists as "True".
        Dim part As UIpart = PostedPart("1", "WorkflowData", "TRUE")
        Assert.Equal("True", part.PersistSettings()("Enabled"))
        Assert.Equal("WorkflowData", part.PersistSettings()("DestinationType"))
        ' Restoring a part from its own persisted data leaves the values unchanged.
        part.RestoreSettings(part.PersistSettings())
        Assert.Equal("True", part.PersistSettings()("Enabled"))
        ' Text that is not a form of "true", such as "yes", leaves the box unchecked and persists
        ' "False".
        Assert.Equal("False", PostedPart("1", "Target", "yes").PersistSettings()("Enabled"))
        Assert.Equal("Target", PostedPart("1", "Target").PersistSettings()("DestinationType"))
    End Sub

    <Fact>
    Public Sub SwitchModeDisablesInViewAndEnablesInEdit()
        Dim part As New UIpart
        part.SwitchMode(ActivitySettingsPartMode.View)
        ' View mode turns every row control off, and Edit mode turns each one back on. FindControl
        ' finds each control by its row key.
        Assert.All(ROWS, Sub(row) Assert.False(CType(part.FindControl(row), WebControl).Enabled))
        part.SwitchMode(ActivitySettingsPartMode.Edit)
        Assert.All(ROWS, Sub(row) Assert.True(CType(part.FindControl(row), WebControl).Enabled))
    End Sub

    <Fact>
    Public Sub TitleAddsTheControlTitle()
        ' With no settings restored, the title is the plain WF_TITLE constant.
        Assert.Equal(UIpart.WF_TITLE, New UIpart().Title)
        ' A control title is appended after a colon and a space, giving WF_TITLE & ": Account
        ' name".
        Assert.Equal(UIpart.WF_TITLE & ": Account name", PostedPart("1").Title)
        Dim untitled As UIpart = PostedPart("1")
        Dim posted As ActivitySettingsPartData = untitled.PersistSettings()
        ' Clearing the control title and restoring the data brings the title back to WF_TITLE
        ' alone, with no trailing colon.
        posted("ControlTitle") = ""
        untitled.RestoreSettings(posted)
        Assert.Equal(UIpart.WF_TITLE, untitled.Title)
    End Sub

End Class
