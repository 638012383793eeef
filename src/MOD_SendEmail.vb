Imports System
Imports System.Net.Mail
Module MOD_SendEmail

    ''' <summary>
    ''' Email_replyto and Email_MailHost are ByRef, so the defaults filled in for blank values are
    ''' written back into the caller's variables.
    ''' </summary>
    Public Sub send_email(ByRef pdf_Filename As String, _
                        ByRef email_Address As String, _
                    ByRef myspoolid As String, _
                   ByRef company_name As String, ByRef Email_MailHost As String, ByRef Email_replyto As String)

        Dim attachments As System.Net.Mail.Attachment

        ' The reply-to value also becomes the From address and appears in the subject line.
        If Email_replyto.Trim.Length = 0 Then
            Email_replyto = "reports@mailer.example"
        End If
        If Email_MailHost.Trim.Length = 0 Then
            Email_MailHost = "localhost"
        End If
        ' The message is built before the Try, so a malformed address throws here without any log
        ' entries.
        Dim MailMessage As New MailMessage(Email_replyto.Trim, email_Address.Trim)
        Dim SmtpMail As New SmtpClient(Email_MailHost)

        Try


            MailMessage.IsBodyHtml = True

            MailMessage.Subject = "HP3000 Reports from: " & Email_replyto.Trim & " Company: " & company_name.Trim
            MailMessage.Body = "<font face=verdana color=red><h4> Report: " & myspoolid.Trim & " </h4><pre><font color=blue> " & "was sent by " & company_name.Trim & " HP3000 Report Delivery Job " & "</pre></font>"

            SmtpMail.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
            SmtpMail.DeliveryMethod = SmtpDeliveryMethod.Network
            MailMessage.Attachments.Clear()
            ' The attachment opens the file at pdf_Filename, so a missing file raises an error
            ' that the Catch block logs.
            attachments = New System.Net.Mail.Attachment(pdf_Filename)
            MailMessage.Attachments.Add(attachments)
            SmtpMail.Send(MailMessage)

        Catch exp As Exception

            ' Logs the message details and the full exception, then rethrows so the caller still
            ' sees the failure.
            UpdateLogFile("THERE IS A PROBLEM EMAILING")
            UpdateLogFile("Is the SMTP Service installed and running?")
            UpdateLogFile("To: " & MailMessage.To.ToString)
            UpdateLogFile("From:" & MailMessage.From.ToString)
            UpdateLogFile("Subject: " & MailMessage.Subject)
            UpdateLogFile("Body:" & MailMessage.Body)
            UpdateLogFile("Attachment" & pdf_Filename)
            UpdateLogFile(exp.Message)
            UpdateLogFile(exp.ToString)
            Throw
        Finally
            ' Runs on success and on failure, releasing the attachment's hold on the PDF file.
            MailMessage.Attachments.Dispose()
            SmtpMail.Dispose()
        End Try

        MailMessage = Nothing
        ' This is reached only when sending succeeded, and it clears the caller's filename
        ' variable because the parameter is ByRef.
        pdf_Filename = Nothing

    End Sub

    Public Sub UpdateLogFile(ByVal MSG As String)
        ' File number 1 is opened in append mode and closed on every call, so each message adds
        ' one line to the log beside the executable.
        FileOpen(1, System.Windows.Forms.Application.StartupPath & "\DALREREL_EmailServerlog.txt", OpenMode.Append)
        PrintLine(1, MSG)
        FileClose(1)
    End Sub

End Module
