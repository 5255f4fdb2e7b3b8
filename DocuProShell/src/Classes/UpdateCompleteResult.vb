' Carries an update's completion status, whether prerequisites apply, and their message.
Namespace Classes
Public Class UpdateCompleteResult
    Public Property HasPrerequisites As Boolean
    Public Property Status As DocumentProUpdateCompletedStatus
    Public Property PrerequisiteMessage As String
End Class
End Namespace
