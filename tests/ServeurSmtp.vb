''' <summary>
''' Debian's aiosmtpd on a free loopback port, keeping each mail it receives in a maildir.
''' </summary>
Public Class ServeurSmtp
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly dossier As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly serveur As Process

    Public Sub New()
        ' Port 0 lets the system choose a free loopback port, which is released again for aiosmtpd
        ' to bind.
        Dim ecoute As New TcpListener(IPAddress.Loopback, 0)
        ecoute.Start()
        Port = CType(ecoute.LocalEndpoint, IPEndPoint).Port
        ecoute.Stop()

        ' The Mailbox handler writes each received message into a maildir under dossier.
        serveur = Process.Start("/usr/bin/python3", $"-m aiosmtpd -n -l 127.0.0.1:{Port} -c aiosmtpd.handlers.Mailbox {dossier}")
        ' Polls up to 100 times, 100 ms apart, and returns as soon as a connection succeeds.
        For essai = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Function Courriers() As List(Of MimeMessage)
        ' Only the maildir's new subfolder is read, so messages are parsed as delivered.
        Return Directory.GetFiles(Path.Combine(dossier, "new")).Select(Function(f) MimeMessage.Load(f)).ToList()
    End Function

    Public Sub Vider()
        For Each f In Directory.GetFiles(Path.Combine(dossier, "new"))
            File.Delete(f)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose kills the server process.
        serveur.Kill()
    End Sub
End Class
