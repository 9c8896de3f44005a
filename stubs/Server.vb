' Stand-in for talveVio's web server, which can't be had here: serves the files of a folder
' (ver.txt, batch.txt, talveVio.exe) and takes the zip uploads of the upload service.
' Usage: Server.exe PORT FOLDER (listens on 127.0.0.1 only)
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Module Server
    Sub Main(ByVal args As String())
        Dim folder As String = Path.GetFullPath(args(1))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As Byte()
            If context.Request.HttpMethod = "POST" Then
                answer = Encoding.UTF8.GetBytes(Upload(context.Request, Path.Combine(folder, "uploads")))
            Else
                Dim file As String = Path.Combine(folder, Path.GetFileName(context.Request.Url.LocalPath))
                If IO.File.Exists(file) Then
                    answer = IO.File.ReadAllBytes(file)
                Else
                    context.Response.StatusCode = 404
                    answer = Encoding.UTF8.GetBytes("not found")
                End If
            End If
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        Loop
    End Sub

    ' Stores the file of a multipart upload under its own name; "ok" when it opens as a zip.
    Function Upload(ByVal request As HttpListenerRequest, ByVal uploads As String) As String
        Try
            Dim body As Byte()
            Using buffer As New MemoryStream()
                request.InputStream.CopyTo(buffer)
                body = buffer.ToArray()
            End Using
            Dim latin As Encoding = Encoding.GetEncoding(28591) ' one char a byte
            Dim text As String = latin.GetString(body)
            Dim boundary As String = Regex.Match(request.ContentType, "boundary=""?([^"";]+)").Groups(1).Value
            Dim fileName As String = Regex.Match(text, "filename=""([^""]+)""").Groups(1).Value
            Dim start As Integer = text.IndexOf(vbCrLf & vbCrLf) + 4
            Dim last As Integer = text.IndexOf(vbCrLf & "--" & boundary, start)
            If boundary = "" OrElse fileName = "" OrElse last < 0 Then Return "error"
            Directory.CreateDirectory(uploads)
            Dim stored As String = Path.Combine(uploads, Path.GetFileName(fileName))
            Using output As New FileStream(stored, FileMode.Create)
                output.Write(body, start, last - start)
            End Using
            ZipFile.OpenRead(stored).Dispose()
            Return "ok"
        Catch ex As Exception
            Return "error"
        End Try
    End Function
End Module
