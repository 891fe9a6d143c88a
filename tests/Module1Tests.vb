Imports System.Diagnostics
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

Public Class Module1Tests

    <Fact>
    Public Sub WrongStartPrintsSyntaxErrorAndExits()
        ' The run needs both a caller path and a file list, so both no arguments and a single
        ' argument are rejected.
        For Each arguments In {"", "only-one"}
            Dim start As New ProcessStartInfo("mono", """" & UpdaterExe & """ " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Using updater = Process.Start(start)
                ' Output is read to its end before the wait, so the updater cannot block on a full
                ' pipe.
                Assert.Equal("Syntax error.", updater.StandardOutput.ReadToEnd().Trim())
                Assert.True(updater.WaitForExit(30000))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub RestorefileCopiesIntoTheCallersFolderThenDeletesTheSources()
        Dim folder = NewFolder()
        Dim app = Directory.CreateDirectory(Path.Combine(folder, "app")).FullName
        Dim first = Path.Combine(folder, "first.txt"), second = Path.Combine(folder, "second.txt")
        File.WriteAllText(first, "new first")
        File.WriteAllText(second, "second")
        File.WriteAllText(Path.Combine(app, "first.txt"), "old first")

        ' Files go into the folder of the caller path, and "converter" itself never has to exist;
        ' first.txt replaces the older copy already there.
        Assert.True(Restorefile({first, second}, Path.Combine(app, "converter")))
        Assert.Equal("new first", File.ReadAllText(Path.Combine(app, "first.txt")))
        Assert.Equal("second", File.ReadAllText(Path.Combine(app, "second.txt")))
        Assert.False(File.Exists(first) OrElse File.Exists(second))

        ' A failed copy shows a message box, returns False and deletes no source.
        File.WriteAllText(first, "new first")
        Dim restored = True
        Dim boxes = ClosingMessageBoxes(Sub() restored = Restorefile({first, Path.Combine(folder, "missing.txt")}, Path.Combine(app, "converter")))
        Assert.False(restored)
        Assert.Single(boxes)
        Assert.True(File.Exists(first))
    End Sub

    <Fact>
    Public Sub UnzipFileWritesEachEntryWithDataToTheTempFolderFromIndexOne()
        Dim name = Guid.NewGuid().ToString("N") & ".txt"
        Dim zip = Path.Combine(NewFolder(), "update.zip")
        Using output As New ZipOutputStream(File.Create(zip))
            ' Neither the directory entry nor the empty entry carries data, so neither is
            ' extracted.
            output.PutNextEntry(New ZipEntry("folder/"))
            output.PutNextEntry(New ZipEntry("folder/" & name))
            Dim data = Text.Encoding.ASCII.GetBytes("zipped")
            output.Write(data, 0, data.Length)
            output.PutNextEntry(New ZipEntry("empty.txt"))
        End Using

        Dim extracted = UnzipFile(zip)
        ' The result holds the empty slot at index 0 plus the one extracted file.
        Assert.Equal(2, extracted.Length)
        Assert.Null(extracted(0))
        ' Only the entry's file name is kept, so "folder/" is dropped and the file lands directly
        ' in the temp folder.
        Assert.Equal(Path.Combine(Path.GetTempPath(), name), extracted(1))
        Assert.Equal("zipped", File.ReadAllText(extracted(1)))

        ' Nothing extracted leaves the one empty element.
        Using output As New ZipOutputStream(File.Create(zip))
            output.PutNextEntry(New ZipEntry("empty.txt"))
        End Using
        ' A zip holding only an empty entry returns a one-element array whose element is Nothing.
        Assert.Equal({CStr(Nothing)}, UnzipFile(zip))
    End Sub

    <Fact>
    Public Sub GetFileContentsReadsTheTextOrReportsTheError()
        Dim file = Path.Combine(NewFolder(), "notes.txt")
        IO.File.WriteAllText(file, "line one" & vbCrLf & "line two")
        Dim errInfo = ""
        ' The whole text comes back with its line breaks, and errInfo stays empty.
        Assert.Equal("line one" & vbCrLf & "line two", GetFileContents(file, errInfo))
        Assert.Equal("", errInfo)

        ' For a missing file, the function returns an empty string and puts the error text into
        ' errInfo, which it receives by reference.
        Assert.Equal("", GetFileContents(file & ".missing", errInfo))
        Assert.NotEqual("", errInfo)
    End Sub

End Class
