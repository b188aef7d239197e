' Stand-in for the Windows Workflow Foundation engine (System.Workflow.ComponentModel and
' System.Workflow.Activities). Mono ships only empty shells of these assemblies, so this runs an
' activity tree synchronously: sequences, code activities, if/else, while, fault handlers,
' dependency properties and ActivityBind. Only the members the project and the example hosts call.
Imports System.Reflection

Namespace System.Workflow.ComponentModel

    ''' <summary>
    ''' A registered property key; values live in each activity's own table.
    ''' </summary>
    Public NotInheritable Class DependencyProperty
        Private Sub New()
        End Sub

        Public Shared Function Register(name As String, propertyType As Type, ownerType As Type) As DependencyProperty
            Return New DependencyProperty
        End Function
    End Class

    ''' <summary>
    ''' Binds a dependency property to the property Path of the ancestor activity called Name.
    ''' </summary>
    Public Class ActivityBind
        Public Property Name As String
        Public Property Path As String

        Private Function boundProperty(owner As Activity, ByRef target As Activity) As PropertyInfo
            target = owner
            Do While target IsNot Nothing AndAlso target.Name <> Name
                target = target.Parent
            Loop
            If target Is Nothing Then
                Throw New InvalidOperationException(String.Format("ActivityBind: no activity called '{0}' above '{1}'", Name, owner.Name))
            End If
            Return target.GetType.GetProperty(Path, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
        End Function

        Friend Function GetValue(owner As Activity) As Object
            Dim target As Activity = Nothing
            Return boundProperty(owner, target).GetValue(target, Nothing)
        End Function

        Friend Sub SetValue(owner As Activity, value As Object)
            Dim target As Activity = Nothing
            boundProperty(owner, target).SetValue(target, value, Nothing)
        End Sub
    End Class

    Public Class Activity
        Private ReadOnly mValues As New Dictionary(Of DependencyProperty, Object)
        Private ReadOnly mBindings As New Dictionary(Of DependencyProperty, ActivityBind)

        Public Property Name As String
        Public Property Parent As CompositeActivity

        Public Function GetValue(dependencyProperty As DependencyProperty) As Object
            If mBindings.ContainsKey(dependencyProperty) Then Return mBindings(dependencyProperty).GetValue(Me)
            Dim value As Object = Nothing
            mValues.TryGetValue(dependencyProperty, value)
            Return value
        End Function

        Public Sub SetValue(dependencyProperty As DependencyProperty, value As Object)
            If mBindings.ContainsKey(dependencyProperty) Then
                mBindings(dependencyProperty).SetValue(Me, value)
            Else
                mValues(dependencyProperty) = value
            End If
        End Sub

        Public Sub SetBinding(dependencyProperty As DependencyProperty, bind As ActivityBind)
            mBindings(dependencyProperty) = bind
        End Sub

        ''' <summary>
        ''' Runs the activity to its end; a fault that no handler takes is thrown to the caller.
        ''' </summary>
        Protected Friend Overridable Sub Execute()
        End Sub

        ''' <summary>
        ''' The host's call: runs a root activity synchronously to its end.
        ''' </summary>
        Public Shared Sub Run(root As Activity)
            root.Execute()
        End Sub
    End Class

    Public Class ActivityCollection
        Inherits System.Collections.ObjectModel.Collection(Of Activity)

        Private ReadOnly mOwner As CompositeActivity

        Friend Sub New(owner As CompositeActivity)
            mOwner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Activity)
            item.Parent = mOwner
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class CompositeActivity
        Inherits Activity

        Public ReadOnly Property Activities As ActivityCollection
        Public Property CanModifyActivities As Boolean

        Public Sub New()
            Activities = New ActivityCollection(Me)
        End Sub

        ''' <summary>
        ''' Runs the children in order; fault handlers are not normal children. An exception runs the
        ''' first handler whose FaultType fits, or goes on to the parent.
        ''' </summary>
        Protected Friend Overrides Sub Execute()
            Try
                ExecuteChildren()
            Catch ex As Exception
                Dim handlers As FaultHandlersActivity = Activities.OfType(Of FaultHandlersActivity).FirstOrDefault
                Dim handler As FaultHandlerActivity = Nothing
                If handlers IsNot Nothing Then
                    handler = handlers.Activities.OfType(Of FaultHandlerActivity).FirstOrDefault(Function(h) h.FaultType.IsInstanceOfType(ex))
                End If
                If handler Is Nothing Then Throw
                handler.Fault = ex
                handler.Execute()
            End Try
        End Sub

        Protected Overridable Sub ExecuteChildren()
            For Each child As Activity In Activities.ToList
                If Not TypeOf child Is FaultHandlersActivity Then child.Execute()
            Next
        End Sub
    End Class

    Public Class FaultHandlersActivity
        Inherits CompositeActivity
    End Class

    Public Class FaultHandlerActivity
        Inherits CompositeActivity

        Public Property FaultType As Type
        Public Property Fault As Exception
    End Class

    Public MustInherit Class ActivityCondition
        Public MustOverride Function Evaluate(owner As Activity) As Boolean
    End Class

End Namespace
