''' <summary>
''' Attribute value kinds, numbered from zero in declared order.
''' </summary>
Public Enum AttributeTypeEnum As Integer
    [Boolean]
    [String]
    [Integer]
    Binary
    Reference
    DateTime
    Text
    List
End Enum
