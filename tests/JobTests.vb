Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports MimeKit
Imports Xunit

' The service's job, started as README says (stubs/start.sh under mono-service), with Debian's aiosmtpd on port 25.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Climbs four folders up from the test binaries to reach the folder holding stubs/start.sh.
    ''' </summary>
    Private ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own folder for spools,
    ''' lock, log and mail.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "DrariTix" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' On Unix, Path.Combine keeps "C:" as an ordinary folder name, so this mirrors the Windows
    ''' path under Folder.
    ''' </summary>
    Private ReadOnly Email As String = Path.Combine(Folder, "C:", "EDI", "EMAIL")
    ''' <summary>
    ''' Holds the service's process id, which Dispose reads to stop it.
    ''' </summary>
    Private ReadOnly Lock As String = Path.Combine(Folder, "DrariTix.lock")
    Private ReadOnly Log As String = Path.Combine(Email, "DALREREL_EmailServerlog.txt")
    Private ReadOnly Maildir As String = Path.Combine(Folder, "mail")
    Private ReadOnly Smtp As Process

    ''' <summary>
    ''' Port 25 must accept connections before the service starts. The lock and log files existing
    ''' together is what shows the service is up.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' The Mailbox handler stores each received message as a maildir file; new ones land in the
        ' "new" subfolder that Mails lists.
        Smtp = Process.Start("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox " & Maildir)
        WaitFor(Function() Listening())
        Run("bash", Path.Combine(Root, "stubs", "start.sh") & " " & Folder)
        WaitFor(Function() File.Exists(Lock) AndAlso File.Exists(Log))
    End Sub

    ''' <summary>
    ''' Waits until the lock file is gone and the process has exited, so the folder is not deleted
    ''' under a running service.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim service = CInt(File.ReadAllText(Lock))
        Run("kill", service.ToString())
        WaitFor(Function() Not File.Exists(Lock) AndAlso Not Process.GetProcesses().Any(Function(p) p.Id = service))
        Smtp.Kill()
        Smtp.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub

    Private Function Mails() As String()
        Return Directory.GetFiles(Path.Combine(Maildir, "new"))
    End Function

    ''' <summary>
    ''' A completed connect means the listener is up; a SocketException just means not yet, and
    ''' WaitFor retries.
    ''' </summary>
    Private Shared Function Listening() As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", 25)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    <Fact>
    Public Sub MailsEachSpoolAsPdfAndDeletesItsFiles()
        Spool("INV100_J7_01", "FIRST CO", "one@first.example", "", "")
        Spool("PIC200_J8_02", "SECOND CO", "two@second.example", "localhost", "office@second.example")

        ' The one file left in Email must be the log, so both PCL spools and both CMP files must
        ' be gone.
        WaitFor(Function() Mails().Length = 2 AndAlso Directory.GetFiles(Email).Length = 1)
        Assert.Contains("DRADEREX Email Service Started on", File.ReadAllText(Log))
        ' Each row holds recipient, sender, company in the subject, and attachment name. With no
        ' reply-to, the sender is a default address. The attachment name drops the last
        ' underscore, so INV100_J7_01 becomes INV100_J701.PDF.
        For Each expected In {({"one@first.example", "reports@mailer.example", "FIRST CO", "INV100_J701.PDF"}),
                              ({"two@second.example", "office@second.example", "SECOND CO", "PIC200_J802.PDF"})}
            Dim mail = Mails().Select(Function(m) MimeMessage.Load(m)).Single(Function(m) m.To.Mailboxes.Single().Address = expected(0))
            Assert.Equal(expected(1), mail.From.Mailboxes.Single().Address)
            Assert.Contains("Company: " & expected(2), mail.Subject)
            Dim pdf = mail.Attachments.OfType(Of MimePart)().Single()
            Assert.Equal(expected(3), pdf.FileName)
            Dim bytes As New MemoryStream()
            pdf.Content.DecodeTo(bytes)
            Assert.StartsWith("%PDF", Encoding.ASCII.GetString(bytes.ToArray()))
        Next
    End Sub

    <Fact>
    Public Sub SpoolWithoutCompanyFileIsLoggedAndKept()
        ' No CMP file is written, so the service has no company data for this spool.
        File.WriteAllText(Path.Combine(Email, "INV300_J9_07.PCL"), "REPORT")

        WaitFor(Function() File.ReadAllText(Log).Contains("Sub CMDSTART error"))
        Assert.True(File.Exists(Path.Combine(Email, "INV300_J9_07.PCL")))
        Assert.Empty(Mails())
    End Sub

    <Fact>
    Public Sub UnresolvableMailHostIsLoggedAndSpoolKept()
        ' Under mono-service, MOD_SendEmail logs beside mono-service.exe, in Mono's own folder.
        Dim monoLog = Path.Combine(Path.GetDirectoryName(GetType(Object).Assembly.Location), "DALREREL_EmailServerlog.txt")
        ' The Mono-folder log outlives the test folder, so a fresh recipient matches only this
        ' run's entry.
        Dim recipient = Guid.NewGuid().ToString("N") & "@third.example"
        Spool("INV400_J1_09", "THIRD CO", recipient, "nosuchhost.invalid", "")

        WaitFor(Function() File.Exists(monoLog) AndAlso File.ReadAllText(monoLog).Contains("To: " & recipient))
        Assert.Contains("THERE IS A PROBLEM EMAILING", File.ReadAllText(monoLog))
        ' Stops on either the error or the CMP file vanishing, so a wrongful delete fails the next
        ' assert instead of timing out.
        WaitFor(Function() File.ReadAllText(Log).Contains("Sub CMDSTART error") OrElse Not File.Exists(Path.Combine(Email, "CMP09")))
        Assert.True(File.Exists(Path.Combine(Email, "CMP09")) AndAlso File.Exists(Path.Combine(Email, "INV400_J1_09.PCL")))
        Assert.Empty(Mails())
    End Sub

    <Fact>
    Public Sub SlowConversionIsWaitedForAndInvoiceIsNotLandscape()
        ' The converter stand-in behind a script that notes its command line and takes longer than 3 seconds.
        Dim converter = Path.Combine(Folder, "C:", "EDI", "pcl2pdf32.exe")
        ' The wrapper script records its arguments in Folder/args, sleeps 5 seconds, then runs the
        ' real converter under mono with the same arguments.
        File.Move(converter, converter & ".real")
        File.WriteAllText(converter, "#!/bin/sh" & vbLf & "echo ""$*"" > " & Folder & "/args" & vbLf & "sleep 5" & vbLf & "exec mono " & converter & ".real ""$@""" & vbLf)
        Run("chmod", "+x " & converter)
        Spool("INV500_J2_04", "FOURTH CO", "four@fourth.example", "", "")

        ' Ends on a mail or on the spool disappearing; Assert.Single then tells delivery apart
        ' from an abandoned conversion.
        WaitFor(Function() Mails().Length = 1 OrElse Not File.Exists(Path.Combine(Email, "INV500_J2_04.PCL")))
        Assert.Single(Mails())
        Assert.DoesNotContain("-L", File.ReadAllText(Path.Combine(Folder, "args")))
    End Sub

    ' Company file first (four fields of 1024 characters), then the spool.
    Private Sub Spool(ByVal name As String, ByVal company As String, ByVal recipient As String, ByVal host As String, ByVal replyTo As String)
        ' The CMP suffix is the third underscore field, so INV100_J7_01 gives CMP01. Each field is
        ' padded to 1024 characters, 4096 in all.
        File.WriteAllText(Path.Combine(Email, "CMP" & name.Split("_"c)(2)), company.PadRight(1024) & recipient.PadRight(1024) & host.PadRight(1024) & replyTo.PadRight(1024))
        ' ESC E is skipped, and ESC *b2W skips the two "xx" data bytes. The form feed splits the
        ' text, giving a two-page PDF.
        File.WriteAllText(Path.Combine(Email, name & ".PCL"), ChrW(27) & "E" & ChrW(27) & "*b2WxxREPORT " & name & vbCrLf & ChrW(12) & "PAGE 2" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Polls every 200 ms and fails with "timed out" after 60 seconds.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline = DateTime.Now.AddSeconds(60)
        While Not condition()
            Assert.True(DateTime.Now < deadline, "timed out")
            Threading.Thread.Sleep(200)
        End While
    End Sub

    ''' <summary>
    ''' Any nonzero exit code fails the calling test.
    ''' </summary>
    Private Shared Sub Run(ByVal command As String, ByVal arguments As String)
        Using started = Process.Start(New ProcessStartInfo(command, arguments) With {.UseShellExecute = False})
            started.WaitForExit()
            Assert.Equal(0, started.ExitCode)
        End Using
    End Sub
End Class
