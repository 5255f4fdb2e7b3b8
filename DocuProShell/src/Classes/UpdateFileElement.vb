' Describes one update file by name, description, location, version and size, all held as strings;
' either set the properties after the empty constructor or pass all five at once.
Namespace Classes
Public Class UpdateFileElement

    Public Property Name As String
    Public Property Description As String
    Public Property Location As String
    Public Property Version As String
    Public Property Size As String

    Public Sub New()

    End Sub

    Public Sub New(newName As String, newDescription As String, newLocation As String, newVersion As String, newSize As String)
        Name = newName
        Description = newDescription
        Location = newLocation
        Version = newVersion
        Size = newSize
    End Sub

End Class
End Namespace
