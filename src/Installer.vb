' Fills the chosen installation folder into add-in registration files and a help shortcut, then
' adds the all-users add-in folder to Visual Studio 8.0's add-in search list. On uninstall, it
' starts each of three Visual Studio automation versions in turn and deletes commands whose names
' start with a fixed prefix. Install requires the "VbdocmanPath" context parameter. The file and
' registry helpers swallow their own errors, so a missing file or key does not stop setup.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports Microsoft.Win32
Imports System.IO

''' <summary>
''' RunInstaller(True) lets installer tools such as InstallUtil find and run this class.
''' </summary>
<RunInstaller(True)> Public Class Installer
    Inherits System.Configuration.Install.Installer

    ' Required for designer support - do not modify
    ' the following method through the code editor.
    Private components As System.ComponentModel.IContainer
    Public Sub New()
        MyBase.New()
        ' This call is required by the installer designer.
        InitializeComponent()
    End Sub
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        Try
            MyBase.Install(stateSaver)
            Dim InstallationFolder As String = Context.Parameters.Item("VbdocmanPath")
            ' An absent parameter comes back as Nothing, which VB's "=" treats as equal to "", so
            ' a missing or empty value both abort the install.
            If InstallationFolder = "" Then
                Throw New InstallException("No arguments specified")
            End If
            ' One trailing "/" and then one trailing "\" are stripped, e.g. "C:\Tools\" becomes
            ' "C:\Tools", so later path joins and placeholder text get no doubled separator.
            If InstallationFolder.EndsWith("/") Then
                InstallationFolder = InstallationFolder.Substring(0, InstallationFolder.Length - 1)
            End If
            If InstallationFolder.EndsWith("\") Then
                InstallationFolder = InstallationFolder.Substring(0, InstallationFolder.Length - 1)
            End If

            Dim userAppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Dim allUsersAppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ' The placeholder is filled in both the per-user and the all-users copy of the .addin
            ' file; whichever copy is absent is skipped by replaceInFile.
            replaceInFile(Path.Combine(userAppDataPath, "Microsoft\MSEnvShared\Addins\vbdocmanNet.addin"), "%INSTALL_PATH%", InstallationFolder)
            replaceInFile(Path.Combine(allUsersAppDataPath, "Microsoft\MSEnvShared\Addins\vbdocmanNet.addin"), "%INSTALL_PATH%", InstallationFolder)
            ' The shortcut gets forward slashes, e.g. "C:\Tools" becomes "C:/Tools", to suit URL
            ' form.
            replaceInFile(Path.Combine(InstallationFolder, "VBdocman .NET Help.url"), "%INSTALL_PATH%", InstallationFolder.Replace("\", "/"))
            ' Ensures that the path to VBdocmanNET.addin is in the search path of VS2005
            ensureVS2005addInPath(getAllUsersAppDataFolderInVS2005Format())
        Catch ex As Exception
            ' A failure, such as the missing parameter above, reaches the host, which aborts the setup.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole file, replaces every occurrence and overwrites it. Any error is swallowed,
    ''' and a read failure leaves the file untouched.
    ''' </summary>
    Private Sub replaceInFile(ByVal path As String, ByVal oldStr As String, ByVal newStr As String)
        Try
            Dim sr As New StreamReader(path)
            Dim fileContent As String = sr.ReadToEnd()
            sr.Close()
            fileContent = fileContent.Replace(oldStr, newStr)

            Dim sw As New StreamWriter(path, False)
            sw.Write(fileContent)
            sw.Flush()
            sw.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Function getAllUsersAppDataFolderInVS2005Format() As String
        Dim allUsersAddInDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        allUsersAddInDirectory = Path.Combine(allUsersAddInDirectory, "Microsoft\MSEnvShared\Addins")
        Dim allUserProfileDir As String = Environment.GetEnvironmentVariable("ALLUSERSPROFILE")
        ' X:\ProgramData\Microsoft\MSEnvShared\Addins -> \Microsoft\MSEnvShared\Addins
        allUsersAddInDirectory = allUsersAddInDirectory.Substring(allUserProfileDir.Length)
        ' Joining the variable name to the remaining tail gives
        ' "%ALLUSERSPROFILE%\Microsoft\MSEnvShared\Addins", which does not store this machine's
        ' drive or profile root.
        allUsersAddInDirectory = "%ALLUSERSPROFILE%" & allUsersAddInDirectory

        Return allUsersAddInDirectory
    End Function

    Private Sub ensureVS2005addInPath(ByVal path As String)
        Try
            Dim regSoftware As RegistryKey = Registry.LocalMachine.OpenSubKey("Software")
            ' The key is opened writable. If it does not exist, regAddins is Nothing, and the
            ' resulting exception is swallowed, so nothing is registered.
            Dim regAddins As RegistryKey = regSoftware.OpenSubKey("Microsoft\VisualStudio\8.0\AutomationOptions\LookInFolders", True)
            regSoftware.Close()

            If path.EndsWith("\") Then
                path = path.Substring(0, path.Length - 1)
            End If

            Dim valueNames() As String = regAddins.GetValueNames()
            ' Value names are the registered folders. A trailing backslash is ignored on both
            ' sides so "X\" and "X" match, and an existing match leaves the registry unchanged.
            For Each valueName As String In valueNames
                If valueName.EndsWith("\") Then
                    valueName = valueName.Substring(0, valueName.Length - 1)
                End If
                If valueName = path Then
                    regAddins.Close()
                    Return
                End If
            Next

            ' The folder is stored as a value name with empty data.
            regAddins.SetValue(path, "")
            regAddins.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        Dim dteObject As Object = Nothing
        Try
            Try
                ' Each version is tried independently. CreateObject starts that version through
                ' COM, and if the version is not installed, control passes to the catch. Setting
                ' UserControl to False lets Quit close the instance.
                dteObject = CreateObject("VisualStudio.DTE.8.0")
                removeVBdocmanCommands(dteObject)
                dteObject.UserControl = False
                dteObject.Quit()
            Catch dteEx As System.Exception
                Try
                    ' Tries to close whatever dteObject holds; errors from this are ignored.
                    dteObject.Quit()
                Catch quitEx As Exception
                End Try
            End Try
            Try
                dteObject = CreateObject("VisualStudio.DTE.7.1")
                removeVBdocmanCommands(dteObject)
                dteObject.UserControl = False
                dteObject.Quit()
            Catch dteEx As System.Exception
                Try
                    dteObject.Quit()
                Catch quitEx As Exception
                End Try
            End Try
            Try
                dteObject = CreateObject("VisualStudio.DTE.7")
                removeVBdocmanCommands(dteObject)
                dteObject.UserControl = False
                dteObject.Quit()
            Catch dteEx As System.Exception
                Try
                    dteObject.Quit()
                Catch quitEx As Exception
                End Try
            End Try

        Catch ex As Exception

        End Try
        ' Base uninstall runs whatever the outcome of the cleanup above.
        MyBase.Uninstall(savedState)
    End Sub

    Private Sub removeVBdocmanCommands(ByVal dteObject As Object)
        Try
            Dim command As Object
            ' Names are copied first so commands are deleted only after enumeration of
            ' dteObject.Commands has finished.
            Dim commandNames As New Collection
            For Each command In dteObject.Commands
                commandNames.Add(command.Name)
            Next

            Dim commandName As String
            For Each commandName In commandNames
                ' Each deletion is guarded separately, so one failure does not stop the rest.
                Try
                    If commandName.StartsWith("VBdocmanNET.Connect.") Then
                        removeCommand(commandName, dteObject)
                    End If
                Catch exc As Exception
                End Try
            Next
        Catch exc As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Looks up the command by name and deletes it; both the lookup and the delete ignore failures.
    ''' </summary>
    Private Sub removeCommand(ByVal name As String, ByVal dteObject As Object)
        Dim command As Object = Nothing
        Try
            command = dteObject.Commands.Item(name, -1)
        Catch exc As Exception
            '   Just no such command exists
        End Try
        If Not command Is Nothing Then
            Try
                command.Delete()
            Catch exc As Exception
                '   Not important
            End Try
        End If
    End Sub

End Class
