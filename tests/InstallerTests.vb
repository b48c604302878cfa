''' <summary>
''' Imitates installutil: reflection picks the single type in ProjectInstaller's assembly marked
''' RunInstaller(True) (Single throws if there are none or several), creates it, and runs Install,
''' Commit and Uninstall in that order with one shared state Hashtable, then checks the service name
''' and LocalSystem account of its single service installers.
''' </summary>
Public Class InstallerTests
    ''' <summary>As installutil does, finds the RunInstaller(True) class in the exe, installs and uninstalls it.</summary>
    <Fact>
    Public Sub InstallsAndUninstallsTheServiceAsInstallUtilDoes()
        Dim found As Installer = GetType(ProjectInstaller).Assembly.GetTypes().
            Where(Function(t) t.GetCustomAttributes(GetType(RunInstallerAttribute), False).Cast(Of RunInstallerAttribute)().Any(Function(a) a.RunInstaller)).
            Select(Function(t) CType(Activator.CreateInstance(t), Installer)).Single()
        found.Context = New InstallContext()
        Dim state As New Hashtable
        found.Install(state)
        found.Commit(state)
        found.Uninstall(state)
        Assert.Equal("obreNor Customer Export Service", found.Installers.OfType(Of ServiceInstaller)().Single().ServiceName)
        Assert.Equal(ServiceAccount.LocalSystem, found.Installers.OfType(Of ServiceProcessInstaller)().Single().Account)
    End Sub
End Class
