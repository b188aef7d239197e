''' <summary>
''' Describes one function that an extension assembly offers: its name and its number of parameters
''' (-1 for any number).
''' </summary>
Public Class VELBERIOFunctionExtensionDescriptionClass
    Public FunctionName As String
    Public NumberOfParameters As Integer
End Class
