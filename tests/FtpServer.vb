' The supplier's FTP server for the tests: Debian's pyftpdlib on 127.0.0.1:2121, serving a new folder.
Public Class FtpServer
    Implements IDisposable

    ''' <summary>
    ''' A new temp folder for each fixture keeps one run's uploads apart from another's.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "edi-ftp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process

    Public Sub New()
        ' These folders must exist before the server starts, because the tests look for uploads in
        ' ho, p1000, p18 and sy.
        For Each folder As String In {"ho", "p1000", "p18", "sy"}
            Directory.CreateDirectory(Path.Combine(Root, folder))
        Next
        ' -w permits uploads, and user edi with password secret matches SetFtp; reading stderr
        ' asynchronously keeps the child from blocking on a full pipe.
        server = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 2121 -u edi -P secret -w -d " & Root) With {.UseShellExecute = False, .RedirectStandardError = True})
        server.BeginErrorReadLine()
        ' Polls the port up to 50 times, 200 ms apart, so about ten seconds; if it never opens,
        ' the constructor returns anyway and the uploads fail.
        For i As Integer = 1 To 50
            Try
                Using client As New Sockets.TcpClient("127.0.0.1", 2121)
                    Return
                End Using
            Catch ex As Sockets.SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub

End Class
