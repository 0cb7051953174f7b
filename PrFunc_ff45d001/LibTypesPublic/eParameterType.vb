' Enumerates four parameter kinds: Value, Text, ComboBox and TextDate.
Namespace LibTypesPublic
    Public Enum eParameterType
        Value
        Text
        ComboBox
        TextDate
    End Enum

End Namespace
