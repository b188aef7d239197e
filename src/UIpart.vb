' Supplies the settings form for a workflow activity. It lays out labelled inputs, copies their
' values into and out of a WorkflowPart activity, saves and restores them as
' ActivitySettingsPartData, and checks the entered function text before an activity is generated.
' Each input is wrapped in a nested UIClass subclass. The wrapper builds its own two-cell table
' row, adds itself to the shared control list, and reaches its live web control through the form's
' FindControl, using its UIEnum name as the control ID. The overrides call loadControls before
' using the wrappers, so the wrappers are created once per form instance whichever override the
' host calls first.
Imports Microsoft.ResourceManagement.Automation
Imports Microsoft.ResourceManagement.Workflow.Activities
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.IdentityManagement.WebUI.Controls
Imports System.Workflow.ComponentModel


<Serializable()>
Public Class UIpart
  Inherits ActivitySettingsPart
  '--------------------------------------------------------------------------------------------------------------------
  Public Const BASE_NAME As String = "FenvaRa Function Evaluator"
  Public Const VERSION As String = "v4.0.0.1"
  Public Const WF_TITLE As String = BASE_NAME & " " & VERSION
  '--------------------------------------------------------------------------------------------------------------------
  Private Enum UIEnum
    ''' <summary>
    ''' Each member name is both the web control ID and the key under which PersistSettings stores
    ''' the value. Renaming a member therefore stops earlier saved settings from being restored into
    ''' that control.
    ''' </summary>
    Enabled
    Logging
    FunctionText
    Destination
    DestinationType
    ErrorMessage
    ControlTitle
  End Enum
  Public Enum DestinationEnum
    ''' <summary>
    ''' The names of these members fill the destination drop-down and are compared as strings in
    ''' ValidateInputs. Only Target triggers the destination-name check.
    ''' </summary>
    Target
    WorkflowData
  End Enum
  '
  Private UIEnabled As UICheckBox = Nothing
  ''' <summary>
  ''' These wrappers stay Nothing until loadControls runs, and Title relies on that to fall back to
  ''' the bare WF_TITLE.
  ''' </summary>
  Private UIlogging As UITextBox = Nothing
  Private UIControlTitle As UITextBox = Nothing
  Private UIFunctionText As UITextBox = Nothing
  Private UIDestination As UITextBox = Nothing
  Private UIDestinationType As UIDropDown = Nothing
  Private UIErrorMessage As UILable = Nothing
  '
  Public DestinationTypes As String() = {DestinationEnum.Target.ToString, DestinationEnum.WorkflowData.ToString}
  '
  Private _controlList As ArrayList = Nothing
  '--------------------------------------------------------------------------------------------------------------------
  Private Sub loadControls()
    ' The Nothing check means the wrappers and their rows are built once and reused by every later
    ' call.
    If _controlList Is Nothing Then
      ' The list must exist before any wrapper is built, because each wrapper constructor adds
      ' itself to the list returned by the controlList property, which reads this field.
      _controlList = New ArrayList
      ' Construction order sets the row order on the form and the order of saving, restoring and
      ' enabling. The error label is built last, so it shows at the bottom.
      UIEnabled = New UICheckBox("Enabled", UIEnum.Enabled, Me, controlList)
      UIlogging = New UITextBox("Logging comment", UIEnum.Logging, Me, TextBoxMode.SingleLine, controlList)
      UIControlTitle = New UITextBox("Control title", UIEnum.ControlTitle, Me, TextBoxMode.SingleLine, controlList)
      UIFunctionText = New UITextBox("Function", UIEnum.FunctionText, Me, TextBoxMode.MultiLine, controlList)
      UIDestinationType = New UIDropDown("Destination type", UIEnum.DestinationType, Me, controlList, DestinationTypes)
      UIDestination = New UITextBox("Destination", UIEnum.Destination, Me, TextBoxMode.SingleLine, controlList)
      ' The message label starts empty and red. Because it sits in the control list, its text is
      ' persisted and restored along with the inputs.
      UIErrorMessage = New UILable("", UIEnum.ErrorMessage, Me, System.Drawing.Color.Red, controlList)
    End If
  End Sub
  '
  Public Overrides Function GenerateActivityOnWorkflow(ByVal workflow As Microsoft.ResourceManagement.Workflow.Activities.SequentialWorkflow) As System.Workflow.ComponentModel.Activity
    ' When the function text or destination fails validation, no activity is produced and the
    ' reason is left in the error label.
    If Not ValidateInputs() Then
      Return Nothing
    End If
    '
    loadControls()
    '
    Dim workflowPart As New WorkflowPart
    workflowPart.WorkflowEnabled = UIEnabled.BooleanValue
    workflowPart.LogMessage = UIlogging.StringValue
    workflowPart.FunctionText = UIFunctionText.StringValue
    ' The destination type is stored as the drop-down's text, either "Target" or "WorkflowData".
    workflowPart.DestinationType = UIDestinationType.StringValue
    workflowPart.Destination = UIDestination.StringValue
    workflowPart.ControlTitle = UIControlTitle.StringValue

    '
    Return workflowPart
    '
  End Function
  '--------------------------------------------------------------------------------------------------------------------
  Public Overrides Sub LoadActivitySettings(ByVal activity As System.Workflow.ComponentModel.Activity)
    ' Copies the same six fields as GenerateActivityOnWorkflow in the opposite direction, so a
    ' saved activity reopens with the values it was generated from.
    Dim workflowPart As WorkflowPart = TryCast(activity, WorkflowPart)
    '
    loadControls()
    '
    UIEnabled.BooleanValue = workflowPart.WorkflowEnabled
    UIlogging.StringValue = workflowPart.LogMessage
    UIFunctionText.StringValue = workflowPart.FunctionText
    UIDestinationType.StringValue = workflowPart.DestinationType
    UIDestination.StringValue = workflowPart.Destination
    UIControlTitle.StringValue = workflowPart.ControlTitle
  End Sub
  '--------------------------------------------------------------------------------------------------------------------
  Public Overloads Overrides ReadOnly Property Title As String
    Get
      ' An unbuilt or blank control title gives just the base title with its version.
      If UIControlTitle Is Nothing OrElse UIControlTitle.StringValue = "" Then
        Return WF_TITLE
      End If
      Return WF_TITLE & ": " & UIControlTitle.StringValue
    End Get
  End Property
  '--------------------------------------------------------------------------------------------------------------------
  Protected Overrides Sub CreateChildControls()
    Dim table As New Table
    ' A full-width borderless table holds one prebuilt row per wrapper, each with a label cell
    ' followed by a control cell.
    table.Width = Unit.Percentage(100)
    table.BorderWidth = 0
    table.CellPadding = 2

    loadControls()

    For Each item As UIClass In _controlList
      table.Rows.Add(item.TableRow)
    Next

    ' Add the table
    Controls.Add(table)

    ' The base implementation runs only after the table has been added to Controls.
    MyBase.CreateChildControls()
  End Sub
  '--------------------------------------------------------------------------------------------------------------------
  Public Overrides Function PersistSettings() As ActivitySettingsPartData
    '
    Dim data As New ActivitySettingsPartData
    '
    loadControls()
    '
    For Each item As UIClass In _controlList
      ' Each wrapper writes its StringValue under its UIEnum name. The check box is stored as
      ' "True" or "False".
      item.PersistSettings(data)
    Next
    '
    Return data
  End Function
  '--------------------------------------------------------------------------------------------------------------------
  Public Overrides Sub RestoreSettings(ByVal data As Microsoft.IdentityManagement.WebUI.Controls.ActivitySettingsPartData)
    ' A Nothing data object is ignored and the controls keep their current values.
    If Not data Is Nothing Then
      '
      loadControls()
      '
      For Each item As UIClass In _controlList
        item.RestoreSettings(data)
      Next
      '
    End If
  End Sub
  '--------------------------------------------------------------------------------------------------------------------
  Public Overrides Sub SwitchMode(ByVal mode As ActivitySettingsPartMode)
    ' View mode disables every wrapper, including the message label, and any other mode enables
    ' them all.
    Dim viewMode As Boolean = (mode = ActivitySettingsPartMode.View)
    '
    loadControls()
    '
    For Each item As UIClass In _controlList
      item.Enabled = Not viewMode
    Next

  End Sub
  '--------------------------------------------------------------------------------------------------------------------
  Public Overrides Function ValidateInputs() As Boolean
    ' Any exception raised while parsing or by the destination check is caught, its message is
    ' shown in the error label, and False is returned.
    Try
      '
      Dim parser As ExpressionCompiler.VELBERIOParseExpressionClass
      '
      Dim params As New Hashtable
      Dim UserDefinedVariables As New SortedList(Of String, Object)
      '
      parser = New ExpressionCompiler.VELBERIOParseExpressionClass(Nothing, Nothing, Nothing, params, UserDefinedVariables)
      parser = parser.ParseExpression(UIFunctionText.StringValue, False)
      ' The success text is written before the destination check, so a failing check overwrites it
      ' through the Catch block.
      UIErrorMessage.StringValue = "Expression parsed wihout error"
      '
      If UIDestinationType.StringValue = UIpart.DestinationEnum.Target.ToString Then
        If Not parser.ValidName(UIDestination.StringValue) Then
          Throw New Exception("Unknown destination attribute: " & UIDestination.StringValue)
        End If
      End If
      '
      Return True
      '
    Catch ex As Exception
      UIErrorMessage.StringValue = ex.Message
      Return False
    End Try
  End Function
  '
  '--------------------------------------------------------------------------------------------------------------------
  Public ReadOnly Property controlList() As ArrayList
    Get
      ' Returns the same list that loadControls fills, or Nothing before it has run.
      Return _controlList
    End Get
  End Property
  '--------------------------------------------------------------------------------------------------------------------
  Private MustInherit Class UIClass
    '
    Private _emailList As Hashtable
    ''' <summary>
    ''' Built in the constructor and later added to the form's table by CreateChildControls.
    ''' </summary>
    Private _TableRow As TableRow
    Private _controlName As UIEnum
    Private _lable As String
    ''' <summary>
    ''' The owning settings part, which GetControl searches for this wrapper's control.
    ''' </summary>
    Private _form As ActivitySettingsPart
    '
    Public MustOverride Property StringValue() As String
    Public MustOverride Property Enabled() As Boolean
    '
    Public Sub New(ByVal lable As String, ByVal name As UIEnum, ByVal form As ActivitySettingsPart, ByVal controlList As ArrayList)
      ' The wrapper registers itself first, then builds the first cell holding its caption plus a
      ' colon, for example "Destination:". Subclass constructors add the second cell with the
      ' input control.
      controlList.Add(Me)
      _lable = lable
      _controlName = name
      _TableRow = New TableRow
      '
      Dim tableCellLable As New TableCell
      Dim lableLable As New Label
      lableLable.Text = _lable & ":"
      tableCellLable.Controls.Add(lableLable)
      TableRow.Cells.Add(tableCellLable)
      '
      _form = form
    End Sub
    '
    Public ReadOnly Property TableRow() As TableRow
      Get
        Return _TableRow
      End Get
    End Property
    '
    Protected ReadOnly Property controlName() As String
      Get
        ' The enum member name as text, for example "FunctionText", used as both the control ID
        ' and the settings key.
        Return _controlName.ToString
      End Get
    End Property
    '
    Public Sub PersistSettings(ByVal data As ActivitySettingsPartData)
      data.Item(controlName) = StringValue
    End Sub
    '
    Public Sub RestoreSettings(ByVal data As ActivitySettingsPartData)
      ' The value goes through the subclass setter, so the check box parses the stored text back
      ' into a Boolean.
      StringValue = data.Item(controlName)
    End Sub
    '
    Protected ReadOnly Property GetControl() As Object
      Get
        ' The control is looked up by ID on every access instead of holding a reference. It is
        ' found only once its row is part of the form's control tree, which CreateChildControls
        ' sets up.
        Return _form.FindControl(controlName)
      End Get
    End Property
    '
  End Class
  '
  Private Class UICheckBox
    Inherits UIClass
    '
    Public Sub New(ByVal lable As String, ByVal name As UIEnum, ByVal form As ActivitySettingsPart, ByVal controlList As ArrayList)
      MyBase.New(lable, name, form, controlList)
      '
      Dim control As CheckBox
      Dim tableCellControl As New TableCell
      '
      control = New CheckBox
      ' Giving the control the enum name as its ID is what lets GetControl find it.
      control.ID = controlName
      '
      tableCellControl.Controls.Add(control)
      TableRow.Cells.Add(tableCellControl)
    End Sub
    '
    Private ReadOnly Property GetControlObject() As CheckBox
      Get
        ' The Object result is narrowed to CheckBox implicitly, which compiles only because the
        ' language allows late-bound conversions here.
        Return GetControl
      End Get
    End Property
    '
    Public Overrides Property StringValue() As String
      Get
        Return BooleanValue.ToString
      End Get
      '
      Set(ByVal value As String)
        ' Only text equal to "true" in any letter case checks the box. For example, "TRUE" lowers
        ' to "true" and checks it, while "1" or "" clear it.
        BooleanValue = value.ToLower = "true"
      End Set
      '
    End Property
    '
    Public Property BooleanValue() As Boolean
      Get
        Return GetControlObject.Checked
      End Get
      Set(ByVal value As Boolean)
        GetControlObject.Checked = value
      End Set
    End Property
    '
    Public Overrides Property Enabled() As Boolean
      Get
        Return GetControlObject.Enabled
      End Get
      Set(ByVal value As Boolean)
        GetControlObject.Enabled = value
      End Set
    End Property
    '
  End Class
  '
  Private Class UITextBox
    Inherits UIClass
    '
    Public Sub New(ByVal lable As String, ByVal name As UIEnum, ByVal form As ActivitySettingsPart, ByVal textMode As TextBoxMode, ByVal controlList As ArrayList)
      MyBase.New(lable, name, form, controlList)
      '
      Dim control As TextBox
      Dim tableCellControl As New TableCell
      '
      control = New TextBox
      control.ID = controlName
      ' Every text box, the multi-line function box included, gets a 255-character limit.
      control.MaxLength = 255
      control.TextMode = textMode
      ' Only the multi-line box gets a fixed 5 cm by 16 cm size; single-line boxes keep their
      ' default size.
      If textMode = TextBoxMode.MultiLine Then
        control.Height = New Unit(5, UnitType.Cm)
        control.Width = New Unit(16, UnitType.Cm)
      End If
      '
      tableCellControl.Controls.Add(control)
      TableRow.Cells.Add(tableCellControl)
      '
    End Sub
    '
    Private ReadOnly Property GetControlObject() As TextBox
      Get
        Return GetControl
      End Get
    End Property
    '
    Public Overrides Property StringValue() As String
      Get
        Return GetControlObject.Text
      End Get
      Set(ByVal value As String)
        GetControlObject.Text = value
      End Set
    End Property
    '
    Public Overrides Property Enabled() As Boolean
      Get
        Return GetControlObject.Enabled
      End Get
      Set(ByVal value As Boolean)
        GetControlObject.Enabled = value
      End Set
    End Property
  End Class
  '
  Private Class UIDropDown
    Inherits UIClass
    '
    Public Sub New(ByVal lable As String, ByVal name As UIEnum, ByVal form As ActivitySettingsPart, ByVal controlList As ArrayList, ByVal dropDownList As String())
      MyBase.New(lable, name, form, controlList)
      '
      Dim control As DropDownList
      Dim tableCellControl As New TableCell
      '
      control = New DropDownList
      control.ID = controlName
      '
      control.Items.Clear()
      ' Items are added from plain strings, so each item's value equals its text and SelectedValue
      ' returns "Target" or "WorkflowData".
      For Each item As String In dropDownList
        control.Items.Add(item)
      Next
      ' The first entry, Target for the destination list, is selected until a value is restored or
      ' chosen.
      control.SelectedIndex = 0
      '
      tableCellControl.Controls.Add(control)
      TableRow.Cells.Add(tableCellControl)
      '
    End Sub
    '
    Private ReadOnly Property GetControlObject() As DropDownList
      Get
        Return GetControl
      End Get
    End Property
    '
    Public Overrides Property StringValue() As String
      Get
        Return GetControlObject.SelectedValue
      End Get
      Set(ByVal value As String)
        GetControlObject.SelectedValue = value
      End Set
    End Property
    '
    Public Overrides Property Enabled() As Boolean
      Get
        Return GetControlObject.Enabled
      End Get
      Set(ByVal value As Boolean)
        GetControlObject.Enabled = value
      End Set
    End Property
    '
  End Class
  '
  Private Class UILable
    Inherits UIClass
    '
    Public Sub New(ByVal lable As String, ByVal name As UIEnum, ByVal form As ActivitySettingsPart, ByVal textColour As Color, ByVal controlList As ArrayList)
      MyBase.New(lable, name, form, controlList)
      '
      Dim control As Label
      Dim tableCellControl As New TableCell
      '
      control = New Label
      control.ID = controlName
      ' The label shows the caption it was built with. For the error label that caption is "", so
      ' its caption cell reads just ":".
      control.Text = lable
      control.ForeColor = textColour
      ' A fixed 9 cm width gives longer parser messages room to wrap.
      control.Width = New Unit(9, UnitType.Cm)
      '
      tableCellControl.Controls.Add(control)
      TableRow.Cells.Add(tableCellControl)
      '
    End Sub
    '
    Private ReadOnly Property GetControlObject() As Label
      Get
        Return GetControl
      End Get
    End Property
    '
    Public Overrides Property StringValue() As String
      Get
        Return GetControlObject.Text
      End Get
      Set(ByVal value As String)
        GetControlObject.Text = value
      End Set
    End Property
    '
    Public Overrides Property Enabled() As Boolean
      Get
        Return GetControlObject.Enabled
      End Get
      Set(ByVal value As Boolean)
        GetControlObject.Enabled = value
      End Set
    End Property
    '
  End Class
  '
  '
  Private Class UIEmailTemplates
    Inherits UIClass
    '
    Private _emailList As Hashtable = Nothing
    '
    Public Sub New(ByVal lable As String, ByVal name As UIEnum, ByVal form As ActivitySettingsPart, ByVal controlList As ArrayList)
      MyBase.New(lable, name, form, controlList)
      '
      Dim control As DropDownList
      Dim tableCellControl As New TableCell
      '
      control = New DropDownList
      control.ID = controlName
      '
      If _emailList Is Nothing OrElse _emailList.Count = 0 Then _emailList = New Hashtable
      For Each item As String In _emailList.Keys
        control.Items.Add(item)
      Next
      '
      tableCellControl.Controls.Add(control)
      TableRow.Cells.Add(tableCellControl)
      '
    End Sub
    '
    Private ReadOnly Property GetControlObject() As DropDownList
      Get
        Return GetControl
      End Get
    End Property
    '
    Public Function lookupGUID(ByVal templateGuid As Object) As String
      ' Scans every key and returns the first whose stored value equals the given value, or "???"
      ' when none does. The comparison is late-bound because the argument is an Object.
      Dim entry As String
      Dim guid As String
      '
      For Each entry In _emailList.Keys
        guid = _emailList.Item(entry)
        If templateGuid = guid Then
          Return entry
        End If
      Next
      '
      Return "???"
      '
    End Function
    '
    Public Overrides Property StringValue() As String
      Get
        Return GetControlObject.SelectedValue
      End Get
      Set(ByVal value As String)
        GetControlObject.SelectedValue = value
      End Set
    End Property
    '
    Public Property SelectedKey() As String
      Get
        ' The getter maps the selected item text to its stored value. The setter maps a stored
        ' value back to its key through lookupGUID and selects that key.
        Return _emailList.Item(StringValue)
      End Get
      Set(ByVal value As String)
        StringValue = lookupGUID(value)
      End Set
    End Property
    '
    Public Overrides Property Enabled() As Boolean
      Get
        Return GetControlObject.Enabled
      End Get
      Set(ByVal value As Boolean)
        GetControlObject.Enabled = value
      End Set
    End Property
    '
  End Class
  '--------------------------------------------------------------------------------------------------------------------
End Class
