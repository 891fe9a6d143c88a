' Starts the updater from the command line: it accepts exactly two user arguments, the path of the
' calling program and a comma-separated list of files, and stores them in module-level fields
' before showing the update form. That form reads those shared fields when it loads, so they must
' be set before Application.Run. Restorefile moves each listed file into the caller's folder.
' GetFileContents and UnzipFile are helpers that read a whole text file and unpack a zip archive
' into the temp folder.
Imports System.IO
Imports System.IO.Path
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports Updater.frm_update
Imports System.Threading.Thread

Module Module1

    Public GB_filenames As String
    Public GB_Caller As String
    Public GB_username As String
    Public GB_password As String

    <STAThread()> _
    Public Sub Main()
        ' GetCommandLineArgs puts the executable path at index 0, so the user's arguments arrive
        ' at indexes 1 and 2.
        Main(Environment.GetCommandLineArgs())
    End Sub

    Private Sub Main(ByVal args As String())
        ' Three entries means the executable plus two arguments, for example "Updater.exe
        ' C:\app\prog.exe C:\tmp\a.dll,C:\tmp\b.dll".
        If args Is Nothing OrElse args.Length <> 3 Then
            Console.WriteLine("Syntax error.")
            Return
        End If
        GB_Caller = args(1)
        GB_filenames = args(2)

        ' Blocks until the form closes; the form's Load handler does the work using the fields set
        ' just above.
        Application.Run(My.Forms.frm_update)

    End Sub
    Public Sub Doevents()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Copies every file before deleting any. An exception in the copy loop jumps straight to
    ''' Catch, so no source is deleted and the result is False.
    ''' </summary>
    Public Function Restorefile(ByVal a_filename As String(), ByVal caller_filename As String) As Boolean
        Dim i As Integer
        Dim CALLER_DIR As String = ""
        Dim name_of_file As String

        Dim cp_filename_from As String
        Dim cp_filename_to As String
        Dim file_to_kill As Object

        Try
            CALLER_DIR = System.IO.Path.GetDirectoryName(caller_filename)

            For i = 0 To UBound(a_filename) ' Loop through the files

                cp_filename_from = a_filename(i)
                name_of_file = System.IO.Path.GetFileName(cp_filename_from)
                ' For example, "C:\tmp\a.dll" with caller "C:\app\prog.exe" becomes
                ' "C:\app\a.dll".
                cp_filename_to = CALLER_DIR & "\" & name_of_file

                FileCopy(cp_filename_from, cp_filename_to)

            Next

            ' Runs only after all copies succeeded; the Exists check skips sources that are
            ' already gone.
            For i = 0 To UBound(a_filename) ' Loop through the files
                file_to_kill = a_filename(i)
                If File.Exists(file_to_kill) = True Then
                    Kill(file_to_kill)
                End If
            Next
        Catch ex As Exception
            MsgBox(Err.Description)
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' On any failure it returns an empty string and puts the exception message in ErrInfo. Callers
    ''' that omit ErrInfo cannot tell a failure from an empty file.
    ''' </summary>
    Public Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As String
        Dim strContents As String
        Dim reader As StreamReader
        strContents = ""
        Try
            reader = New StreamReader(FullPath)
            strContents = reader.ReadToEnd()
            reader.Close()
        Catch ex As Exception
            ErrInfo = ex.Message
        End Try

        Return strContents
    End Function
    ''' <summary>
    ''' The returned array never uses index 0, which stays Nothing; extracted paths fill indexes 1
    ''' to UBound. With two extracted entries, the array has length 3. With none, it is a single
    ''' Nothing element.
    ''' </summary>
    Public Function UnzipFile(ByVal zipfilename As String) As String()
        Dim strEntryName As String
        Dim strTempDir As String
        Dim strTempFile As String
        Dim fileWriter As FileStream
        Dim intSize As Integer
        Dim buffer As Byte()
        Dim extract_count As Integer = 0
        Dim arr_extracted As String()
        Dim zStream As New ZipInputStream(File.OpenRead(zipfilename))
        Using zStream
            ReDim arr_extracted(0)
            ' Loop through each file in the Zip file (this will include folders)
            Dim zEntry As ZipEntry
            extract_count = 0
            zEntry = zStream.GetNextEntry()
            Do Until zEntry Is Nothing

                ' If the file contains data extract it
                If zEntry.Size > 0 Then


                    ' Extract the file name and create a temp path and file
                    ' variable based on the file name of the zip entry

                    strEntryName = zEntry.Name
                    If strEntryName = String.Empty Then

                    Else

                        strTempDir = System.IO.Path.GetTempPath()
                        ' Only the entry's file name is kept, so entries with the same name in
                        ' different folders overwrite one another in the temp folder.
                        strTempFile = strTempDir & GetFileName(strEntryName)
                        fileWriter = File.Create(strTempFile)
                        Using fileWriter
                            intSize = 2048
                            ReDim buffer(intSize)
                            Do
                                ' Read returns 0 at the end of the current entry, which ends this
                                ' entry's copy loop.
                                intSize = zStream.Read(buffer, 0, buffer.Length)
                                If intSize > 0 Then
                                    fileWriter.Write(buffer, 0, intSize)
                                Else
                                    Exit Do
                                End If
                            Loop
                        End Using


                        extract_count = extract_count + 1
                        ' Grows the array by one slot so the new path goes at index extract_count.
                        ReDim Preserve arr_extracted(extract_count)

                        arr_extracted(extract_count) = strTempFile
                    End If
                End If
                zEntry = zStream.GetNextEntry()
            Loop
        End Using
        Return arr_extracted

    End Function
End Module
