Imports VELBERIO.FunctionEvaluator

''' <summary>
''' A caller's extension: Greet(name) returns "Hello " and the name, and nothing for an empty name.
''' </summary>
Public Class GreetingExtension
    Implements IT4FIMFunctionExtension

    Public Function getInterface(logging As LoggingClass) As List(Of VELBERIOFunctionExtensionDescriptionClass) Implements IT4FIMFunctionExtension.getInterface
        Return New List(Of VELBERIOFunctionExtensionDescriptionClass) From {New VELBERIOFunctionExtensionDescriptionClass With {.FunctionName = "Greet", .NumberOfParameters = 1}}
    End Function

    Public Sub execute(functionName As String, parameters() As Object, ByRef returnValue As Object, ByRef returnType As AttributeTypeEnum) Implements IT4FIMFunctionExtension.execute
        returnValue = GreetingText.Greet(CStr(parameters(0)))
        returnType = AttributeTypeEnum.String
    End Sub
End Class

''' <summary>
''' A helper type that the assembly exports after the extension class.
''' </summary>
Public Class GreetingText
    Public Shared Function Greet(name As String) As String
        Return If(name = "", Nothing, "Hello " & name)
    End Function
End Class
