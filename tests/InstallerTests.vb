' Runs with MONO_IOMAP=all, as the README's test command sets it.
Public Class InstallerTests
    Private Shared ReadOnly temp As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private Shared ReadOnly userAddin As String = Path.Combine(temp, "config/Microsoft/MSEnvShared/Addins/vbdocmanNet.addin")
    ''' <summary>
    ''' Because ALLUSERSPROFILE is set to /usr/share, this copy lies outside the temp folder, which
    ''' is why the test's Finally deletes it.
    ''' </summary>
    Private Shared ReadOnly allUsersAddin As String = "/usr/share/Microsoft/MSEnvShared/Addins/vbdocmanNet.addin"
    Private Shared ReadOnly helpUrl As String = Path.Combine(temp, "Tools/VBdocman .NET Help.url")
    Private Const lookInFolders As String = "Software\Microsoft\VisualStudio\8.0\AutomationOptions\LookInFolders"

    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(temp, "config"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(temp, "registry"))
        Environment.SetEnvironmentVariable("ALLUSERSPROFILE", "/usr/share")
        Environment.SetEnvironmentVariable("VS_COMMANDS_DIR", temp)
        Directory.CreateDirectory(temp)
    End Sub

    ' Does the host's part as the example does: a Context whose Parameters hold the arguments.
    Private Shared Function NewInstaller(ByVal ParamArray parameters As String()) As VBdocmanNET.CustomInstaller.Installer
        Dim installer As New VBdocmanNET.CustomInstaller.Installer()
        installer.Context = New Configuration.Install.InstallContext()
        ' Arguments alternate name then value, so ("VbdocmanPath", "x\") sets one Context
        ' parameter, the way InstallUtil's /Name=Value does.
        For i As Integer = 0 To parameters.Length - 1 Step 2
            installer.Context.Parameters(parameters(i)) = parameters(i + 1)
        Next
        Return installer
    End Function

    Private Shared Function LookInFolderNames() As String()
        Return Registry.LocalMachine.OpenSubKey(lookInFolders).GetValueNames()
    End Function

    <Fact>
    Public Sub InstallWritesTheFolderIntoEachFileAndRegistersTheAddinFolderOnce()
        Try
            For Each file As String In {userAddin, allUsersAddin, helpUrl}
                Directory.CreateDirectory(Path.GetDirectoryName(file))
                IO.File.WriteAllText(file, "%INSTALL_PATH%\addin.dll")
            Next
            Registry.LocalMachine.CreateSubKey(lookInFolders).SetValue("%VSMYDOCUMENTS%\Addins", "")
            ' Without VbdocmanPath the install must throw and leave the .addin text and the single
            ' registry value as they were.
            Assert.Throws(Of Configuration.Install.InstallException)(Sub() NewInstaller().Install(New Hashtable()))
            Assert.Equal("%INSTALL_PATH%\addin.dll", IO.File.ReadAllText(userAddin))
            Assert.Single(LookInFolderNames())

            Dim folder As String = temp & "\Tools"
            ' Installing twice checks that the second run adds no duplicate LookInFolders entry,
            ' as the two-name assertion below requires.
            For run As Integer = 1 To 2
                NewInstaller("VbdocmanPath", folder & "\").Install(New Hashtable())
            Next
            Assert.Equal(folder & "\addin.dll", IO.File.ReadAllText(userAddin))
            Assert.Equal(folder & "\addin.dll", IO.File.ReadAllText(allUsersAddin))
            Assert.Equal(temp & "/Tools\addin.dll", IO.File.ReadAllText(helpUrl))
            ' The existing entry stays first, and the added one keeps its environment-variable
            ' form instead of the expanded /usr/share path.
            Assert.Equal({"%VSMYDOCUMENTS%\Addins", "%ALLUSERSPROFILE%/Microsoft\MSEnvShared\Addins"}, LookInFolderNames())
        Finally
            IO.File.Delete(allUsersAddin)
        End Try
    End Sub

    <Fact>
    Public Sub UninstallDeletesOnlyTheAddinCommandsOfEachInstalledVersion()
        Dim version8 As String = Path.Combine(temp, "VisualStudio.DTE.8.0.txt")
        Dim version71 As String = Path.Combine(temp, "VisualStudio.DTE.7.1.txt")
        IO.File.WriteAllLines(version8, {"VBdocmanNET.Connect.Comment", "File.Open", "VBdocmanNET.Connect.Build"})
        ' No 7.1 or 7 command file exists yet, so creating those DTE versions throws COMException,
        ' and Uninstall must still clean 8.0.
        NewInstaller().Uninstall(Nothing)
        ' Only names starting with the add-in's prefix go; the foreign File.Open line survives in
        ' place.
        Assert.Equal({"File.Open"}, IO.File.ReadAllLines(version8))

        ' With 8.0 not installed, 7.1 is still cleaned.
        IO.File.Delete(version8)
        IO.File.WriteAllLines(version71, {"Edit.Copy", "VBdocmanNET.Connect.Comment"})
        ' Now DTE80 creation fails instead, and only the 7.1 file is expected to change.
        NewInstaller().Uninstall(Nothing)
        Assert.Equal({"Edit.Copy"}, IO.File.ReadAllLines(version71))
    End Sub
End Class
