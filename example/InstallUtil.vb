' Does InstallUtil's part, which no host does here: mono InstallUtil.exe [/u] [/Name=Value ...] ASSEMBLY.dll
' runs Install, or with /u Uninstall, of each public class marked <RunInstaller(True)>.
Module InstallUtil
    Sub Main(ByVal args As String())
        Dim uninstall As Boolean = args.Contains("/u")
        For Each type As Type In Reflection.Assembly.LoadFrom(args.Last()).GetExportedTypes()
            Dim runInstaller As RunInstallerAttribute = Attribute.GetCustomAttribute(type, GetType(RunInstallerAttribute))
            If runInstaller Is Nothing OrElse Not runInstaller.RunInstaller Then Continue For
            Dim installer As Installer = Activator.CreateInstance(type)
            installer.Context = New InstallContext()
            For Each arg As String In args
                Dim equals As Integer = arg.IndexOf("=")
                If arg.StartsWith("/") AndAlso equals > 1 Then installer.Context.Parameters(arg.Substring(1, equals - 1)) = arg.Substring(equals + 1)
            Next
            Console.WriteLine(If(uninstall, "Uninstall: ", "Install: ") & type.FullName)
            If uninstall Then installer.Uninstall(Nothing) Else installer.Install(New Hashtable())
        Next
    End Sub
End Module
