Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports DocuProShell
Imports DocuProShell.Classes
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Each test that starts programs works in its own InstallFolder, whose Dispose kills whatever
''' still runs from it.
''' </summary>
Public Class ShellTests

    <Fact>
    Public Sub FirstStartStoresTheArgumentsUpdatePath()
        Using folder As New InstallFolder
            folder.StartService()
            ' The expected setting shows the shell storing the argument's '*' as a space, so a
            ' path with a space can pass as one argument.
            folder.StartShell("/srv/Document*Pro")
            ' Polled, since the shell stores the value through the service some time after it
            ' starts.
            InstallFolder.WaitFor(Function() folder.Setting("UpdatePath") = "/srv/Document Pro")
        End Using
    End Sub

    <Fact>
    Public Sub PathDialogTakesOnlyAnExistingFolder()
        Using form As New UpdatePathForm
            ' The form must be shown for PerformClick to act on the button and for Visible to
            ' report the dialog's state.
            form.Show()
            Dim okButton = CType(form.Controls("OkButton"), Button)
            form.Controls("UpdateDirectoryTextBox").Text = "/no/such/folder"
            okButton.PerformClick()
            ' A missing folder shows the error label and keeps the dialog open.
            Assert.True(form.Controls("FailedDirectoryLabel").Visible)
            Assert.True(form.Visible)

            form.Controls("UpdateDirectoryTextBox").Text = InstallFolder.Example
            okButton.PerformClick()
            ' An existing folder sets DialogResult to OK, which hides the dialog.
            Assert.Equal(DialogResult.OK, form.DialogResult)
            Assert.False(form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateCopiesChangedFilesThenStartsDocuPro()
        Using folder As New InstallFolder
            folder.StartService()
            ' The update path is stored before the shell starts, so the shell takes it from its
            ' config instead of asking.
            Assert.True(folder.Client.WriteUpdatePath(InstallFolder.Example, folder.Shell))
            Dim started = Path.Combine(folder.Path, "DocuPro.started.txt")
            Dim copied = {"DocuPro.exe", "ReleaseNotes.txt"}.Select(Function(x) Path.Combine(folder.Path, x)).ToList

            folder.StartShell()
            InstallFolder.WaitFor(Function() File.ReadAllLines(started).Length = 1)
            Assert.Equal({"true"}, File.ReadAllLines(started))
            ' Files are copied from the source's "Install Files" folder into the install folder
            ' byte for byte.
            Assert.Equal(File.ReadAllBytes(Path.Combine(InstallFolder.Example, "Install Files", "ReleaseNotes.txt")), File.ReadAllBytes(copied(1)))
            Assert.NotEqual("", folder.Setting("LastUpdate"))
            ' The settings file goes into HOME, which InstallFolder points at its own folder for
            ' each test.
            Assert.True(File.Exists(Path.Combine(folder.Home, "DocuProSettings.dpx")))

            ' A second start finds every file current: it copies nothing and starts Document Pro again.
            Dim longAgo As New Date(2020, 1, 1)
            ' Older write times would change again if a second start copied the files; the check
            ' after it shows they stay the same.
            copied.ForEach(Sub(x) File.SetLastWriteTime(x, longAgo))
            folder.StartShell()
            InstallFolder.WaitFor(Function() File.ReadAllLines(started).Length = 2)
            Assert.All(copied, Sub(x) Assert.Equal(longAgo, File.GetLastWriteTime(x)))
        End Using
    End Sub

    <Fact>
    Public Sub ShellPromptsWhenItCannotGoOn()
        Using folder As New InstallFolder
            Dim updateSource = Path.Combine(folder.Home, "Update Source")
            ' An empty "Install Files" folder has no ProductDefinition.xml, so the first start
            ' stops at the missing definition.
            Directory.CreateDirectory(Path.Combine(updateSource, "Install Files"))
            folder.StartService()
            folder.Client.WriteUpdatePath(updateSource, folder.Shell)
            _ShowsWindow(folder, "Missing Definition")

            Dim missingFile = <ProductDefinition><UpdateFileElement><Name>Help.chm</Name></UpdateFileElement></ProductDefinition>
            ' Each step rewrites the same definition, so every new shell sees only the latest
            ' problem.
            missingFile.Save(Path.Combine(updateSource, "Install Files", "ProductDefinition.xml"))
            _ShowsWindow(folder, "File Not Found")

            ' A File prerequisite whose path does not exist makes the shell stop at the
            ' prerequisite check.
            Dim definition = <ProductDefinition><%= _Prerequisite("Scanner driver", "File", <FilePath>/no/such/driver</FilePath>) %></ProductDefinition>
            definition.Save(Path.Combine(updateSource, "Install Files", "ProductDefinition.xml"))
            _ShowsWindow(folder, "Prerequisite Check")

            ' With the service stopped the shell cannot reach it and shows the last prompt.
            folder.StopService()
            _ShowsWindow(folder, "Cannot Start")
        End Using
    End Sub

    <Fact>
    Public Sub PrerequisiteRulesListWhatIsMissing()
        Const runtimeKey = "HKEY_LOCAL_MACHINE\SOFTWARE\DocuProTests\Runtime"
        Registry.SetValue(runtimeKey, "Version", "4.8.1")
        ' The helper's key must list the subkey just written, so the rules below read the same
        ' registry this test wrote to.
        Using software = RegistryHelpers.GetRegistryKey()
            Assert.Contains("DocuProTests", software.GetSubKeyNames, StringComparer.OrdinalIgnoreCase)
        End Using
        Using folder As New InstallFolder
            folder.StartService()
            Dim definitionPath = Path.Combine(folder.Home, "ProductDefinition.xml")
            ' ExistenceCheck and the compare fields appear both as member names and as numbers;
            ' the expected list shows that "Present key" passes with one missing and one present
            ' key, while "Equal string" passes and "Other string" fails against the stored value.
            Dim definition =
                <ProductDefinition>
                    <%= _Prerequisite("Present key", "RegistryKey", _Keys(_Key("HKEY_LOCAL_MACHINE\SOFTWARE\DocuProTests\Missing"), _Key(runtimeKey))) %>
                    <%= _Prerequisite("Missing key", "0", _Keys(_Key("HKEY_LOCAL_MACHINE\SOFTWARE\DocuProTests\Missing"))) %>
                    <%= _Prerequisite("Equal string", "RegistrySubKeyValue", _Keys(_ValueCompare(runtimeKey, "String", "4.8.1", "Equal"))) %>
                    <%= _Prerequisite("Other string", "RegistrySubKeyValue", _Keys(_ValueCompare(runtimeKey, "String", "4.7.2", "Equal"))) %>
                    <%= _Prerequisite("Newer number", "2", _Keys(_ValueCompare(runtimeKey, "Numeric", "472", "GreaterThanOrEqualTo"))) %>
                    <%= _Prerequisite("Older number", "2", _Keys(_ValueCompare(runtimeKey, "0", "400", "0"))) %>
                    <%= _Prerequisite("Present file", "File", <FilePath><%= definitionPath %></FilePath>) %>
                    <%= _Prerequisite("Missing file", "File", <FilePath>/no/such/file</FilePath>) %>
                    <%= _Prerequisite("Present font", "Font", <FontName>DejaVu Sans</FontName>) %>
                    <%= _Prerequisite("Missing font", "Font", <FontName>No Such Font</FontName>) %>
                </ProductDefinition>
            definition.Save(definitionPath)
            Dim result As New UpdateCompleteResult

            Using splash As New StartSplash
                ' The private method is called by reflection with the definition path, the result
                ' to fill and a service client.
                GetType(StartSplash).GetMethod("_ProcessPrerequisites", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(splash, {definitionPath, result, folder.Client})
            End Using

            Assert.True(result.HasPrerequisites)
            ' The first line is a heading and is skipped; each failing prerequisite then adds
            ' "FriendlyName: UpdateFileName" in definition order.
            Dim listed = result.PrerequisiteMessage.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1).ToList
            Assert.Equal({"Missing key: setup.exe", "Other string: setup.exe", "Older number: setup.exe", "Missing file: setup.exe", "Missing font: setup.exe"}, listed)
        End Using
    End Sub

    ''' <summary>
    ''' The window is found by its title in the xwininfo tree; the shell is killed in Finally, even
    ''' after a timeout, so the next step starts a new one.
    ''' </summary>
    Private Shared Sub _ShowsWindow(folder As InstallFolder, title As String)
        Dim shell = folder.StartShell()
        Try
            InstallFolder.WaitFor(Function() InstallFolder.WindowShown(title))
        Finally
            shell.Kill()
            shell.WaitForExit()
        End Try
    End Sub

    ''' <summary>
    ''' Child element names match property names, the shape the ProductDefinition reader maps onto
    ''' properties.
    ''' </summary>
    Private Shared Function _Prerequisite(name As String, existenceCheck As String, check As XElement) As XElement
        Return <PreRequisiteElement>
                   <FriendlyName><%= name %></FriendlyName>
                   <UpdateFileName>setup.exe</UpdateFileName>
                   <Type>Installer</Type>
                   <ExistenceCheck><%= existenceCheck %></ExistenceCheck>
                   <%= check %>
               </PreRequisiteElement>
    End Function

    ''' <summary>
    ''' Wraps RegistryKeyElement children in the RegistryKeys list a prerequisite holds.
    ''' </summary>
    Private Shared Function _Keys(ParamArray keys() As XElement) As XElement
        Return <RegistryKeys><%= keys %></RegistryKeys>
    End Function

    Private Shared Function _Key(key As String) As XElement
        Return <RegistryKeyElement><RegistryKey><%= key %></RegistryKey></RegistryKeyElement>
    End Function

    ''' <summary>
    ''' Builds a rule that compares the Version value under key with value, using the given type and
    ''' operator.
    ''' </summary>
    Private Shared Function _ValueCompare(key As String, dataType As String, value As String, compareOperator As String) As XElement
        Return <RegistryKeyElement>
                   <RegistryKey><%= key %></RegistryKey>
                   <RegistrySubkey>Version</RegistrySubkey>
                   <RegistrySubkeyCompareDataType><%= dataType %></RegistrySubkeyCompareDataType>
                   <RegistrySubkeyCompareValue><%= value %></RegistrySubkeyCompareValue>
                   <RegistrySubkeyCompareOperator><%= compareOperator %></RegistrySubkeyCompareOperator>
               </RegistryKeyElement>
    End Function

End Class
