Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

Public Class frm_updateTests

    <Fact>
    Public Sub UpdateRunKillsTheConverterPutsTheFilesInPlaceAndStartsItAgain()
        Dim converter = StartConverter()
        Dim app = Path.GetDirectoryName(ConverterPath), downloads = NewFolder()
        Dim replaced = Guid.NewGuid().ToString("N") & ".txt", added = Guid.NewGuid().ToString("N") & ".txt"
        File.WriteAllText(Path.Combine(app, replaced), "old")
        File.WriteAllText(Path.Combine(downloads, replaced), "new")
        File.WriteAllText(Path.Combine(downloads, added), "added")
        ' The updater takes the caller path and then one comma-separated list of the downloaded
        ' files as its last argument.
        Dim listed = Path.Combine(downloads, replaced) & "," & Path.Combine(downloads, added)

        Dim start As New ProcessStartInfo("mono", """" & UpdaterExe & """ """ & ConverterPath & """ " & listed) With {.UseShellExecute = False}
        Using updater = Process.Start(start)
            Assert.True(updater.WaitForExit(60000))
        End Using
        Assert.True(converter.WaitForExit(5000))
        Assert.Equal(1, StopConverters())
        Assert.Equal("new", File.ReadAllText(Path.Combine(app, replaced)))
        Assert.Equal("added", File.ReadAllText(Path.Combine(app, added)))
        Assert.Empty(Directory.GetFiles(downloads))

        ' A listed file that does not exist: a message box, nothing deleted, the converter started again.
        File.WriteAllText(Path.Combine(downloads, added), "added")
        ' Setting these module values and calling Show runs the update inside this process through
        ' the form's Load.
        GB_Caller = ConverterPath
        GB_filenames = Path.Combine(downloads, added) & "," & Path.Combine(downloads, "missing.txt")
        Dim boxes = ClosingMessageBoxes(Sub() Call New frm_update().Show())
        ' The single box comes from the listed file that is missing.
        Assert.Single(boxes)
        Assert.True(File.Exists(Path.Combine(downloads, added)))
        Assert.Equal(1, StopConverters())
    End Sub

    <Fact>
    Public Sub isProcessRunningKillsByNameOnlyWhenAsked()
        Dim converter = StartConverter()
        Dim form As New frm_update
        Assert.True(form.isProcessRunning("iPhoneMangaConverter", False))
        ' When the kill flag is False, the process is only looked up, so it keeps running past
        ' this wait.
        Assert.False(converter.WaitForExit(500))
        Assert.True(form.isProcessRunning("iPhoneMangaConverter", True))
        Assert.True(converter.WaitForExit(5000))
        Assert.True(form.isProcessRunning("iPhoneMangaConverter", True))
    End Sub

    <Fact>
    Public Sub KillProcessNamesAndKillsTheProcessOrReportsTheError()
        Dim converter = StartConverter()
        Dim form As New frm_update
        Dim killed = False
        ' Before the kill, a message box shows the process name.
        Dim boxes = ClosingMessageBoxes(Sub() killed = form.KillProcess(converter.Id))
        Assert.True(killed)
        Assert.Equal({"iPhoneMangaConverter"}, boxes)
        Assert.True(converter.WaitForExit(5000))

        ' The same id now belongs to an exited process, so the call reports the error in one box
        ' and returns False.
        boxes = ClosingMessageBoxes(Sub() killed = form.KillProcess(converter.Id))
        Assert.False(killed)
        Assert.Single(boxes)
    End Sub

    <Fact>
    Public Sub HiddenButtonKillsTheConvertersAndSaysDone()
        Dim converter = StartConverter()
        Dim form As New frm_update
        form.Button1.Visible = True
        ' PerformClick needs a shown form, whose Load would run an update: raise the click itself.
        Dim click = GetType(Button).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim boxes = ClosingMessageBoxes(Sub() click.Invoke(form.Button1, {EventArgs.Empty}))
        Assert.Equal({"done"}, boxes)
        Assert.True(converter.WaitForExit(5000))
    End Sub

    <Fact>
    Public Sub SetBytesNamesTheUnit()
        Dim form As New frm_update
        ' Counts below 1024 keep the "Bytes" unit, while larger sizes are divided by 1024 per unit
        ' and shown with two decimals; for example, 1536 / 1024 = 1.5 becomes "1.50 KB", and
        ' 1610612736 / 1024^3 = 1.5 becomes "1.50 GB".
        Assert.Equal("500 Bytes", form.SetBytes(500))
        Assert.Equal("1.50 KB", form.SetBytes(1536))
        Assert.Equal("1.00 MB", form.SetBytes(1048576))
        Assert.Equal("1.50 GB", form.SetBytes(1610612736))
    End Sub

End Class
