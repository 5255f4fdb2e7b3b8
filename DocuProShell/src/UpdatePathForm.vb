''' <summary>
''' Dialog that asks for an update folder, either typed in or chosen with a folder browser. Setting
''' UpdateDirectory fills the text box and also shows the not-found notice, so a prefilled path
''' appears as one that already failed; a successful browse hides the notice again. Callers read
''' UpdateDirectory after the dialog returns OK, while Cancel closes it with Cancel. The OK handler
''' is attached with AddHandler in the constructor, whereas Cancel and Browse are wired with
''' Handles.
''' </summary>
Public Class UpdatePathForm

    Public Sub New()
        InitializeComponent()
        AddHandler OkButton.Click, AddressOf OkButton_Click
    End Sub

    Public Property UpdateDirectory As String
        Get
            Return UpdateDirectoryTextBox.Text
        End Get
        Set(ByVal value As String)
            UpdateDirectoryTextBox.Text = value
            FailedDirectoryLabel.Visible = True
        End Set
    End Property

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only a folder that exists is accepted; otherwise the not-found notice shows and the form stays open.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If IO.Directory.Exists(UpdateDirectoryTextBox.Text) Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            FailedDirectoryLabel.Visible = True
        End If
    End Sub

    Private Sub BrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        Using browse As FolderBrowserDialog = New FolderBrowserDialog
            If browse.ShowDialog() = Windows.Forms.DialogResult.OK Then
                UpdateDirectoryTextBox.Text = browse.SelectedPath
                FailedDirectoryLabel.Visible = False
            End If

        End Using
    End Sub
End Class
