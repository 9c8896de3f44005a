Imports System.IO
Imports System.IO.Compression
Imports Xunit

' Each job of Form1, with the data folder a fresh temporary folder and the stand-in as the server.
Public Class Form1Tests
    Implements IClassFixture(Of StandIn), IDisposable
    Private ReadOnly server As StandIn
    ''' <summary>
    ''' Each test instance gets a fresh random temporary folder, but the data subfolder is not
    ''' created here, so Form1 must create it and backup itself, which the first test checks.
    ''' </summary>
    Private ReadOnly data As String = Path.Combine(StandIn.TempFolder(), "data")
    Private ReadOnly backup As String = Path.Combine(data, "backup")
    Private form As Form1

    Public Sub New(ByVal server As StandIn)
        Me.server = server
        Environment.SetEnvironmentVariable("TALVEVIO_PATH", data)
        Environment.SetEnvironmentVariable("TALVEVIO_SERVER", server.Address)
        Environment.SetEnvironmentVariable("TALVEVIO_URI", server.Address & "/svcUpload.asp")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Null-conditional because a test that never calls Open has no form to dispose.
        form?.Dispose()
    End Sub

    ' Shows Form1 as the program does, then puts the logs in the data folder and presses "Obnovit".
    Private Sub Open(ParamArray logs As String())
        ' Disposing the previous form lets one test call Open several times, as the failure test
        ' does once per URI.
        form?.Dispose()
        form = New Form1()
        form.Show()
        For Each name As String In logs
            ' Each log holds its own name as content; the files appear only after the form is
            ' shown, so the refresh press is what lists them.
            File.WriteAllText(Path.Combine(data, name), name)
        Next
        Press("refresh")
    End Sub

    Private Sub Press(ByVal button As String)
        ' Finds the control by its Name among the form's top-level controls; an unknown name ends
        ' in a NullReferenceException.
        CType(form.Controls(button), Button).PerformClick()
    End Sub

    Private Function List(ByVal name As String) As CheckedListBox
        Return CType(form.Controls(name), CheckedListBox)
    End Function

    Private Sub Check(ByVal list As String, ByVal item As String, ByVal value As Boolean)
        ' An item missing from the list gives an index of -1, and SetItemChecked then throws.
        Me.List(list).SetItemChecked(Me.List(list).Items.IndexOf(item), value)
    End Sub

    ' Processes silently, as the timer does, and waits for the upload's answer.
    Private Sub Process()
        form.filesProcess(True)
        ' WaitFor pumps window messages, so work handed back to the form can finish; the upload
        ' control turning visible marks the answer, with a one-minute timeout.
        StandIn.WaitFor(Function() form.Controls("upload").Visible)
    End Sub

    Private Function Files(ByVal folder As String) As String()
        ' Names are sorted so the assertions can compare against ordered arrays whatever order the
        ' file system returns.
        Return Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Private Function Log() As String
        Return File.ReadAllText(Path.Combine(data, "log.txt"))
    End Function

    <Fact> Public Sub StartMakesTheFoldersFetchesBatchAndRegistersAutorun()
        Open()
        Assert.True(Directory.Exists(backup))
        Assert.Equal(File.ReadAllText(Path.Combine(server.Folder, "batch.txt")), File.ReadAllText(Path.Combine(data, "batch.txt")))
        Dim run = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run")
        ' Comparison works only because StandIn created the Run key beforehand.
        Assert.Equal(Application.ExecutablePath, run.GetValue("talveVio"))
        ' ver.txt holds the running version: nothing is downloaded
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "talveVioUpdate.exe")))
    End Sub

    <Fact> Public Sub ListsShowTheLogsOfEachFolder()
        Open("aaa_1.log", "aaa_2.log", "notes.txt")
        Assert.Equal("vše", List("list1").Items(0))
        Assert.Equal({"aaa_1.log", "aaa_2.log"}, List("list1").Items.Cast(Of String).Skip(1).OrderBy(Function(i) i))
        ' Three checked means the all item plus both logs start checked, and notes.txt is left out
        ' because it is not a .log file.
        Assert.Equal(3, List("list1").CheckedItems.Count)
        Assert.Empty(List("list2").Items)
    End Sub

    <Fact> Public Sub AllItemChecksAndUnchecksEveryItem()
        Open("aaa_1.log", "aaa_2.log")
        Check("list1", "vše", False)
        ' Checked items are asserted only after the selection moves, so the cascade from the all
        ' item is expected on a selection change.
        List("list1").SelectedIndex = 1
        Assert.Empty(List("list1").CheckedItems)
        Check("list1", "vše", True)
        List("list1").SelectedIndex = 2
        Assert.Equal(3, List("list1").CheckedItems.Count)
    End Sub

    <Fact> Public Sub MoveRestoreAndDeleteActOnTheCheckedFilesOnly()
        Open("aaa_1.log", "aaa_2.log", "aaa_3.log")
        ' Leaves aaa_3.log unchecked; Button1 moves checked files to backup, Button2 restores and
        ' Button3 deletes the items checked in list2.
        Check("list1", "aaa_3.log", False)
        Press("Button1")
        Assert.Equal({"aaa_3.log", "batch.txt"}, Files(data))
        Assert.Equal({"aaa_1.log", "aaa_2.log"}, Files(backup))
        Check("list2", "aaa_1.log", True)
        Press("Button2")
        Assert.Equal({"aaa_1.log", "aaa_3.log", "batch.txt"}, Files(data))
        Check("list2", "aaa_2.log", True)
        Press("Button3")
        Assert.Empty(Files(backup))
        Assert.Equal({"aaa_1.log", "aaa_3.log", "batch.txt"}, Files(data))
    End Sub

    <Fact> Public Sub ProcessingUploadsTheCheckedLogsWithBatchAndMovesThem()
        Open("aaa_1.log", "aaa_2.log", "aaa_3.log", "aaa_4 x.log")
        Check("list1", "aaa_3.log", False)
        Process()
        ' Name is built from the log prefix aaa and today's date as yyMMdd, giving en_batch_aaa_
        ' followed by six digits.
        Dim zip As String = Path.Combine(server.Folder, "uploads", "en_batch_aaa_" & Now.ToString("yyMMdd") & ".zip")
        Using archive As ZipArchive = ZipFile.OpenRead(zip)
            ' Entries starting with a bracket are ignored; inside the archive a space becomes a
            ' hyphen, while backup keeps aaa_4 x.log unchanged.
            Assert.Equal({"aaa_1.log", "aaa_2.log", "aaa_4-x.log", "batch.txt"}, archive.Entries.Select(Function(e) e.Name).Where(Function(n) Not n.StartsWith("[")).OrderBy(Function(n) n))
        End Using
        Assert.Equal({"aaa_1.log", "aaa_2.log", "aaa_4 x.log"}, Files(backup))
        Assert.Equal({"aaa_3.log", "batch.txt", "log.txt"}, Files(data))
        Assert.Contains("Soubory byly zpracovány.", Log())
    End Sub

    <Fact> Public Sub ProcessingFailsWhenTheServerAnswersOtherwiseOrCannotBeReached()
        ' the stand-in can't store an upload where a folder has its name, and answers so
        Directory.CreateDirectory(Path.Combine(server.Folder, "uploads", "en_batch_bad_" & Now.ToString("yyMMdd") & ".zip"))
        For Each uri As String In {server.Address & "/svcUpload.asp", "http://127.0.0.1:" & StandIn.FreePort() & "/svcUpload.asp"}
            Environment.SetEnvironmentVariable("TALVEVIO_URI", uri)
            Open("bad_1.log")
            ' Removing log.txt makes the assertion see only this round's message.
            File.Delete(Path.Combine(data, "log.txt"))
            Process()
            ' On failure bad_1.log stays in data instead of moving to backup.
            Assert.Equal({"bad_1.log", "batch.txt", "log.txt"}, Files(data))
            Assert.Contains("Soubory se nepodařilo zpracovat!", Log())
        Next
    End Sub

    <Fact> Public Sub ProcessingNothingCheckedIsLogged()
        Open()
        Process()
        Assert.Contains("Žádné soubory ke zpracování!", Log())
    End Sub

    <Fact> Public Sub TimerChecksAllAndProcessesSilently()
        Open("aaa_1.log", "aaa_2.log")
        ' Everything is unchecked first, so the timer handler must check all items itself.
        Check("list1", "vše", False)
        List("list1").SelectedIndex = 1
        form.autoRun(Nothing, EventArgs.Empty)
        StandIn.WaitFor(Function() form.Controls("upload").Visible)
        Assert.Equal({"aaa_1.log", "aaa_2.log"}, Files(backup))
        Assert.Contains("Soubory byly zpracovány.", Log())
    End Sub

    <Fact> Public Sub UpdateDownloadsTheNewProgramPutsItInPlaceAndStartsIt()
        Dim folder As String = StandIn.TempFolder()
        ' Copies the program and its System libraries to a separate folder so the update replaces
        ' a copy, not the test binary.
        For Each file As String In Directory.GetFiles(StandIn.Bin, "talveVio.exe*").Concat(Directory.GetFiles(StandIn.Bin, "System.*.dll"))
            IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        IO.File.Copy(Path.Combine(StandIn.Bin, "talveVio.exe"), Path.Combine(server.Folder, "talveVio.exe"), True)
        Dim ver As String = Path.Combine(server.Folder, "ver.txt")
        ' A version that differs from the one served normally makes the started program download
        ' and run its update.
        File.WriteAllText(ver, "1.03")
        Try
            Diagnostics.Process.Start(Path.Combine(folder, "talveVio.exe"))
            StandIn.WaitFor(Function() File.Exists(Path.Combine(folder, "talveVioUpdate.exe")))
            File.WriteAllText(ver, "1.04")
            ' the updated program has started and gone past its own update check
            StandIn.WaitFor(Function() File.Exists(Path.Combine(data, "batch.txt")))
            Assert.Equal({"talveVio.exe"}, Directory.GetFiles(folder, "talveVio*.exe").Select(Function(f) Path.GetFileName(f)))
        Finally
            File.WriteAllText(ver, "1.04")
            ' pkill -f stops every process whose command line names the folder, both the program
            ' and its updater.
            Diagnostics.Process.Start("pkill", "-f " & folder).WaitForExit()
        End Try
    End Sub
End Class
