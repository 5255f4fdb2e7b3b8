' Plain data record for one prerequisite: its type, how its existence is checked, plus a file
' path, registry key list and font name.
Namespace Classes
Public Class PreRequisiteElement
    Public Property FriendlyName As String
    Public Property UpdateFileName As String
    Public Property Type As PreRequisiteChoice
    Public Property ExistenceCheck As PreRequisiteExistenceCheckType
    Public Property FilePath As String
    Public Property RegistryKeys As List(Of RegistryKeyElement)
    Public Property FontName As String
End Class
End Namespace
