Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' Runs the server's stand-in from stubs/ for the tests, on a free port of 127.0.0.1,
' serving a temporary copy of stubs/www; gives the program the registry key that Windows always has.
Public Class StandIn
    Implements IDisposable
    Public Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Folder As String = TempFolder()
    Public ReadOnly Address As String = "http://127.0.0.1:" & FreePort()
    Private ReadOnly server As Process

    Public Sub New()
        For Each file As String In Directory.GetFiles(Path.Combine(Bin, "www"))
            IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
        Next
        server = Process.Start(Path.Combine(Bin, "Server.exe"), New Uri(Address).Port & " " & Folder)
        WaitFor(Function() Answers(Address & "/ver.txt"))
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run").Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub

    Public Shared Function TempFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Shared Function Answers(ByVal url As String) As Boolean
        Try
            Using client As New WebClient()
                client.DownloadString(url)
            End Using
            Return True
        Catch ex As WebException
            Return False
        End Try
    End Function

    ' Pumps the window messages until the condition holds (a minute at most).
    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddMinutes(1)
        Do Until condition()
            If Now > deadline Then Throw New TimeoutException()
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub
End Class
