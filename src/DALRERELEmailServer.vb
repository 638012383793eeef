Imports System
Imports System.IO
Imports System.Net.Mail
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.ComponentModel
Imports System.Timers.Timer

Module email_bas
    Public company_name As String
    Public Email_replyto As String
    Public Email_MailHost As String

    Public Sub runshell(ByRef cmdline As String)
        Dim ids As Integer

        'Get Return ID from Shell
        ids = Shell(cmdline, AppWinStyle.Hide, True)

    End Sub

End Module

Public Class DrariTix
    Inherits System.ServiceProcess.ServiceBase

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New DrariTix, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New DrariTix}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    'UserService1 overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "EmailService"

    End Sub


    Private email_Address As String
    Private MyDrive As String = "C:\EDI\EMAIL\"
    Private result As System.IO.WaitForChangedResult
    Private EmailTimer As System.Timers.Timer
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.

        Try
            EmailTimer = New System.Timers.Timer
            EmailTimer.Interval = 3000
            EmailTimer.Enabled = True
        Catch ex As Exception
            UpdateLogFile("error trying to start the service" & ex.Message)
        End Try

        AddHandler EmailTimer.Elapsed, AddressOf myTimer_Elapsed

        UpdateLogFile("DRADEREX Email Service Started on " & Now)
    End Sub
    Private Sub myTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        cmdStart()

    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
    End Sub

    Private Sub cmdStart()
        Dim FILE_NAME As String
        Dim name_parts() As String
        Dim company_file As String
        Dim company_name_file() As String
        Dim myrecipients As String
        If Dir(MyDrive & "*.PCL") = "" Then
            Exit Sub
        End If
        EmailTimer.Enabled = False

        Try
            FILE_NAME = Dir(MyDrive & "*.PCL")

            name_parts = FILE_NAME.Split(".")
            company_name_file = name_parts(0).Split("_")
            company_file = "CMP" & company_name_file(2).Trim

            myrecipients = My.Computer.FileSystem.ReadAllText(MyDrive & company_file.Trim)

            company_name = myrecipients.Substring(0, 1024).Trim
            email_Address = myrecipients.Substring(1024, 1024).Trim
            Email_MailHost = myrecipients.Substring(2048, 1024).Trim
            Email_replyto = myrecipients.Substring(3072, 1024).Trim

            Me.CmdPDF(FILE_NAME.Trim, company_name_file(0).Trim & "_" & company_name_file(1).Trim & company_name_file(2).Trim, email_Address, Email_MailHost, Email_replyto)

            Kill(MyDrive & company_file.Trim)

            Kill(MyDrive & FILE_NAME)

        Catch exp As Exception
            UpdateLogFile("Sub CMDSTART error" & exp.Message)
        End Try

        EmailTimer.Enabled = True

    End Sub

    Private Sub CmdPDF(ByVal pclfile As String, ByRef myspoolid As String, ByRef email_Address As String, ByRef Email_MailHost As String, ByRef Email_replyto As String)
        Dim PDF_File As String
        Dim CMDLINE As String
        Dim mylocalname As String
        Dim STATUS As Integer
        pclfile = MyDrive.Trim & pclfile
        PDF_File = MyDrive.Trim & "PDF\" & myspoolid.Trim & ".PDF"
        mylocalname = Mid(myspoolid, 1, InStr(myspoolid, "_") - 1)

        Try

            CMDLINE = ""
            CMDLINE = "C:\EDI\pcl2pdf32.exe """ & pclfile & """ """ & PDF_File & """ -R:5000"

            If Trim(Mid(mylocalname, 1, 3)) = "PIC" Then
                CMDLINE = CMDLINE & " -S -SC:0.95 -BM:10"
            End If

            If Trim(Mid(mylocalname, 1, 3)) = "INV" Or Trim(Mid(mylocalname, 1, 5)) = "M1450" Or Trim(Mid(mylocalname, 1, 3)) = "CRM" Or Trim(Mid(mylocalname, 1, 3)) = "CRE" Or Trim(Mid(mylocalname, 1, 5)) = "PTLAB" Then
                CMDLINE = CMDLINE & " -S"
            End If

            If Not Trim(Mid(mylocalname, 1, 3)) = "PIC" And Not Trim(Mid(mylocalname, 1, 3)) = "INV" And Not Trim(Mid(mylocalname, 1, 3)) = "CRM" And Not Trim(Mid(mylocalname, 1, 3)) = "CRE" And Not Trim(Mid(mylocalname, 1, 5)) = "PTLAB" Then
                CMDLINE = CMDLINE & " -S -L"
            End If

            STATUS = Shell(CMDLINE, AppWinStyle.Hide, True)

            If STATUS <> 0 Then
                Exit Sub
            End If

            MOD_SendEmail.send_email(PDF_File, email_Address, myspoolid, company_name, Email_MailHost, Email_replyto)

        Catch exp As Exception
            UpdateLogFile("sub CMDPDF error" & exp.Message)
            Throw
        End Try

    End Sub
    Public Sub UpdateLogFile(ByVal MSG As String)
        FileOpen(1, MyDrive.Trim & "DALREREL_EmailServerlog.txt", OpenMode.Append)
        PrintLine(1, MSG)
        FileClose(1)
    End Sub
End Class
