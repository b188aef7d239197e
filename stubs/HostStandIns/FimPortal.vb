' Stand-in for the FIM Portal's activity settings part (Microsoft.IdentityManagement.WebUI.Controls):
' a real System.Web composite control, so FindControl finds the part's own controls, with the
' members a settings part overrides, its settings bag and its modes.
Imports System.Web.UI.WebControls

Namespace Microsoft.IdentityManagement.WebUI.Controls

    Public Enum ActivitySettingsPartMode
        Edit
        View
    End Enum

    ''' <summary>
    ''' The settings a part saves; a missing key reads as Nothing.
    ''' </summary>
    <Serializable()> Public Class ActivitySettingsPartData
        Private ReadOnly mValues As New Hashtable

        Default Public Property Item(key As String) As Object
            Get
                Return mValues(key)
            End Get
            Set(value As Object)
                mValues(key) = value
            End Set
        End Property
    End Class

    Public MustInherit Class ActivitySettingsPart
        Inherits CompositeControl

        Public MustOverride Function GenerateActivityOnWorkflow(workflow As Microsoft.ResourceManagement.Workflow.Activities.SequentialWorkflow) As System.Workflow.ComponentModel.Activity
        Public MustOverride Sub LoadActivitySettings(activity As System.Workflow.ComponentModel.Activity)
        Public MustOverride Function PersistSettings() As ActivitySettingsPartData
        Public MustOverride Sub RestoreSettings(data As ActivitySettingsPartData)
        Public MustOverride Sub SwitchMode(mode As ActivitySettingsPartMode)
        Public MustOverride Function ValidateInputs() As Boolean
        Public MustOverride ReadOnly Property Title As String
    End Class

End Namespace
