Imports System.IO
Imports System.IO.Packaging
Imports System.Net
Public Class Form1
    Const cAppname As String = "talveVio"
    ''' <summary>
    ''' Base address for the version file, the executable and batch.txt; the environment variable
    ''' overrides the default when set.
    ''' </summary>
    ReadOnly cServer As String = If(Environment.GetEnvironmentVariable("TALVEVIO_SERVER"), "https://www.agriportal.example/assets/downloads/apps/talveVio")
    ''' <summary>
    ''' Endpoint that receives the finished archive; the environment variable overrides the default.
    ''' </summary>
    ReadOnly cURI As String = If(Environment.GetEnvironmentVariable("TALVEVIO_URI"), "https://legacy.agriportal.example/svc/svcUpload.asp")
    ''' <summary>
    ''' Working folder scanned for .log files; the archive, batch.txt and log.txt are also written
    ''' here.
    ''' </summary>
    ReadOnly cPath As String = If(Environment.GetEnvironmentVariable("TALVEVIO_PATH"), "c:\data")
    ''' <summary>
    ''' Set once from cPath when the form is built, so overriding the path also moves the backup
    ''' folder.
    ''' </summary>
    ReadOnly cBackup As String = cPath & "\backup"
    Const cZipname As String = "yara.zip"
    Const cVer As String = "1.04"
    Dim vIsUpdate As Boolean = False
    Dim vSilent As Boolean = False
    ''' <summary>
    ''' Index 0 is the cancel flag, set by the Cancel button and cleared when processing starts.
    ''' Indexes 1 and 2 hold the "all" check state for list1 and list2, which listBoxRefresh uses as
    ''' the starting check state for every item.
    ''' </summary>
    Dim vChecks() As Boolean = {False, True, False}
    ''' <summary>
    ''' Name of the current archive; filesProcess renames it after zipping, and the completion and
    ''' failure handlers delete whatever name it holds.
    ''' </summary>
    Dim vZipName As String = ""

    ''' <summary>
    ''' switchesGet must run before the update branch. updateSelf always ends the process, and
    ''' updateCheck does too when a new version is found, so the folder, autorun and list steps only
    ''' run in a copy that was not replaced. The folders are created before batch.txt is downloaded
    ''' into cPath.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Text = "talveVio " & cVer
        switchesGet()
        If vIsUpdate Then
            updateSelf()
        Else
            updateCheck()
        End If
        If Not Directory.Exists(cPath) Then Directory.CreateDirectory(cPath)
        If Not Directory.Exists(cBackup) Then Directory.CreateDirectory(cBackup)

        ' autorun
        Using vKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
            ' Writes the executable path under the current user's Run key, named by product name,
            ' so the app starts at logon.
            vKey.SetValue(Application.ProductName, Application.ExecutablePath)
        End Using

        ' download a batch file
        If Not File.Exists(cPath & "\batch.txt") Then
            ' Fetched only when absent; every archive ends with this file, so if it is missing
            ' zipAdd throws and processing fails.
            My.Computer.Network.DownloadFile(cServer & "/batch.txt", cPath & "\batch.txt")
        End If
        listsRefresh()
    End Sub

    Public Sub refreshLists(sender As Object, e As EventArgs) Handles refresh.Click
        listsRefresh()
    End Sub

    Public Sub deleteSelected(sender As Object, e As EventArgs) Handles Button3.Click
        ' The checked "all" entry is also iterated; File.Delete does not throw for a missing file,
        ' so that entry has no effect.
        For Each item As String In list2.CheckedItems
            File.Delete(cBackup & "\" & item)
        Next
        listsRefresh()
    End Sub

    Public Sub moveToBackup(sender As Object, e As EventArgs) Handles Button1.Click
        For Each item As String In list1.CheckedItems
            ' fileMove checks that the source exists, so the "all" entry is skipped harmlessly.
            fileMove(cPath, cBackup, item)
        Next
        listsRefresh()
    End Sub

    Public Sub RestoreFromBackup(sender As Object, e As EventArgs) Handles Button2.Click
        For Each item As String In list2.CheckedItems
            fileMove(cBackup, cPath, item)
        Next
        listsRefresh()
    End Sub

    Public Sub uploadNow(sender As Object, e As EventArgs) Handles upload.Click
        filesProcess(False)
    End Sub

    Public Sub cancel_Click(sender As Object, e As EventArgs) Handles cancel.Click
        ' Only raises the flag. filesProcess polls it between files and after zipping, and the
        ' progress handler uses it to cancel the upload.
        vChecks(0) = True
    End Sub

    Public Sub list1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles list1.SelectedIndexChanged
        checksSwitch(list1, 1)
    End Sub

    Public Sub list2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles list2.SelectedIndexChanged
        checksSwitch(list2, 2)
    End Sub

    ''' <summary>
    ''' The timer drives unattended runs. filesProcess turns the timer off, and fileUpload or
    ''' uploadFailed turns it back on.
    ''' </summary>
    Public Sub autoRun(sender As Object, e As EventArgs) Handles Timer1.Tick
        listsRefresh()
        checkAll(list1, True) ' select all
        filesProcess(True) ' silent mode
    End Sub

    Public Sub listsRefresh()
        listBoxRefresh(cPath, list1, 1)
        listBoxRefresh(cBackup, list2, 2)
    End Sub

    ''' <summary>
    ''' The list is late-bound and used as a checked list box. Item 0 is the "all" toggle, and files
    ''' in use are skipped. Each name is the lowercased full path with the folder prefix removed
    ''' once, ignoring case: "C:\Data\A_1.LOG" under "c:\data" becomes "a_1.log".
    ''' </summary>
    Public Sub listBoxRefresh(ByVal srcPath As String, ByVal list As Object, ByVal ix As Integer)
        list.items.clear()
        list.Items.Add("vše", vChecks(ix))
        Dim noItems As Boolean = True
        For Each vFile As String In Directory.GetFiles(srcPath, "*.log")
            If Not inUse(vFile) Then
                Dim vStr As String = Replace(LCase(vFile), srcPath & IO.Path.DirectorySeparatorChar, "", 1, 1, CompareMethod.Text)
                list.Items.Add(vStr, vChecks(ix))
                noItems = False
            End If
        Next
        ' Removes the lone toggle item when no file was listed.
        If noItems Then list.items.clear()
    End Sub

    ''' <summary>
    ''' Only a change to item 0's check differs from the stored state. When it does, the stored
    ''' state flips and is applied to every item. Checking ordinary items leaves it unchanged.
    ''' </summary>
    Public Sub checksSwitch(ByVal vList As Object, ByVal ix As Integer)
        If vChecks(ix) <> vList.GetItemChecked(0) Then
            vChecks(ix) = Not vChecks(ix)
            checkAll(vList, vChecks(ix))
        End If
    End Sub

    Public Sub checkAll(ByVal vList As Object, ByVal vStatus As Boolean)
        For index As Integer = 0 To vList.Items.Count - 1
            vList.SetItemChecked(index, vStatus)
        Next
    End Sub

    Public Sub filesProcess(ByVal vSilentMode As Boolean)
        vSilent = vSilentMode
        Timer1.Enabled = False
        vChecks(0) = False
        list1.Enabled = False
        list2.Enabled = False
        Button1.Enabled = False
        Button2.Enabled = False
        upload.Visible = False
        refresh.Enabled = False
        cancel.Visible = True
        ProgressBar1.Visible = True
        Label3.Visible = True
        Label3.Text = "0%"
        ProgressBar1.Value = 0
        ProgressBar1.Update()
        vZipName = cZipname
        ' Removes a leftover archive from an earlier run before Package.Open creates a new one.
        File.Delete(cPath & "\" & vZipName)
        Dim n As Integer = 0
        Dim vFirstFile As String = ""
        Dim vTotal As Integer = list1.CheckedItems.Count
        Dim vZip As Package = Package.Open(cPath & "\" & vZipName, FileMode.Create, FileAccess.ReadWrite)
        Try
            ' If the "all" entry is checked, inUse reports it as in use because no such file
            ' exists, so it is dropped from vTotal instead of being zipped.
            For Each vFile As String In list1.CheckedItems
                Application.DoEvents()
                If vChecks(0) Then
                    ' cancel
                    vZip.Close()
                    uploadFailed("cancel")
                    Exit Sub
                End If
                ' Zipping fills the first half of the bar and the upload fills the rest. For
                ' example, with n = 2 of vTotal = 4 the bar shows 25%.
                Label3.Text = Int(n / vTotal * 50) & "%"
                ProgressBar1.Value = CInt(Int(n / vTotal * 50))
                ProgressBar1.Update()
                If inUse(cPath & "\" & vFile) Then
                    vTotal -= 1
                Else
                    zipAdd(vZip, cPath & "\" & vFile)
                    If vFirstFile = "" Then vFirstFile = vFile
                    n += 1
                End If
            Next
            ' Added after the data files, and outside the counter, so it never affects n.
            zipAdd(vZip, cPath & "\batch.txt") ' last
        Catch ex As Exception
            vZip.Close()
            uploadFailed()
            Exit Sub
        End Try
        vZip.Close()
        Application.DoEvents()
        If vChecks(0) Then
            ' cancel
            uploadFailed("cancel")
            Exit Sub
        End If
        ' n counts only files actually added, so a selection made up entirely of locked files ends
        ' here.
        If n = 0 Then
            uploadFailed("noFiles")
        Else
            Label3.Text = "50%"
            ProgressBar1.Value = 50
            ProgressBar1.Update()
            Dim vZipOld As String = vZipName
            ' The name is built from the first added file's text before its first underscore, plus
            ' a two-digit year and a zero-padded month and day. For example, "123_a.log" gives
            ' "en_batch_123_" followed by those six digits and ".zip".
            vZipName = "en_batch_" & vFirstFile.Split("_")(0) & "_" & Strings.Right(CStr(Now.Year), 2) & Now.Month.ToString().PadLeft(2, "0"c) & Now.Day.ToString().PadLeft(2, "0"c) & ".zip"
            File.Delete(cPath & "\" & vZipName)
            File.Move(cPath & "\" & vZipOld, cPath & "\" & vZipName)
            fileUpload(cURI, cPath & "\" & vZipName)
        End If
    End Sub

    ''' <summary>
    ''' Spaces become hyphens only in the part URI; the bytes are still read from the original path.
    ''' The whole file is loaded into memory and stored as a part with the zip media type.
    ''' </summary>
    Public Sub zipAdd(ByVal zip As Package, ByVal fileToAdd As String)
        Dim vFile As String = fileToAdd
        If InStr(1, fileToAdd, " ", CompareMethod.Text) > 0 Then
            vFile = Replace(fileToAdd, " ", "-", 1, -1, CompareMethod.Text)
        End If
        Dim vFilePart As String = "/" & IO.Path.GetFileName(vFile)
        Dim vUri As Uri = New Uri(vFilePart, UriKind.Relative)
        Dim vPart As PackagePart = zip.CreatePart(vUri, System.Net.Mime.MediaTypeNames.Application.Zip, CompressionOption.Normal)
        Dim vData As Byte() = File.ReadAllBytes(fileToAdd)
        vPart.GetStream().Write(vData, 0, vData.Length)
    End Sub

    ''' <summary>
    ''' UploadFileAsync returns at once, so the timer is re-enabled while the upload is still
    ''' running. The result arrives through WebClient_UploadFileCompleted.
    ''' </summary>
    Public Sub fileUpload(ByVal vURI As String, ByVal zipPath As String)
        Dim vWebClient As New System.Net.WebClient()
        AddHandler vWebClient.UploadProgressChanged, AddressOf WebClient_UploadProgressChanged
        AddHandler vWebClient.UploadFileCompleted, AddressOf WebClient_UploadFileCompleted
        Try
            vWebClient.UploadFileAsync(New Uri(vURI), zipPath)
        Catch ex As Exception
            uploadFailed()
        End Try
        vWebClient.Dispose()
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Because the cancel flag is checked only here, cancelling takes effect at the next progress
    ''' report.
    ''' </summary>
    Public Sub WebClient_UploadProgressChanged(sender As Object, e As UploadProgressChangedEventArgs)
        uploadProgress(e.ProgressPercentage)
        If vChecks(0) Then
            DirectCast(sender, WebClient).CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread, then maps upload progress onto the upper half of the bar. For
    ''' example, 30 becomes 80, and 70 becomes 120, which is capped to 100.
    ''' </summary>
    Public Sub uploadProgress(ByVal valueDone As Integer)
        If InvokeRequired Then Invoke(New Action(Of Integer)(AddressOf uploadProgress), valueDone) : Exit Sub
        valueDone += 50
        If valueDone > 100 Then valueDone = 100
        Label3.Text = CStr(valueDone) & "%"
        ProgressBar1.Value = valueDone
        ProgressBar1.Update()
    End Sub

    ''' <summary>
    ''' Detaches both handlers before passing the result to uploadComplete.
    ''' </summary>
    Public Sub WebClient_UploadFileCompleted(sender As Object, e As UploadFileCompletedEventArgs)
        Dim myWebClient As WebClient = DirectCast(sender, WebClient)
        RemoveHandler myWebClient.UploadProgressChanged, AddressOf WebClient_UploadProgressChanged
        RemoveHandler myWebClient.UploadFileCompleted, AddressOf WebClient_UploadFileCompleted
        uploadComplete(e)
    End Sub

    ''' <summary>
    ''' Restores the controls first. Only a response body that decodes from UTF-8 to exactly "ok"
    ''' counts as success. Any other text is passed to uploadFailed and gets the generic failure
    ''' message unless it is "cancel". The archive is deleted afterwards in every case.
    ''' </summary>
    Public Sub uploadComplete(ByVal e As UploadFileCompletedEventArgs)
        If InvokeRequired Then Invoke(New Action(Of System.Net.UploadFileCompletedEventArgs)(AddressOf uploadComplete), e) : Exit Sub
        list1.Enabled = True
        list2.Enabled = True
        Button1.Enabled = True
        Button2.Enabled = True
        cancel.Visible = False
        upload.Visible = True
        refresh.Enabled = True
        ProgressBar1.Visible = False
        Label3.Visible = False
        Dim vStatus As String = ""
        If e.Cancelled Then
            vStatus = "cancel"
        ElseIf e.Error IsNot Nothing Then
            vStatus = "error"
        Else
            vStatus = System.Text.Encoding.UTF8.GetString(e.Result)
        End If
        Select Case vStatus
            Case "ok"
                ' The checks still match the processed selection because list1 stayed disabled.
                ' Each file replaces any older copy in the backup folder, and files now in use
                ' stay in place.
                For Each vFile As String In list1.CheckedItems
                    If Not inUse(cPath & "\" & vFile) Then
                        File.Delete(cBackup & "\" & vFile)
                        File.Move(cPath & "\" & vFile, cBackup & "\" & vFile)
                    End If
                Next
                output("Soubory byly zpracovány.", MsgBoxStyle.Information, "Agro Sender")
            Case Else
                uploadFailed(vStatus)
        End Select
        File.Delete(cPath & "\" & vZipName)
        listsRefresh()
    End Sub

    ''' <summary>
    ''' Re-enables the timer so unattended runs resume after any failure. Only "noFiles" and
    ''' "cancel" get their own messages.
    ''' </summary>
    Public Sub uploadFailed(Optional ByVal status As String = "")
        Timer1.Enabled = True
        list1.Enabled = True
        list2.Enabled = True
        Button1.Enabled = True
        Button2.Enabled = True
        cancel.Visible = False
        upload.Visible = True
        refresh.Enabled = True
        ProgressBar1.Visible = False
        Label3.Visible = False
        Select Case status
            Case "noFiles"
                output("Žádné soubory ke zpracování!", MsgBoxStyle.Exclamation, "Agro Sender")
                listsRefresh()
            Case "cancel"
                output("Přenos byl zrušen.", MsgBoxStyle.Information, "Agro Sender")
            Case Else
                output("Soubory se nepodařilo zpracovat!", MsgBoxStyle.Critical, "Agro Sender")
        End Select
        ' Deletes the archive under its current name, which is either the initial name or the
        ' renamed one.
        File.Delete(cPath & "\" & vZipName)
    End Sub

    ''' <summary>
    ''' The destination is deleted first so File.Move cannot fail on an existing target. That
    ''' happens even when the source turns out to be missing.
    ''' </summary>
    Public Sub fileMove(ByVal srcPath As String, ByVal destPath As String, ByVal fileName As String)
        File.Delete(destPath & "\" & fileName)
        If File.Exists(srcPath & "\" & fileName) Then
            File.Move(srcPath & "\" & fileName, destPath & "\" & fileName)
        End If
    End Sub

    ''' <summary>
    ''' Probes by renaming the file to name plus "x" and back. Any exception counts as in use,
    ''' including a missing file or denied access.
    ''' </summary>
    Public Function inUse(ByVal srcFile As String) As Boolean
        Try
            System.IO.File.Move(srcFile, srcFile & "x")
            System.IO.File.Move(srcFile & "x", srcFile)
        Catch ex As Exception
            Return True
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Compares ver.txt with cVer as exact text, so any difference, including trailing whitespace,
    ''' triggers an update. The new copy is saved beside the executable as ...Update.exe, started
    ''' with --update, and this process exits. Errors are swallowed and startup continues.
    ''' </summary>
    Public Sub updateCheck()
        Try
            Using vWeb As New System.Net.WebClient()
                Dim vText As String = vWeb.DownloadString(cServer & "/ver.txt")
                If vText = cVer Then Exit Sub
                Dim vDir As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
                vWeb.DownloadFile(cServer & "/" & cAppname & ".exe", vDir & "/" & cAppname & "Update.exe")
                Process.Start(vDir & "/" & cAppname & "Update.exe", "--update")
                Environment.Exit(0)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs inside the downloaded Update copy. It renames the old executable and deletes it, waits
    ''' two seconds, moves itself to the main name, starts that copy and exits.
    ''' </summary>
    Public Sub updateSelf()
        Form2.Visible = True
        Application.DoEvents()
        Dim vDir As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        File.Move(vDir & "/" & cAppname & ".exe", vDir & "/" & cAppname & "Old.exe")
        File.Delete(vDir & "/" & cAppname & "Old.exe")
        System.Threading.Thread.Sleep(2000)
        File.Move(vDir & "/" & cAppname & "Update.exe", vDir & "/" & cAppname & ".exe")
        Process.Start(vDir & "/" & cAppname & ".exe")
        Environment.Exit(0)
    End Sub

    ''' <summary>
    ''' Only --update is recognised, compared without regard to case; other arguments are ignored.
    ''' </summary>
    Public Sub switchesGet()
        If My.Application.CommandLineArgs.Count = 0 Then Exit Sub
        For Each vArg As String In My.Application.CommandLineArgs
            Select Case LCase(vArg)
                Case "--update"
                    vIsUpdate = True
            End Select
        Next
    End Sub

    ''' <summary>
    ''' In silent timer runs, the message and its numeric style go to log.txt instead of a dialog.
    ''' </summary>
    Public Sub output(ByVal vText As String, ByVal vStyle As Integer, ByVal vLabel As String)
        If vSilent Then eventLog(vText & CStr(vStyle)) : Exit Sub
        MsgBox(vText, vStyle, vLabel)
    End Sub

    ''' <summary>
    ''' Appends a tab-separated line of date, time, status and text. The only caller passes no
    ''' status, so that column stays empty.
    ''' </summary>
    Public Sub eventLog(ByVal vEvent As String, Optional ByVal vStatus As String = "")
        Using vWriter As System.IO.StreamWriter = New System.IO.StreamWriter(cPath & "\log.txt", True)
            vWriter.WriteLine(Now.ToShortDateString & vbTab &
                           Now.ToLongTimeString & vbTab &
                           vStatus & vbTab &
                           vEvent)
        End Using
    End Sub
End Class
