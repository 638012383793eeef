Imports System.ComponentModel
Imports System.ServiceProcess
Imports Xunit

Public Class InstallTests
    ' installutil installs what ProjectInstaller holds; the service manager itself is not on this machine.
    <Fact>
    Public Sub InstallerIsFoundAndInstallsTheServiceAutomaticallyAsLocalSystem()
        ' installutil only runs installer classes marked with RunInstallerAttribute set to True;
        ' if the attribute is missing, found is Nothing and the next line throws, failing the
        ' test.
        Dim found = CType(Attribute.GetCustomAttribute(GetType(Global.DrariTix.ProjectInstaller), GetType(RunInstallerAttribute)), RunInstallerAttribute)
        Assert.True(found.RunInstaller)

        Dim installer As New Global.DrariTix.ProjectInstaller()
        ' Single demands exactly one process installer and one service installer, so a missing or
        ' duplicated installer fails the test.
        Dim process = installer.Installers.OfType(Of ServiceProcessInstaller)().Single()
        Dim service = installer.Installers.OfType(Of ServiceInstaller)().Single()
        Assert.Equal(ServiceAccount.LocalSystem, process.Account)
        Assert.Equal("DALREREL Email Service", service.ServiceName)
        Assert.Equal(ServiceStartMode.Automatic, service.StartType)
    End Sub
End Class
