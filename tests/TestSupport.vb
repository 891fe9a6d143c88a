Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

' Windows Forms code crashes Mono when test classes run in parallel.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Module TestSupport

    Public ReadOnly UpdaterExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Updater.exe")
    Public ReadOnly ConverterPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "converter", "iPhoneMangaConverter")

    ''' <summary>
    ''' Runs code while a timer closes each message box it shows, and returns their texts. Under
    ''' Mono a message box is a form whose text lies in its field msgbox_text.
    ''' </summary>
    Public Function ClosingMessageBoxes(ByVal code As Action) As List(Of String)
        Dim texts As New List(Of String)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                        Dim text = box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                        If text IsNot Nothing Then
                            texts.Add(text.GetValue(box))
                            box.Close()
                        End If
                    Next
                End Sub
            timer.Start()
            code()
        End Using
        Return texts
    End Function

    Public Function StartConverter() As Process
        Return Process.Start(New ProcessStartInfo(ConverterPath) With {.UseShellExecute = False, .RedirectStandardOutput = True})
    End Function

    ''' <summary>Ends, by id, the converter stand-ins that the updater started again.</summary>
    Public Function StopConverters() As Integer
        Dim converters = Process.GetProcessesByName("iPhoneMangaConverter")
        For Each converter In converters
            converter.Kill()
            converter.WaitForExit(5000)
        Next
        Return converters.Length
    End Function

    Public Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

End Module
