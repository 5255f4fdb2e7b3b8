' Describes one registry prerequisite: the key and subkey to read, plus the data type, operator
' and value to compare against.
Namespace Classes
Public Class RegistryKeyElement
    Public Property RegistryKey As String
    Public Property RegistrySubkey As String
    Public Property RegistrySubkeyCompareDataType As PreRequisiteRegistrySubkeyCompareDataType
    Public Property RegistrySubkeyCompareValue As String
    Public Property RegistrySubkeyCompareOperator As PreRequisiteRegistrySubkeyCompareOperator

End Class
End Namespace
