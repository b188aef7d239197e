''' <summary>
''' Contract for extensions that list their functions through getInterface and run one by name
''' through execute.
''' </summary>
Public Interface IT4FIMFunctionExtension
    Function getInterface(logging As LoggingClass) As List(Of VELBERIOFunctionExtensionDescriptionClass)
    ''' <summary>
    ''' The result and its kind come back through the ByRef arguments.
    ''' </summary>
    Sub execute(functionName As String, parameters() As Object, ByRef returnValue As Object, ByRef returnType As AttributeTypeEnum)
End Interface
