' Evaluates a configured function expression against a resource-management request and saves the
' result, either on the request's target resource or in the containing workflow's dictionary. When
' enabled, the activity first captures the current request and reads its attribute changes. It
' then reads the target resource unless the request is a Create with no action workflow instances,
' and parses the function text. Next it resolves every XPath variable and every reference
' attribute in two loops, evaluates the function, and finally writes the result. The code steps
' share state through private fields such as the parser, the variable and reference tables and the
' result, so they only work in the order the Yes branch lists them. Any exception reaches the
' fault handler, which logs it and throws again.
Imports System
Imports System.Workflow.Activities
Imports Microsoft.ResourceManagement
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Workflow.ComponentModel
Imports System.Workflow.Runtime
Imports System.Diagnostics

Imports Microsoft.ResourceManagement.Workflow.Activities
Imports Microsoft.ResourceManagement.WebServices.WSResourceManagement

Imports System.Xml
Imports System.Xml.XPath

Imports System.Security.Cryptography.X509Certificates
Imports System.Workflow.ComponentModel.Compiler

''' <summary>
''' The activity tree has two top-level steps: an IfElse that runs the full pipeline (Yes) or only a
''' log line (No), followed by a completion log step. A fault handler for System.Exception covers
''' the whole sequence.
''' </summary>
<Serializable()> _
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class WorkflowPart
    Inherits SequenceActivity

    ''' <summary>
    ''' Child activities are created and nested by InitializeComponent. At run time the handlers
    ''' below reach readTarget, readReferenceAndAttributes, updateTarget and faultHandlerActivity1
    ''' directly, to set their ids and selections before they execute and to read their outcome
    ''' afterwards.
    ''' </summary>
    Private StoreWorkflowParameter As System.Workflow.Activities.CodeActivity
    Private updateTarget As Microsoft.ResourceManagement.Workflow.Activities.UpdateResourceActivity
    Private SaveReferenceData As System.Workflow.Activities.CodeActivity
    Private readReferenceAndAttributes As Microsoft.ResourceManagement.Workflow.Activities.ReadResourceActivity
    Private LoadXPath As System.Workflow.Activities.CodeActivity
    Private resolveGrammarActivity As Microsoft.ResourceManagement.Workflow.Activities.ResolveGrammarActivity
    Private readTarget As Microsoft.ResourceManagement.Workflow.Activities.ReadResourceActivity
    Private updateWorkflow As System.Workflow.Activities.IfElseBranchActivity
    Private updateObject As System.Workflow.Activities.IfElseBranchActivity
    Private sequenceActivity2 As System.Workflow.Activities.SequenceActivity
    Private sequenceActivity1 As System.Workflow.Activities.SequenceActivity
    Private ifElseBranchActivity2 As System.Workflow.Activities.IfElseBranchActivity
    Private isNotCreateOperation As System.Workflow.Activities.IfElseBranchActivity
    Private ExceptionDetected As System.Workflow.Activities.CodeActivity
    Private WorkflowDisabled As System.Workflow.Activities.CodeActivity
    Private ifUpdateTarget As System.Workflow.Activities.IfElseActivity
    Private EvaluateAndSaveResult As System.Workflow.Activities.CodeActivity
    Private LoadReferences As System.Workflow.Activities.WhileActivity
    Private LoadXpathLoop As System.Workflow.Activities.WhileActivity
    Private InitializeExpressionParser As System.Workflow.Activities.CodeActivity
    Private ifElseActivity1 As System.Workflow.Activities.IfElseActivity
    Private readChanges As System.Workflow.Activities.CodeActivity
    Private InitializeActivity As System.Workflow.Activities.CodeActivity
    Private currentRequestActivity1 As Microsoft.ResourceManagement.Workflow.Activities.CurrentRequestActivity
    Private faultHandlerActivity1 As System.Workflow.ComponentModel.FaultHandlerActivity
    Private No As System.Workflow.Activities.IfElseBranchActivity
    Private Yes As System.Workflow.Activities.IfElseBranchActivity
    Private faultHandlersActivity1 As System.Workflow.ComponentModel.FaultHandlersActivity
    Private WorkFlowCompleted As System.Workflow.Activities.CodeActivity
    Private IsWorkflowEnabled As System.Workflow.Activities.IfElseActivity

#Region "Designer generated code"
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeComponent()
        Me.CanModifyActivities = True
        Dim resource1 As Microsoft.ResourceManagement.WebServices.WSResourceManagement.UpdateRequestParameter = New Microsoft.ResourceManagement.WebServices.WSResourceManagement.UpdateRequestParameter
        Dim activitybind1 As System.Workflow.ComponentModel.ActivityBind = New System.Workflow.ComponentModel.ActivityBind
        Dim activitybind2 As System.Workflow.ComponentModel.ActivityBind = New System.Workflow.ComponentModel.ActivityBind
        Dim activitybind3 As System.Workflow.ComponentModel.ActivityBind = New System.Workflow.ComponentModel.ActivityBind
        Dim activitybind4 As System.Workflow.ComponentModel.ActivityBind = New System.Workflow.ComponentModel.ActivityBind
        Dim CodeCondition1 As System.Workflow.Activities.CodeCondition = New System.Workflow.Activities.CodeCondition
        Dim CodeCondition2 As System.Workflow.Activities.CodeCondition = New System.Workflow.Activities.CodeCondition
        Dim CodeCondition3 As System.Workflow.Activities.CodeCondition = New System.Workflow.Activities.CodeCondition
        Dim CodeCondition4 As System.Workflow.Activities.CodeCondition = New System.Workflow.Activities.CodeCondition
        Dim activitybind5 As System.Workflow.ComponentModel.ActivityBind = New System.Workflow.ComponentModel.ActivityBind
        Dim CodeCondition5 As System.Workflow.Activities.CodeCondition = New System.Workflow.Activities.CodeCondition
        Dim workflowserviceattributes1 As System.Workflow.Activities.WorkflowServiceAttributes = New System.Workflow.Activities.WorkflowServiceAttributes
        Me.StoreWorkflowParameter = New System.Workflow.Activities.CodeActivity
        Me.updateTarget = New Microsoft.ResourceManagement.Workflow.Activities.UpdateResourceActivity
        Me.SaveReferenceData = New System.Workflow.Activities.CodeActivity
        Me.readReferenceAndAttributes = New Microsoft.ResourceManagement.Workflow.Activities.ReadResourceActivity
        Me.LoadXPath = New System.Workflow.Activities.CodeActivity
        Me.resolveGrammarActivity = New Microsoft.ResourceManagement.Workflow.Activities.ResolveGrammarActivity
        Me.readTarget = New Microsoft.ResourceManagement.Workflow.Activities.ReadResourceActivity
        Me.updateWorkflow = New System.Workflow.Activities.IfElseBranchActivity
        Me.updateObject = New System.Workflow.Activities.IfElseBranchActivity
        Me.sequenceActivity2 = New System.Workflow.Activities.SequenceActivity
        Me.sequenceActivity1 = New System.Workflow.Activities.SequenceActivity
        Me.ifElseBranchActivity2 = New System.Workflow.Activities.IfElseBranchActivity
        Me.isNotCreateOperation = New System.Workflow.Activities.IfElseBranchActivity
        Me.ExceptionDetected = New System.Workflow.Activities.CodeActivity
        Me.WorkflowDisabled = New System.Workflow.Activities.CodeActivity
        Me.ifUpdateTarget = New System.Workflow.Activities.IfElseActivity
        Me.EvaluateAndSaveResult = New System.Workflow.Activities.CodeActivity
        Me.LoadReferences = New System.Workflow.Activities.WhileActivity
        Me.LoadXpathLoop = New System.Workflow.Activities.WhileActivity
        Me.InitializeExpressionParser = New System.Workflow.Activities.CodeActivity
        Me.ifElseActivity1 = New System.Workflow.Activities.IfElseActivity
        Me.readChanges = New System.Workflow.Activities.CodeActivity
        Me.InitializeActivity = New System.Workflow.Activities.CodeActivity
        Me.currentRequestActivity1 = New Microsoft.ResourceManagement.Workflow.Activities.CurrentRequestActivity
        Me.faultHandlerActivity1 = New System.Workflow.ComponentModel.FaultHandlerActivity
        Me.No = New System.Workflow.Activities.IfElseBranchActivity
        Me.Yes = New System.Workflow.Activities.IfElseBranchActivity
        Me.faultHandlersActivity1 = New System.Workflow.ComponentModel.FaultHandlersActivity
        Me.WorkFlowCompleted = New System.Workflow.Activities.CodeActivity
        Me.IsWorkflowEnabled = New System.Workflow.Activities.IfElseActivity
        '
        'StoreWorkflowParameter
        '
        Me.StoreWorkflowParameter.Name = "StoreWorkflowParameter"
        AddHandler Me.StoreWorkflowParameter.ExecuteCode, AddressOf Me.StoreWorkflowParameter_ExecuteCode
        '
        'updateTarget
        '
        Me.updateTarget.ActorId = New System.Guid("00000000-0000-0000-0000-000000000000")
        Me.updateTarget.Name = "updateTarget"
        Me.updateTarget.ResourceId = New System.Guid("00000000-0000-0000-0000-000000000000")
        resource1.Calculated = False
        resource1.Mode = Microsoft.ResourceManagement.WebServices.WSResourceManagement.UpdateMode.Modify
        resource1.Operation = Microsoft.ResourceManagement.WebServices.WSResourceManagement.OperationType.Put
        resource1.PropertyName = "Description"
        resource1.Target = New System.Guid("00000000-0000-0000-0000-000000000000")
        resource1.Value = Nothing
        Me.updateTarget.UpdateParameters = New Microsoft.ResourceManagement.WebServices.WSResourceManagement.UpdateRequestParameter() {resource1}
        '
        'SaveReferenceData
        '
        Me.SaveReferenceData.Name = "SaveReferenceData"
        AddHandler Me.SaveReferenceData.ExecuteCode, AddressOf Me.codeSaveReferenceData
        '
        'readReferenceAndAttributes
        '
        Me.readReferenceAndAttributes.ActorId = New System.Guid("00000000-0000-0000-0000-000000000000")
        Me.readReferenceAndAttributes.Name = "readReferenceAndAttributes"
        activitybind1.Name = "WorkflowPart"
        activitybind1.Path = "readReferenceAndAttributes_Resource"
        Me.readReferenceAndAttributes.ResourceId = New System.Guid("00000000-0000-0000-0000-000000000000")
        Me.readReferenceAndAttributes.SelectionAttributes = Nothing
        Me.readReferenceAndAttributes.SetBinding(Microsoft.ResourceManagement.Workflow.Activities.ReadResourceActivity.ResourceProperty, activitybind1)
        '
        'LoadXPath
        '
        Me.LoadXPath.Name = "LoadXPath"
        AddHandler Me.LoadXPath.ExecuteCode, AddressOf Me.codeActivityLoadxPath
        '
        'resolveGrammarActivity
        '
        activitybind2.Name = "WorkflowPart"
        activitybind2.Path = "resolveGrammarActivity_GrammarExpression"
        Me.resolveGrammarActivity.Name = "resolveGrammarActivity"
        activitybind3.Name = "WorkflowPart"
        activitybind3.Path = "resolveGrammarActivity_ResolvedExpression"
        Me.resolveGrammarActivity.WorkflowDictionaryKey = Nothing
        Me.resolveGrammarActivity.SetBinding(Microsoft.ResourceManagement.Workflow.Activities.ResolveGrammarActivity.GrammarExpressionProperty, activitybind2)
        Me.resolveGrammarActivity.SetBinding(Microsoft.ResourceManagement.Workflow.Activities.ResolveGrammarActivity.ResolvedExpressionProperty, activitybind3)
        '
        'readTarget
        '
        Me.readTarget.ActorId = New System.Guid("00000000-0000-0000-0000-000000000000")
        Me.readTarget.Name = "readTarget"
        activitybind4.Name = "WorkflowPart"
        activitybind4.Path = "readTarget_Resource"
        Me.readTarget.ResourceId = New System.Guid("00000000-0000-0000-0000-000000000000")
        Me.readTarget.SelectionAttributes = Nothing
        Me.readTarget.SetBinding(Microsoft.ResourceManagement.Workflow.Activities.ReadResourceActivity.ResourceProperty, activitybind4)
        '
        'updateWorkflow
        '
        Me.updateWorkflow.Activities.Add(Me.StoreWorkflowParameter)
        Me.updateWorkflow.Name = "updateWorkflow"
        '
        'updateObject
        '
        Me.updateObject.Activities.Add(Me.updateTarget)
        AddHandler CodeCondition1.Condition, AddressOf Me.ifCodeUpdateTarget
        Me.updateObject.Condition = CodeCondition1
        Me.updateObject.Name = "updateObject"
        '
        'sequenceActivity2
        '
        Me.sequenceActivity2.Activities.Add(Me.readReferenceAndAttributes)
        Me.sequenceActivity2.Activities.Add(Me.SaveReferenceData)
        Me.sequenceActivity2.Name = "sequenceActivity2"
        '
        'sequenceActivity1
        '
        Me.sequenceActivity1.Activities.Add(Me.resolveGrammarActivity)
        Me.sequenceActivity1.Activities.Add(Me.LoadXPath)
        Me.sequenceActivity1.Name = "sequenceActivity1"
        '
        'ifElseBranchActivity2
        '
        Me.ifElseBranchActivity2.Name = "ifElseBranchActivity2"
        '
        'isNotCreateOperation
        '
        Me.isNotCreateOperation.Activities.Add(Me.readTarget)
        AddHandler CodeCondition2.Condition, AddressOf Me.isNotCreateOperationCode
        Me.isNotCreateOperation.Condition = CodeCondition2
        Me.isNotCreateOperation.Name = "isNotCreateOperation"
        '
        'ExceptionDetected
        '
        Me.ExceptionDetected.Name = "ExceptionDetected"
        AddHandler Me.ExceptionDetected.ExecuteCode, AddressOf Me.ExceptionDetected_ExecuteCode
        '
        'WorkflowDisabled
        '
        Me.WorkflowDisabled.Name = "WorkflowDisabled"
        AddHandler Me.WorkflowDisabled.ExecuteCode, AddressOf Me.WorkflowDisabledCode
        '
        'ifUpdateTarget
        '
        Me.ifUpdateTarget.Activities.Add(Me.updateObject)
        Me.ifUpdateTarget.Activities.Add(Me.updateWorkflow)
        Me.ifUpdateTarget.Name = "ifUpdateTarget"
        '
        'EvaluateAndSaveResult
        '
        Me.EvaluateAndSaveResult.Name = "EvaluateAndSaveResult"
        AddHandler Me.EvaluateAndSaveResult.ExecuteCode, AddressOf Me.codeEvaluateAndSaveResult
        '
        'LoadReferences
        '
        Me.LoadReferences.Activities.Add(Me.sequenceActivity2)
        AddHandler CodeCondition3.Condition, AddressOf Me.whileAnyReferences
        Me.LoadReferences.Condition = CodeCondition3
        Me.LoadReferences.Name = "LoadReferences"
        '
        'LoadXpathLoop
        '
        Me.LoadXpathLoop.Activities.Add(Me.sequenceActivity1)
        AddHandler CodeCondition4.Condition, AddressOf Me.whileLoadxpath
        Me.LoadXpathLoop.Condition = CodeCondition4
        Me.LoadXpathLoop.Name = "LoadXpathLoop"
        '
        'InitializeExpressionParser
        '
        Me.InitializeExpressionParser.Name = "InitializeExpressionParser"
        AddHandler Me.InitializeExpressionParser.ExecuteCode, AddressOf Me.CodeInitializeExpressionParser
        '
        'ifElseActivity1
        '
        Me.ifElseActivity1.Activities.Add(Me.isNotCreateOperation)
        Me.ifElseActivity1.Activities.Add(Me.ifElseBranchActivity2)
        Me.ifElseActivity1.Name = "ifElseActivity1"
        '
        'readChanges
        '
        Me.readChanges.Name = "readChanges"
        AddHandler Me.readChanges.ExecuteCode, AddressOf Me.readChanges_ExecuteCode
        '
        'InitializeActivity
        '
        Me.InitializeActivity.Name = "InitializeActivity"
        AddHandler Me.InitializeActivity.ExecuteCode, AddressOf Me.InitializeUpdate
        '
        'currentRequestActivity1
        '
        activitybind5.Name = "WorkflowPart"
        activitybind5.Path = "CurrentRequest"
        Me.currentRequestActivity1.Name = "currentRequestActivity1"
        Me.currentRequestActivity1.SetBinding(Microsoft.ResourceManagement.Workflow.Activities.CurrentRequestActivity.CurrentRequestProperty, activitybind5)
        '
        'faultHandlerActivity1
        '
        Me.faultHandlerActivity1.Activities.Add(Me.ExceptionDetected)
        Me.faultHandlerActivity1.FaultType = GetType(System.Exception)
        Me.faultHandlerActivity1.Name = "faultHandlerActivity1"
        '
        'No
        '
        Me.No.Activities.Add(Me.WorkflowDisabled)
        Me.No.Name = "No"
        '
        'Yes
        '
        Me.Yes.Activities.Add(Me.currentRequestActivity1)
        Me.Yes.Activities.Add(Me.InitializeActivity)
        Me.Yes.Activities.Add(Me.readChanges)
        Me.Yes.Activities.Add(Me.ifElseActivity1)
        Me.Yes.Activities.Add(Me.InitializeExpressionParser)
        Me.Yes.Activities.Add(Me.LoadXpathLoop)
        Me.Yes.Activities.Add(Me.LoadReferences)
        Me.Yes.Activities.Add(Me.EvaluateAndSaveResult)
        Me.Yes.Activities.Add(Me.ifUpdateTarget)
        AddHandler CodeCondition5.Condition, AddressOf Me.WorkflowIsEnabled
        Me.Yes.Condition = CodeCondition5
        Me.Yes.Name = "Yes"
        '
        'faultHandlersActivity1
        '
        Me.faultHandlersActivity1.Activities.Add(Me.faultHandlerActivity1)
        Me.faultHandlersActivity1.Name = "faultHandlersActivity1"
        '
        'WorkFlowCompleted
        '
        Me.WorkFlowCompleted.Name = "WorkFlowCompleted"
        AddHandler Me.WorkFlowCompleted.ExecuteCode, AddressOf Me.WorkFlowCompletedCode
        '
        'IsWorkflowEnabled
        '
        Me.IsWorkflowEnabled.Activities.Add(Me.Yes)
        Me.IsWorkflowEnabled.Activities.Add(Me.No)
        Me.IsWorkflowEnabled.Name = "IsWorkflowEnabled"
        workflowserviceattributes1.ConfigurationName = "TELNORO.Workflow"
        workflowserviceattributes1.Name = "Workflow"
        '
        'WorkflowPart
        '
        Me.Activities.Add(Me.IsWorkflowEnabled)
        Me.Activities.Add(Me.WorkFlowCompleted)
        Me.Activities.Add(Me.faultHandlersActivity1)
        Me.Name = "WorkflowPart"
        Me.SetValue(System.Workflow.Activities.ReceiveActivity.WorkflowServiceAttributesProperty, workflowserviceattributes1)
        Me.CanModifyActivities = False

    End Sub

#End Region

    ''' <summary>
    ''' Each configuration value is stored per activity instance through these registered dependency
    ''' properties, so the properties below read and write through GetValue and SetValue rather than
    ''' plain backing fields.
    ''' </summary>
    Public Shared WorkflowEnabledProperty As DependencyProperty = DependencyProperty.Register("WorkflowEnabled", GetType(System.Boolean), GetType(WorkflowPart))
    Public Shared LogMessageProperty As DependencyProperty = DependencyProperty.Register("LogMessage", GetType(System.String), GetType(WorkflowPart))
    Public Shared FunctionTextProperty As DependencyProperty = DependencyProperty.Register("FunctionText", GetType(System.String), GetType(WorkflowPart))
    Public Shared DestinationTypeProperty As DependencyProperty = DependencyProperty.Register("DestinationType", GetType(System.String), GetType(WorkflowPart))
    Public Shared DestinationProperty As DependencyProperty = DependencyProperty.Register("Destination", GetType(System.String), GetType(WorkflowPart))
    Public Shared ControlTitleProperty As DependencyProperty = DependencyProperty.Register("ControlTitle", GetType(System.String), GetType(WorkflowPart))


    ''' <summary>
    ''' Read by the WorkflowIsEnabled condition to choose between the Yes pipeline and the No
    ''' branch.
    ''' </summary>
    Public Property WorkflowEnabled() As System.Boolean
        Get
            Return CType(GetValue(WorkflowEnabledProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(WorkflowEnabledProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Passed to every LoggingClass created here, alongside controlFile.
    ''' </summary>
    Public Property LogMessage() As System.String
        Get
            Return CType(GetValue(LogMessageProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(LogMessageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The expression text that is parsed in CodeInitializeExpressionParser and logged again just
    ''' before evaluation.
    ''' </summary>
    Public Property FunctionText() As System.String
        Get
            Return CType(GetValue(FunctionTextProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(FunctionTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Compared exactly, and case-sensitively, with UIpart.DestinationEnum.Target.ToString in
    ''' ifCodeUpdateTarget. Any other value sends the result to the workflow dictionary instead of
    ''' the target resource.
    ''' </summary>
    <Browsable(True)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    <Category("DestinationType Category")> _
    <Description("DestinationType")> _
    Public Property DestinationType() As System.String
        Get
            Return CType(GetValue(DestinationTypeProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DestinationTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Names the target attribute to update or, when the result goes to the workflow, the
    ''' WorkflowDictionary key.
    ''' </summary>
    Public Property Destination() As System.String
        Get
            Return CType(GetValue(DestinationProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DestinationProperty, value)
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    <Browsable(True)> _
    <Category("ControlTitle Category")> _
    <Description("ControlTitle")> _
    Public Property ControlTitle() As System.String
        Get
            Return CType(GetValue(ControlTitleProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(ControlTitleProperty, value)
        End Set
    End Property

    Public Const VELBERIO_ROOT_FOLDER As String = "C:\FIMProject\"
    ''' <summary>
    ''' Created by InitializeUpdate or WorkflowDisabledCode, whichever branch runs. Every other
    ''' handler calls it, so those two must run before anything else logs.
    ''' </summary>
    Public logging As LoggingClass
    Public controlFile As T4FIMcontrolFileClass

    ''' <summary>
    ''' InitializeUpdate only runs on the enabled branch, so controlFile and logging are created
    ''' here.
    ''' </summary>
    Private Sub WorkflowDisabledCode(ByVal sender As System.Object, ByVal e As System.EventArgs)
        controlFile = New T4FIMcontrolFileClass()
        logging = New LoggingClass(LogMessage, controlFile)
        logging.log("Activity disabled", LoggingClass.LoggingLevelEnum.Information)
    End Sub


    ''' <summary>
    ''' Condition of the Yes branch. When it returns False, the IfElse falls through to the No
    ''' branch, which has no condition of its own.
    ''' </summary>
    Private Sub WorkflowIsEnabled(ByVal sender As System.Object, ByVal e As System.Workflow.Activities.ConditionalEventArgs)
        e.Result = WorkflowEnabled
    End Sub

#Region "Activity parameters"

    ''' <summary>
    ''' Bound as the Resource output of readTarget. When readTarget is skipped, it is never set by
    ''' this activity, yet it is still handed to the parser and checked by lookupName and
    ''' ifCodeUpdateTarget.
    ''' </summary>
    <Browsable(True)> _
    <Category("Parameters")> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property readTarget_Resource() As Microsoft.ResourceManagement.WebServices.WSResourceManagement.ResourceType
        Get
            Return CType(GetValue(WorkflowPart.readTarget_ResourceProperty), Microsoft.ResourceManagement.WebServices.WSResourceManagement.ResourceType)
        End Get
        Set(ByVal value As Microsoft.ResourceManagement.WebServices.WSResourceManagement.ResourceType)
            SetValue(WorkflowPart.readTarget_ResourceProperty, value)
        End Set
    End Property
    Public Shared readTarget_ResourceProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("readTarget_Resource", GetType(Microsoft.ResourceManagement.WebServices.WSResourceManagement.ResourceType), GetType(WorkflowPart))

    ''' <summary>
    ''' Input of resolveGrammarActivity. whileLoadxpath sets it to one queued XPath expression
    ''' before each loop pass, and codeActivityLoadxPath uses it as the key when storing the
    ''' resolved value.
    ''' </summary>
    <Category("Misc")> _
        <Browsable(True)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
       Public Property resolveGrammarActivity_GrammarExpression() As System.String
        Get
            Return CType(GetValue(WorkflowPart.resolveGrammarActivity_GrammarExpressionProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(WorkflowPart.resolveGrammarActivity_GrammarExpressionProperty, value)
        End Set
    End Property
    Public Shared resolveGrammarActivity_GrammarExpressionProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("resolveGrammarActivity_GrammarExpression", GetType(System.String), GetType(WorkflowPart))

    ''' <summary>
    ''' Output of resolveGrammarActivity for the expression set in
    ''' resolveGrammarActivity_GrammarExpression. codeActivityLoadxPath unescapes it.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    <Browsable(True)> _
    <Category("Misc")> _
    Public Property resolveGrammarActivity_ResolvedExpression() As System.String
        Get
            Return CType(GetValue(WorkflowPart.resolveGrammarActivity_ResolvedExpressionProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(WorkflowPart.resolveGrammarActivity_ResolvedExpressionProperty, value)
        End Set
    End Property
    Public Shared resolveGrammarActivity_ResolvedExpressionProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("resolveGrammarActivity_ResolvedExpression", GetType(System.String), GetType(WorkflowPart))

#End Region

    ''' <summary>
    ''' The parser is constructed with the very Hashtable and SortedList objects that the resolution
    ''' loops fill later, plus the change list and the target resource.
    ''' </summary>
    Private _exp As ExpressionCompiler.VELBERIOParseExpressionClass
    ''' <summary>
    ''' Used as ActorId for readTarget, readReferenceAndAttributes and updateTarget.
    ''' </summary>
    Private mFIMserviceAccountGUID As Guid
    ''' <summary>
    ''' Keyed by lowercased attribute name, with RequestUpdate values. Only the first change seen
    ''' for an attribute is kept.
    ''' </summary>
    Private requestForModificationList As System.Collections.Hashtable
    ''' <summary>
    ''' Captured in readChanges_ExecuteCode and read by isNotCreateOperationCode, which runs
    ''' immediately after it.
    ''' </summary>
    Private mOperationType As Microsoft.ResourceManagement.WebServices.WSResourceManagement.OperationType

    ''' <summary>
    ''' Holds one attribute change taken from the request: the attribute name as written, the change
    ''' kind, the converted value and its type.
    ''' </summary>
    <Serializable()> _
    Public Class RequestUpdate
        ''' <summary>
        ''' The value none marks a change from a non-Create operation that carried no Mode element.
        ''' </summary>
        Public Enum modificationTypeEnum
            none
            add
            modify
            delete
        End Enum
        Private mAttributeType As AttributeTypeEnum
        Private mAttributeName As String
        Private mModificationType As modificationTypeEnum
        Private mValue As Object

        Public Sub New(ByVal attributeName As String, ByVal modificationType As modificationTypeEnum, ByVal attributeType As AttributeTypeEnum, ByVal value As Object)
            mAttributeName = attributeName
            mModificationType = modificationType
            mAttributeType = attributeType
            mValue = value
        End Sub

        ''' <summary>
        ''' The only member that can change after construction.
        ''' </summary>
        Public Property attributeType As AttributeTypeEnum
            Get
                Return mAttributeType
            End Get
            Set(ByVal value As AttributeTypeEnum)
                mAttributeType = value
            End Set
        End Property

        Public ReadOnly Property attributeName As String
            Get
                Return mAttributeName
            End Get
        End Property

        Public ReadOnly Property modificationType As modificationTypeEnum
            Get
                Return mModificationType
            End Get
        End Property

        Public ReadOnly Property value As Object
            Get
                Return mValue
            End Get
        End Property

    End Class

    ''' <summary>
    ''' First code step of the enabled branch; it runs right after currentRequestActivity1 has
    ''' filled CurrentRequest. It creates the logging objects and points readTarget at the
    ''' containing workflow's target.
    ''' </summary>
    Public Sub InitializeUpdate(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            controlFile = New T4FIMcontrolFileClass()
            logging = New LoggingClass(LogMessage, controlFile)
            ' An empty entry separates this run from earlier ones in the log.
            logging.log("", LoggingClass.LoggingLevelEnum.Information)
            logging.log("InitializeUpdate start", LoggingClass.LoggingLevelEnum.Information)

            Dim workflow As SequentialWorkflow = Nothing

            ' The containing SequentialWorkflow supplies TargetId. Without it, nothing could be
            ' read or updated, so the step fails.
            If Not SequentialWorkflow.TryGetContainingWorkflow(Me, workflow) Then
                Throw New InvalidOperationException("Unable to get Containing Workflow")
            End If

            'Here we set the Target Guid.
            logging.log("Start workflow - TargetId = " & workflow.TargetId.ToString, LoggingClass.LoggingLevelEnum.Information)
            ' These settings matter only if the isNotCreateOperation branch later runs readTarget.
            ' updateTarget copies the same ResourceId even when the read is skipped.
            readTarget.ActorId = mFIMserviceAccountGUID
            readTarget.ResourceId = workflow.TargetId

            logging.log("InitializeUpdate complete", LoggingClass.LoggingLevelEnum.Information)
        Catch ex As Exception
            logging.throwException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns each XML RequestParameter string of the current request into a RequestUpdate entry in
    ''' requestForModificationList. The parser later receives that list.
    ''' </summary>
    Private Sub readChanges_ExecuteCode(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim modificationType As RequestUpdate.modificationTypeEnum
        Try
            logging.log("readChanges_ExecuteCode", LoggingClass.LoggingLevelEnum.Information)

            ' A fresh table on every run, so no changes carry over from an earlier execution.
            requestForModificationList = New System.Collections.Hashtable
            mOperationType = Me.CurrentRequest.Operation
            Dim elem As System.Xml.XmlDocument = New System.Xml.XmlDocument
            ' With no resolver, the XmlDocument does not fetch external resources such as DTDs or
            ' entities named in the parameter text.
            elem.XmlResolver = Nothing
            For Each rp As String In CurrentRequest.RequestParameters

                ' The same XmlDocument is reused. LoadXml replaces its whole content for each
                ' parameter.
                elem.LoadXml(rp)
                Dim paraElem As System.Xml.XmlNode = elem.SelectSingleNode("RequestParameter")
                ' Parameters without a PropertyName element are skipped and produce no entry.
                If Not paraElem.SelectSingleNode("PropertyName") Is Nothing Then
                    Dim Attribute As String = paraElem.SelectSingleNode("PropertyName").InnerText
                    ' The lowercased name is the table key, so "DisplayName" and "displayname"
                    ' count as the same attribute.
                    Dim AttributeLower As String = Attribute.ToLower
                    ' A Mode, when present, overrides the add set for a Create; any other
                    ' operation starts from none. Any Mode outside the four listed is logged and
                    ' aborts the whole read.
                    If paraElem.SelectSingleNode("Operation").InnerText.ToLower = "create" Then
                        modificationType = RequestUpdate.modificationTypeEnum.add
                    Else
                        modificationType = RequestUpdate.modificationTypeEnum.none
                    End If
                    If Not paraElem.SelectSingleNode("Mode") Is Nothing Then
                        Select Case paraElem.SelectSingleNode("Mode").InnerText.ToLower
                            Case Is = "insert"
                                modificationType = RequestUpdate.modificationTypeEnum.add
                            Case Is = "modify"
                                modificationType = RequestUpdate.modificationTypeEnum.modify
                            Case Is = "remove"
                                modificationType = RequestUpdate.modificationTypeEnum.delete
                            Case Is = "add"
                                modificationType = RequestUpdate.modificationTypeEnum.add
                            Case Else
                                logging.log("Unknown change type:" + paraElem.SelectSingleNode("Mode").InnerText, LoggingClass.LoggingLevelEnum.Errors)
                                Throw New Exception()
                        End Select
                    End If
                    Dim value As Object
                    Dim attributeType As AttributeTypeEnum
                    ' A missing Value element always means delete, whatever Mode said. The
                    ' placeholder string stands in as the value so that the entry still has a
                    ' String type.
                    If paraElem.SelectSingleNode("Value") Is Nothing Then
                        modificationType = RequestUpdate.modificationTypeEnum.delete
                        value = "#varaible deleted"
                        attributeType = AttributeTypeEnum.String
                    Else
                        Dim svalue As String = paraElem.SelectSingleNode("Value").InnerText
                        ' The attribute is looked up by its literal qualified name, so the type
                        ' prefix must be written as xsi.
                        Dim itemtype As String = paraElem.SelectSingleNode("Value").Attributes("xsi:type").Value
                        Select Case itemtype.ToLower
                            Case Is = "xsd:boolean"
                                attributeType = AttributeTypeEnum.Boolean
                                value = (svalue.ToLower = "true")
                            Case Is = "xsd:datetime"
                                ' Fractional seconds are cut at the first dot, and the rest must
                                ' match yyyy-MM-ddTHH:mm:ss exactly. A value ending in a zone
                                ' marker, with no fraction before it, fails ParseExact.
                                Dim theTime() As String = svalue.Split("."c)
                                Dim Timestr As String = theTime(0)
                                attributeType = AttributeTypeEnum.DateTime
                                value = DateTime.ParseExact(Timestr, "yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat)
                            Case Is = "xsd:string"
                                attributeType = AttributeTypeEnum.String
                                value = svalue
                            ' Matched by the literal prefix q1. The Guid marks the value as a
                            ' Reference, which whileAnyReferences later requires.
                            Case Is = "q1:guid"
                                attributeType = AttributeTypeEnum.Reference
                                value = New Guid(svalue)
                            Case Is = "xsd:base64binary"
                                attributeType = AttributeTypeEnum.Binary
                                value = System.Convert.FromBase64String(svalue)
                            ' Integer attributes are parsed as Int64. A value outside that range
                            ' makes Convert throw.
                            Case Is = "xsd:long"
                                attributeType = AttributeTypeEnum.Integer
                                value = System.Convert.ToInt64(svalue)
                            Case Else
                                Throw New Exception(String.Format("No code for attribute conversion for type '{0}'", itemtype))
                        End Select
                    End If
                    Dim change = New RequestUpdate(Attribute, modificationType, attributeType, value)
                    ' Example: two Insert parameters for the same multi-valued attribute keep only
                    ' the first value. The second is logged as a warning and dropped.
                    If requestForModificationList.ContainsKey(AttributeLower) Then
                        logging.log(String.Format("readChanges: we can only cope with single value attributes - {0} has multiple changes", Attribute), LoggingClass.LoggingLevelEnum.Warning)
                    Else
                        logging.log(String.Format("Modification request: {0} {1} {2}", modificationType.ToString(), Attribute, value), LoggingClass.LoggingLevelEnum.Information)
                        requestForModificationList.Add(AttributeLower, change)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any failure in the loop ends the whole read. It is written to the event log and the
            ' activity log, then rethrown with its original stack.
            Dim msg = String.Format("Exception detected: '{0}' {1}", ex.Message, ex.StackTrace)
            Try
                ' A failure to write the event log is swallowed so it cannot replace the
                ' exception being reported.
                EventLog.WriteEntry("FenvaRa Function Evaluator v4.0.0.1", msg, EventLogEntryType.Error)
            Catch ex2 As Exception
            End Try
            logging.log(msg, LoggingClass.LoggingLevelEnum.Errors)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Chooses whether readTarget runs. It returns True when the request has action workflow
    ''' instances, whatever the operation. Otherwise it returns True only for non-Create operations.
    ''' Example: a Create with no action workflow instances takes the empty ifElseBranchActivity2,
    ''' so the target is not read.
    ''' </summary>
    Private Sub isNotCreateOperationCode(ByVal sender As System.Object, ByVal e As System.Workflow.Activities.ConditionalEventArgs)
        If Not CurrentRequest.ActionWorkflowInstances Is Nothing Then
            e.Result = True
        Else
            e.Result = (mOperationType <> Microsoft.ResourceManagement.WebServices.WSResourceManagement.OperationType.Create)
        End If
    End Sub

    ''' <summary>
    ''' Returns the decoded text content of str. A Nothing str concatenates to "&lt;x&gt;&lt;/x&gt;"
    ''' and yields an empty string.
    ''' </summary>
    Private Function unescapeXML(ByVal str As String) As String
        Dim XMLDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        XMLDoc.LoadXml("<x>" + str + "</x>")
        unescapeXML = XMLDoc.InnerText
    End Function

    ''' <summary>
    ''' Keys are the XPath expressions found by the parser. Values are filled in by
    ''' codeActivityLoadxPath, or by a "#No value for" placeholder when the target attribute is
    ''' empty.
    ''' </summary>
    Private _xpathVariables As System.Collections.Hashtable
    ''' <summary>
    ''' Keys take the form "referenceVariable/attribute" and are visited in sorted order.
    ''' codeSaveReferenceData stores each read value under its full key.
    ''' </summary>
    Private _references As SortedList(Of String, Object)
    ''' <summary>
    ''' A 1-based work queue that whileLoadxpath drains from the front, one expression per loop
    ''' pass.
    ''' </summary>
    Private _xpathExpression As Microsoft.VisualBasic.Collection
    Private _referenceExpression As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Prefix of XPath expressions that point at the target resource. Such expressions can be
    ''' skipped when their first attribute has no value.
    ''' </summary>
    Private Const XPATH_TARGET_START As String = "[//Target/"

    ''' <summary>
    ''' Runs after readChanges and the optional target read, so both are available to the parser. It
    ''' parses FunctionText and fills the two queues that drive the XPath and reference loops.
    ''' </summary>
    Private Sub CodeInitializeExpressionParser(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            logging.log("Initialize expression parser start", LoggingClass.LoggingLevelEnum.Information)

            Me._xpathVariables = New System.Collections.Hashtable
            Me._references = New SortedList(Of String, Object)
            Me._exp = New ExpressionCompiler.VELBERIOParseExpressionClass(Me, readTarget_Resource, Me.requestForModificationList, Me._xpathVariables, Me._references)
            logging.log("Parse function:" + FunctionText, LoggingClass.LoggingLevelEnum.Information)
            ' The keys iterated below are whatever the XPath and reference collections hold once
            ' parsing returns.
            Me._exp = Me._exp.ParseExpression(FunctionText, False)
            Me._xpathExpression = New Microsoft.VisualBasic.Collection
            Dim placeholders As New System.Collections.Hashtable
            logging.log("Collecting xpath expressions", LoggingClass.LoggingLevelEnum.Information)
            ' Placeholder values are collected separately and applied after this loop. Changing
            ' the Hashtable while enumerating its Keys would invalidate the enumerator.
            For Each xpathEx As String In Me._xpathVariables.Keys
                logging.log(vbTab & "'" + xpathEx + "'", LoggingClass.LoggingLevelEnum.Information)
                Dim load As Boolean = True
                Try
                    ' Example: "[//Target/Manager/DisplayName]" leaves "Manager/DisplayName" after
                    ' the prefix, and the split keeps "Manager". Likewise, "[//Target/Manager]"
                    ' gives "Manager]", which becomes "Manager" once the bracket is removed. If
                    ' that variable's value starts with "#No value for ", the expression is not
                    ' queued and receives "#No value for Manager#" instead.
                    If xpathEx.StartsWith(XPATH_TARGET_START) Then
                        Dim targetAttribute As String = xpathEx.Substring(XPATH_TARGET_START.Length)
                        Dim theXpath() = targetAttribute.Split("/"c)
                        If theXpath.Length > 0 Then
                            Dim targetAttributeName As String = theXpath(0)
                            targetAttributeName = targetAttributeName.Replace("]", "")
                            If Me._exp.getVariable(targetAttributeName).value.ToString.StartsWith("#No value for ") Then
                                load = False
                                placeholders.Add(xpathEx, "#No value for " + targetAttributeName + "#")
                            End If
                        End If
                    End If
                Catch ex As Exception
                    logging.log("Error: " + ex.Message + "-" + ex.StackTrace, LoggingClass.LoggingLevelEnum.Information)
                End Try
                If load Then
                    Me._xpathExpression.Add(xpathEx)
                End If
            Next
            For Each key As Object In placeholders.Keys
                Me._xpathVariables.Item(key) = placeholders.Item(key)
            Next
            Me._referenceExpression = New Microsoft.VisualBasic.Collection
            logging.log("Collecting reference expressions", LoggingClass.LoggingLevelEnum.Information)
            For Each refEx As String In Me._references.Keys
                logging.log(vbTab & "'" + refEx + "'", LoggingClass.LoggingLevelEnum.Information)
                Me._referenceExpression.Add(refEx)
            Next
            logging.log("Initialize expression parser complete", LoggingClass.LoggingLevelEnum.Information)
        Catch ex As Exception
            logging.throwException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' WhileActivity evaluates this condition before every pass. Each True result pops the first
    ''' queued expression into the grammar input, so the loop runs once per expression and stops
    ''' when the queue is empty.
    ''' </summary>
    Private Sub whileLoadxpath(ByVal sender As System.Object, ByVal e As System.Workflow.Activities.ConditionalEventArgs)
        Try
            e.Result = (Me._xpathExpression.Count > 0)
            If e.Result Then
                ' Microsoft.VisualBasic.Collection is 1-based, so index 1 is the head of the
                ' queue.
                logging.log("Evaluate value for: " & Me._xpathExpression(1), LoggingClass.LoggingLevelEnum.Information)
                Me.resolveGrammarActivity_GrammarExpression = Me._xpathExpression(1)
                Me._xpathExpression.Remove(1)
            End If
        Catch ex As Exception
            logging.throwException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Body step after resolveGrammarActivity. It stores the resolved value under the same
    ''' expression key, replacing what the parser left there.
    ''' </summary>
    Private Sub codeActivityLoadxPath(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' The value is wrapped in an element and reloaded so XML entities are decoded, e.g. "A
            ' &amp; B" becomes "A & B". Text that is not well-formed inside that element, such as
            ' a bare "<", makes LoadXml throw.
            Dim formattedExpression As String = Me.unescapeXML(Me.resolveGrammarActivity_ResolvedExpression)
            logging.log(String.Format("Value for '{0}' = '{1}'", Me.resolveGrammarActivity_GrammarExpression, formattedExpression), LoggingClass.LoggingLevelEnum.Information)
            Me._xpathVariables.Item(Me.resolveGrammarActivity_GrammarExpression) = formattedExpression
        Catch ex As Exception
            logging.throwException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Set in whileAnyReferences and read by codeSaveReferenceData in the same loop pass.
    ''' </summary>
    Private mCurrentReferenceName As String

    ''' <summary>
    ''' Loop condition that also prepares readReferenceAndAttributes for the next queued reference.
    ''' Example: "Manager/DisplayName" looks up variable Manager, reads the resource whose id is its
    ''' Guid, and selects only DisplayName. Each key needs at least one "/", and only the first two
    ''' segments are used.
    ''' </summary>
    Private Sub whileAnyReferences(ByVal sender As System.Object, ByVal e As System.Workflow.Activities.ConditionalEventArgs)
        e.Result = (Me._referenceExpression.Count > 0)
        If e.Result Then
            mCurrentReferenceName = Me._referenceExpression(1)
            logging.log("Evaluate reference for: " + mCurrentReferenceName, LoggingClass.LoggingLevelEnum.Information)
            readReferenceAndAttributes.ActorId = mFIMserviceAccountGUID
            Dim theXpath() = mCurrentReferenceName.Split("/"c)
            Dim refAttribute As VELBERIO.FunctionEvaluator.ExpressionCompiler.VELBERIOParseExpressionClass.ExpressionParserNode = Me._exp.getVariable(theXpath(0))
            ' The variable must be a reference: a Guid from the request or the target's
            ' UniqueIdentifier, whose Guid is the ResourceId to read.
            If refAttribute.ValueType <> AttributeTypeEnum.Reference Then
                Throw New Exception(String.Format("Attribute {0} is not a reference attribute. Used in {1}", theXpath(0), Me._referenceExpression(1)))
            End If
            ' A Guid value is used directly. Any other value is asked late-bound for GetGuid.
            readReferenceAndAttributes.ResourceId = If(TypeOf refAttribute.value Is Guid, refAttribute.value, refAttribute.value.GetGuid)
            Dim attributes(0) As String
            mResourceAttributeName = theXpath(1)
            attributes(0) = mResourceAttributeName
            readReferenceAndAttributes.SelectionAttributes = attributes
            Me._referenceExpression.Remove(1)
        End If
    End Sub

    Private mResourceAttributeName As String

    ''' <summary>
    ''' Example: after reading Manager's DisplayName, the value is stored as
    ''' _references("Manager/DisplayName"). The same attribute name indexes the returned resource.
    ''' </summary>
    Private Sub codeSaveReferenceData(ByVal sender As System.Object, ByVal e As System.EventArgs)
        logging.log(String.Format("Value for {0} is '{1}'", mResourceAttributeName, Me.readReferenceAndAttributes_Resource(mResourceAttributeName)), LoggingClass.LoggingLevelEnum.Information)
        Me._references(mCurrentReferenceName) = Me.readReferenceAndAttributes_Resource(mResourceAttributeName)
    End Sub

    ''' <summary>
    ''' Untyped, so it holds whatever evaluate returns: a single value, a List(Of String) or
    ''' Nothing.
    ''' </summary>
    Private _result
    ''' <summary>
    ''' Runs after both loops, when every XPath and reference value has been filled in.
    ''' </summary>
    Private Sub codeEvaluateAndSaveResult(ByVal sender As System.Object, ByVal e As System.EventArgs)
        logging.log("Execute function:" + FunctionText, LoggingClass.LoggingLevelEnum.Information)
        _result = Me._exp.evaluate
        logging.log(String.Format("Function value='{0}'", _result), LoggingClass.LoggingLevelEnum.Information)
    End Sub

    Private mNextUpdate As Integer

    ''' <summary>
    ''' Condition of the updateObject branch. When it returns False, the updateWorkflow branch
    ''' stores _result in the workflow dictionary. That includes the case where DestinationType is
    ''' Target but a list result already matches the target, because e.Result is then reset to
    ''' False.
    ''' </summary>
    Private Sub ifCodeUpdateTarget(ByVal sender As System.Object, ByVal e As System.Workflow.Activities.ConditionalEventArgs)
        Try
            logging.log(String.Format("Save result '{0}' to '{1}'", _result, Destination), LoggingClass.LoggingLevelEnum.Information)
            ' The comparison is against the enum member's name, so DestinationType must spell it
            ' exactly.
            e.Result = DestinationType = UIpart.DestinationEnum.Target.ToString
            If e.Result Then
                logging.log(String.Format("Updating {0} object", Destination), LoggingClass.LoggingLevelEnum.Information)

                Dim workflow As SequentialWorkflow = Nothing
                If Not SequentialWorkflow.TryGetContainingWorkflow(Me, workflow) Then
                    Throw New InvalidOperationException("Unable to get Containing Workflow")
                End If
                Me.updateTarget.ActorId = mFIMserviceAccountGUID
                ' The ResourceId set in InitializeUpdate is reused even when the read itself was
                ' skipped.
                Me.updateTarget.ResourceId = readTarget.ResourceId

                ' Uses the target's own casing for the attribute when it can find it, and falls
                ' back to Destination as given.
                Dim destAttributeName As String = Me.lookupName(Destination)
                If destAttributeName Is Nothing Then
                    logging.log("Destination attribute name not found in target", LoggingClass.LoggingLevelEnum.Errors)
                    Throw New Exception(String.Format("Destination variable '{0}' not found in target", Destination))
                End If

                ' The result counts as multi-valued only when its runtime type is exactly List(Of
                ' String). Any other type, including other list types and Nothing, takes the
                ' single-value branch below.
                If _result IsNot Nothing AndAlso _result.GetType.ToString.ToLower = "system.collections.generic.list`1[system.string]" Then
                    'We are handling a multivalue attribute
                    'We must do two loops:
                    'First to compare result list and target list and then add all result items that are not members, to the update list.
                    'Second to compare the target list and add the objects of the target list that are not present in the result list to the update list.
                    Me.updateTarget.UpdateParameters = Nothing
                    ' When this list is Nothing, or the target was not read, every result item
                    ' becomes an Insert and nothing is removed.
                    Dim targetList As List(Of String) = If(readTarget.Resource Is Nothing, Nothing, CType(readTarget.Resource.Item(destAttributeName), System.Collections.Generic.List(Of String)))
                    Dim targetAttributes() As UpdateRequestParameter = Nothing
                    ' rndx is the index of the last filled slot, so -1 means no changes yet. Each
                    ' new change grows the array by one through ReDim Preserve.
                    Dim rndx As Integer = -1
                    ' Example with case-insensitive matching: result {"a","B"} against target
                    ' {"b","c"} adds Insert "a" here. The second loop then adds Remove "c", giving
                    ' rndx = 1.
                    For Each rstring In CType(_result, List(Of String))
                        Dim notFound As Boolean = True
                        If Not (targetList Is Nothing) Then
                            For Each tString As String In targetList
                                If rstring.ToLower = tString.ToLower Then
                                    notFound = False
                                    Exit For
                                End If
                            Next
                        End If
                        If notFound Then
                            rndx = rndx + 1
                            ReDim Preserve targetAttributes(rndx)
                            targetAttributes(rndx) = New UpdateRequestParameter(destAttributeName, UpdateMode.Insert, rstring)
                        End If
                    Next
                    If Not (targetList Is Nothing) Then
                        For Each tString In targetList
                            Dim notFound As Boolean = True
                            For Each rString In CType(_result, List(Of String))
                                If rString.ToLower = tString.ToLower Then
                                    notFound = False
                                    Exit For
                                End If
                            Next
                            If notFound Then
                                rndx = rndx + 1
                                ReDim Preserve targetAttributes(rndx)
                                targetAttributes(rndx) = New UpdateRequestParameter(destAttributeName, UpdateMode.Remove, tString)
                            End If
                        Next
                    End If
                    ' False when the lists already match. updateTarget then keeps Nothing as its
                    ' parameters and is not run.
                    e.Result = rndx >= 0
                    If e.Result Then
                        Me.updateTarget.UpdateParameters = targetAttributes
                    End If
                Else
                    logging.log("Setting update for single value parameter", LoggingClass.LoggingLevelEnum.Information)
                    logging.log(vbTab + String.Format("{0} = '{1}'", "PropertyName", Destination), LoggingClass.LoggingLevelEnum.Information)
                    logging.log(vbTab + String.Format("{0} = '{1}'", "Value", _result), LoggingClass.LoggingLevelEnum.Information)

                    'we always set the value, even if it is null
                    'The UpdateValue activity doesn't allow setting the value to Null. To achieve this we reassign the UpdateParameters array using Replace and Null (we don't set the property when we have the multi-valued changes)

                    Me.updateTarget.UpdateParameters = New Microsoft.ResourceManagement.WebServices.WSResourceManagement.UpdateRequestParameter() {New UpdateRequestParameter(destAttributeName, UpdateMode.Modify, _result)}
                End If
            End If

        Catch ex As Exception
            logging.throwException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the property name with the casing used in the target resource; when none matches,
    ''' or the target was not read (a Create without action workflow instances), destName comes
    ''' back unchanged.
    ''' </summary>
    Private Function lookupName(ByVal destName As String) As String
        If readTarget.Resource Is Nothing Then Return destName
        For Each key As String In readTarget.Resource.ResourceProperties.Keys
            If key.ToLower = destName.ToLower Then
                Return key
            End If
        Next
        Return destName
    End Function

    ''' <summary>
    ''' Runs only on the updateWorkflow branch. It saves _result under Destination in the containing
    ''' workflow's WorkflowDictionary, where later workflow steps can read it.
    ''' </summary>
    Private Sub StoreWorkflowParameter_ExecuteCode(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim workflow As SequentialWorkflow = Nothing

        If Not SequentialWorkflow.TryGetContainingWorkflow(Me, workflow) Then
            Throw New InvalidOperationException("Unable to get Containing Workflow")
        End If

        Dim key As String = Me.Destination
        logging.log(String.Format("Store '{0}' in [//WorkflowData/{1}]", _result, key), LoggingClass.LoggingLevelEnum.Information)
        ' An existing key is overwritten in place, and Add is used only for a new key.
        If workflow.WorkflowDictionary.ContainsKey(key) Then
            workflow.WorkflowDictionary(key) = _result
        Else
            workflow.WorkflowDictionary.Add(key, _result)
        End If
    End Sub

    ''' <summary>
    ''' Follows IsWorkflowEnabled whichever branch ran, so this message is also logged when the
    ''' activity is disabled.
    ''' </summary>
    Private Sub WorkFlowCompletedCode(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            logging.log("Workflow completed without error", LoggingClass.LoggingLevelEnum.Information)
        Catch ex As Exception
            logging.throwException(ex)
        End Try

    End Sub

#Region "Activity parameters"

    ''' <summary>
    ''' Bound as the CurrentRequest output of currentRequestActivity1. readChanges_ExecuteCode and
    ''' isNotCreateOperationCode read it afterwards.
    ''' </summary>
    <Browsable(True)> _
    <Category("Misc")> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property CurrentRequest() As Microsoft.ResourceManagement.WebServices.WSResourceManagement.RequestType
        Get
            Return CType(GetValue(WorkflowPart.CurrentRequestProperty), Microsoft.ResourceManagement.WebServices.WSResourceManagement.RequestType)
        End Get
        Set(ByVal value As Microsoft.ResourceManagement.WebServices.WSResourceManagement.RequestType)
            SetValue(WorkflowPart.CurrentRequestProperty, value)
        End Set
    End Property
    Public Shared CurrentRequestProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("CurrentRequest", GetType(Microsoft.ResourceManagement.WebServices.WSResourceManagement.RequestType), GetType(WorkflowPart))

    ''' <summary>
    ''' Body of the handler for any System.Exception raised in the sequence. It logs the fault and
    ''' writes it to the event log, ignoring event-log failures. It then throws a new Exception that
    ''' carries only the message, so the original type and stack trace survive only in those log
    ''' entries.
    ''' </summary>
    Private Sub ExceptionDetected_ExecuteCode(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim msg = String.Format("Exception detected: '{0}' {1}", Me.faultHandlerActivity1.Fault.Message, Me.faultHandlerActivity1.Fault.StackTrace)
        logging.log(msg, LoggingClass.LoggingLevelEnum.Information)
        Try
            EventLog.WriteEntry("FenvaRa Function Evaluator v4.0.0.1", msg, EventLogEntryType.Error)
        Catch ex As Exception
        End Try
        Throw New Exception(Me.faultHandlerActivity1.Fault.Message)
    End Sub

#End Region

#Region "Activity parameters"

    ''' <summary>
    ''' Bound as the Resource output of readReferenceAndAttributes. codeSaveReferenceData indexes it
    ''' by the single selected attribute name.
    ''' </summary>
    <Category("Parameters")> _
    <Browsable(True)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property readReferenceAndAttributes_Resource() As Microsoft.ResourceManagement.WebServices.WSResourceManagement.ResourceType
        Get
            Return CType(GetValue(WorkflowPart.readReferenceAndAttributes_ResourceProperty), Microsoft.ResourceManagement.WebServices.WSResourceManagement.ResourceType)
        End Get
        Set(ByVal value As Microsoft.ResourceManagement.WebServices.WSResourceManagement.ResourceType)
            SetValue(WorkflowPart.readReferenceAndAttributes_ResourceProperty, value)
        End Set
    End Property
    Public Shared readReferenceAndAttributes_ResourceProperty As System.Workflow.ComponentModel.DependencyProperty = System.Workflow.ComponentModel.DependencyProperty.Register("readReferenceAndAttributes_Resource", GetType(Microsoft.ResourceManagement.WebServices.WSResourceManagement.ResourceType), GetType(WorkflowPart))

#End Region

    Private Sub forEachUpdate(ByVal sender As System.Object, ByVal e As System.Workflow.Activities.ConditionalEventArgs)
    End Sub

    Private Sub ifSingleValueUpdate(ByVal sender As System.Object, ByVal e As System.Workflow.Activities.ConditionalEventArgs)
        e.Result = _result.GetType.ToString.ToLower <> "system.collections.generic.list`1[system.string]"
        mNextUpdate = 0
    End Sub

End Class
