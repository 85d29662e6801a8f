' Builds a throwaway mail system for MailTests. A temp directory holds one user's Maildir, a users
' file and a dovecot configuration that serves POP3 on Pop3Port; dovecot and aiosmtpd then start,
' and the constructor waits until both ports accept connections. SMTP deliveries land in the same
' Maildir that POP3 reads, so a sent mail can be fetched back. Dispose stops both processes by
' matching their command lines, then deletes the directory.
Imports System.IO

''' <summary>
''' Starts Debian's aiosmtpd (SMTP into a Maildir) and dovecot (POP3 over that Maildir, user alice, password
''' secret) on free ports of 127.0.0.1 with a fresh mailbox, and stops them after.
''' </summary>
Public Class MailServersFixture
    Implements IDisposable

    ''' <summary>
    ''' Field initialisers run before the constructor body, so both ports are known when the
    ''' configuration is written.
    ''' </summary>
    Public ReadOnly SmtpPort As Integer = SqlServerFixture.FreePort()
    Public ReadOnly Pop3Port As Integer = SqlServerFixture.FreePort()
    Private ReadOnly _sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(_sDir, "mail", "alice"))
        ' Both servers act as the mail user, which must own the mailbox tree.
        Run("chown", "-R mail:mail " & _sDir & "/mail")
        File.WriteAllText(Path.Combine(_sDir, "users"), "alice:{PLAIN}secret" & vbLf)
        File.WriteAllText(Path.Combine(_sDir, "dovecot.conf"), String.Join(vbLf,
            "protocols = pop3", "listen = 127.0.0.1", "base_dir = " & _sDir & "/run", "state_dir = " & _sDir & "/state",
            "log_path = " & _sDir & "/dovecot.log", "ssl = no", "disable_plaintext_auth = no", "first_valid_uid = 8",
            "passdb {", "  driver = passwd-file", "  args = scheme=PLAIN username_format=%u " & _sDir & "/users", "}",
            "userdb {", "  driver = static", "  args = uid=mail gid=mail home=" & _sDir & "/mail/%u", "}",
            "mail_location = maildir:~/Maildir",
            "service pop3-login {", "  inet_listener pop3 {", "    port = " & Pop3Port, "  }", "}", ""))
        Process.Start("dovecot", "-F -c " & _sDir & "/dovecot.conf")
        Process.Start("runuser", "-u mail -- /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:" & SmtpPort &
                      " -c aiosmtpd.handlers.Mailbox " & _sDir & "/mail/alice/Maildir")
        SqlServerFixture.WaitForPort(Pop3Port)
        SqlServerFixture.WaitForPort(SmtpPort)
    End Sub

    Private Shared Sub Run(sCommand As String, sArgs As String)
        Process.Start(sCommand, sArgs).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("pkill", "-f ""dovecot -F -c " & _sDir & "/dovecot.conf""")
        ' The trailing space keeps the pattern from matching an instance whose port merely starts
        ' with this one, such as 2525 against 25250.
        Run("pkill", "-f ""aiosmtpd -n -l 127.0.0.1:" & SmtpPort & " """)
        Directory.Delete(_sDir, True)
    End Sub

End Class
