' Stand-in for the Windows Workflow Foundation activities (System.Workflow.Activities): sequence,
' code, if/else with code conditions, while, and the service attributes the activity sets. Run by
' the engine stand-in in WorkflowEngine.vb.
Imports System.Workflow.ComponentModel

Namespace System.Workflow.Activities

    Public Class SequenceActivity
        Inherits CompositeActivity
    End Class

    Public Class CodeActivity
        Inherits Activity

        Public Event ExecuteCode As EventHandler

        Protected Friend Overrides Sub Execute()
            RaiseEvent ExecuteCode(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class ConditionalEventArgs
        Inherits EventArgs

        Public Property Result As Boolean
    End Class

    Public Class CodeCondition
        Inherits ActivityCondition

        Public Event Condition As EventHandler(Of ConditionalEventArgs)

        Public Overrides Function Evaluate(owner As Activity) As Boolean
            Dim e As New ConditionalEventArgs
            RaiseEvent Condition(owner, e)
            Return e.Result
        End Function
    End Class

    Public Class IfElseBranchActivity
        Inherits SequenceActivity

        Public Property Condition As ActivityCondition
    End Class

    ''' <summary>
    ''' Runs the first branch whose condition is Nothing or true.
    ''' </summary>
    Public Class IfElseActivity
        Inherits CompositeActivity

        Protected Overrides Sub ExecuteChildren()
            For Each branch As IfElseBranchActivity In Activities.OfType(Of IfElseBranchActivity).ToList
                If branch.Condition Is Nothing OrElse branch.Condition.Evaluate(branch) Then
                    branch.Execute()
                    Exit For
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Runs its children again and again while the condition holds.
    ''' </summary>
    Public Class WhileActivity
        Inherits CompositeActivity

        Public Property Condition As ActivityCondition

        Protected Overrides Sub ExecuteChildren()
            Do While Condition.Evaluate(Me)
                MyBase.ExecuteChildren()
            Loop
        End Sub
    End Class

    Public Class WorkflowServiceAttributes
        Public Property ConfigurationName As String
        Public Property Name As String
    End Class

    Public Class ReceiveActivity
        Inherits SequenceActivity

        Public Shared ReadOnly WorkflowServiceAttributesProperty As DependencyProperty = DependencyProperty.Register("WorkflowServiceAttributes", GetType(WorkflowServiceAttributes), GetType(ReceiveActivity))
    End Class

End Namespace
