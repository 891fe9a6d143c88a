' Drives the update as soon as the form loads. StartUPdate ends running processes whose
' description contains a fixed name, copies the files listed in GB_filenames into the caller's
' folder, restarts the caller with Shell, and closes the form, which ends the application. Every
' step runs on the UI thread, so Status refreshes the label and pumps messages to keep progress
' visible. ManipulateFile parses key=value lines into ByRef outputs. DownloadFile fetches a file
' over FTP using the module's GB_username and GB_password, reporting the running byte count
' through SetBytes.
Imports System.Windows.Forms
Imports System.Net
Imports System.IO
Imports System.IO.Path
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Diagnostics

Public Class frm_update

    Private Sub Status(ByVal mystatus As String)
        lbl_status.Text = mystatus
        lbl_status.Refresh()
        ' Without pumping messages, the label would not repaint until the blocking work in Load
        ' finished.
        Doevents()
    End Sub
    Public Sub StartUPdate()
        Dim arr_files() As String
        Me.Cursor = Cursors.Default
        Try
            Status("Process scanning..")
            ' isProcessRunning returns True whether or not a match was found, so this branch runs
            ' unless it hit an error.
            If Me.isProcessRunning("iPhoneMangaConverter", True) Then
                Status("Restoring..")
                arr_files = Split(GB_filenames, ",")
                Restorefile(arr_files, GB_Caller)
                Status("Rerun..")
                Shell(GB_Caller, AppWinStyle.NormalFocus)
                ' Closing the form passed to Application.Run ends the message loop, and Main
                ' returns.
                Me.Close()
            Else
                Me.Close()
            End If

        Catch ex As Exception
            MsgBox(Err.Description)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        StartUPdate()
    End Sub
    ''' <summary>
    ''' Locally, it scans all processes and matches by substring of Process.ToString, which includes
    ''' the process name. Remotely, GetProcessesByName has already filtered by name. It returns
    ''' False only when an exception occurs.
    ''' </summary>
    Public Function isProcessRunning(ByVal proc As String, ByVal endprocess As Boolean, Optional MachineName As String = "") As Boolean
        Dim r() As Process
        Dim x As Integer = 0
        Try
            If MachineName = "" Then
                r = Process.GetProcesses()
            Else
                r = Process.GetProcessesByName(proc, MachineName)
            End If
            If r.Length >= 1 Then
                If endprocess Then
                    For x = 0 To r.Length - 1
                        Try
                            If InStr(r(x).ToString(), proc) > 0 Then
                                r(x).Kill()
                                ' Kill only requests termination. Waiting for the exit lets the
                                ' process release its files before they are replaced.
                                r(x).WaitForExit()
                                ' Lets the form repaint between kills while the UI thread is busy.
                                Application.DoEvents()
                                Application.DoEvents()
                                Application.DoEvents()
                            End If
                        Catch ex As Exception
                            MsgBox("An error occurred while trying to kill the processes." & vbCrLf & ex.ToString)
                            Return False
                        End Try
                    Next
                End If
                Return True
            Else
                ' An empty process list also counts as success.
                Return True
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' proc_id is untyped, so it is converted at the call. An unknown id throws inside
    ''' GetProcessById and returns False.
    ''' </summary>
    Public Function KillProcess(ByVal proc_id) As Boolean
        Dim r As Process

        Try
            r = Process.GetProcessById(proc_id)
            MsgBox(r.ProcessName)
            r.Kill()
            Return True

        Catch ex As Exception
            MsgBox(ex.ToString)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the file line by line, splitting on CRLF. The key is the trimmed, lower-cased text
    ''' before the first "=", and the value is up to 500 characters after it, left untrimmed. For
    ''' example, "Caller Name = Foo" gives key "caller name" and value " Foo". Unknown keys are
    ''' ignored, and a repeated key overwrites the earlier value.
    ''' </summary>
    Private Function ManipulateFile(ByVal filename As String, ByRef file_to_download As String, ByRef process_id_to_kill As Integer, ByRef caller_name As String, ByRef caller_filename As String) As Boolean
        Dim arr_contents() As Object
        Dim l_content As String
        Dim i As Integer
        Dim str_line As String
        Dim InStrResult As Integer
        Dim l_operator As Object
        Dim l_value As String

        l_content = GetFileContents(filename)
        arr_contents = Split(l_content, vbCrLf)
        Me.Cursor = Cursors.WaitCursor
        Try
            For i = 0 To UBound(arr_contents)
                str_line = arr_contents(i)
                InStrResult = InStr(str_line, "=")
                If InStrResult > 0 Then
                    'operator
                    l_operator = Trim(LCase(Mid(str_line, 1, InStrResult - 1)))
                    l_value = Mid(str_line, InStrResult + 1, 500)
                    If l_operator = "hwnd" Then
                        ' The value is converted to Integer here; non-numeric text throws and
                        ' makes the function return False.
                        process_id_to_kill = l_value
                    ElseIf l_operator = "caller name" Then
                        caller_name = l_value
                    ElseIf l_operator = "caller filename" Then
                        caller_filename = l_value
                    ElseIf l_operator = "filename" Then
                        file_to_download = l_value
                    End If
                End If
            Next
        Catch ex As Exception
            MsgBox(Err.Description)
            Return False
        Finally
            Me.Cursor = Cursors.Default
        End Try
        Return True
    End Function
    Private Function DownloadFile(ByVal tmp_filename As String, ByVal file_to_download As String) As Boolean
        Dim Bytesin As Integer
        Dim strFTPLocation As String
        Dim ftpReq As FtpWebRequest
        Dim bytesRead As Integer
        Dim dlBuffer() As Byte
        Dim strFile As String

        ' The file name is appended to the FTP root as an absolute path.
        strFile = "/" & file_to_download
        Me.Cursor = Cursors.WaitCursor
        Try
            strFTPLocation = "ftp://ftp.updates.example" & strFile
            ftpReq = FtpWebRequest.Create(strFTPLocation)

            ftpReq.Credentials = New NetworkCredential(GB_username, GB_password)
            ftpReq.KeepAlive = False
            ftpReq.UseBinary = True
            ftpReq.Method = WebRequestMethods.Ftp.DownloadFile

            Using objResponse As FtpWebResponse = ftpReq.GetResponse()

                Using responseStream As System.IO.Stream = objResponse.GetResponseStream()
                    Using fStream As New FileStream(tmp_filename, FileMode.Create)

                        dlBuffer = New Byte(2047) {}
                        bytesRead = 0
                        Do
                            bytesRead = responseStream.Read(dlBuffer, 0, dlBuffer.Length)
                            ' Bytesin is the running total shown in the status label after every
                            ' chunk; the final zero-byte read writes nothing.
                            Bytesin += bytesRead
                            Me.Status("Downloading.." & Me.SetBytes(Bytesin))
                            fStream.Write(dlBuffer, 0, bytesRead)
                        Loop Until bytesRead = 0
                        responseStream.Close()

                        fStream.Flush()
                        fStream.Close()
                    End Using
                    responseStream.Close()
                End Using

                objResponse.Close()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            Me.Cursor = Cursors.Default
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Picks the largest unit the value reaches, using thresholds of 1024, 1048576 and 1073741824.
    ''' For example, 1536 gives "1.50 KB" and 500 gives "500 Bytes". Negative values fall into the
    ''' Bytes branch.
    ''' </summary>
    Public Function SetBytes(ByVal bytes As Integer) As String
        SetBytes = "0 Bytes"
        Try
            If bytes >= 1073741824 Then
                ' An Integer cannot exceed about 2 GB, so this branch shows at most about "2.00
                ' GB".
                SetBytes = Format((bytes / 1024 / 1024 / 1024), "#0.00") & " GB"
            ElseIf bytes >= 1048576 Then
                SetBytes = Format((bytes / 1024 / 1024), "#0.00") & " MB"
            ElseIf bytes >= 1024 Then
                SetBytes = Format((bytes / 1024), "#0.00") & " KB"
            ElseIf bytes < 1024 Then
                SetBytes = bytes & " Bytes"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Private Sub lbl_status_Click(sender As Object, e As EventArgs) Handles lbl_status.Click

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Runs the same kill as StartUPdate; "done" appears unless an error occurred, even if
        ' nothing was running.
        If Me.isProcessRunning("iPhoneMangaConverter", True) Then
            MsgBox("done")
        End If
    End Sub
End Class
