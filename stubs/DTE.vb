' Stand-in for Visual Studio's automation object (DTE): Visual Studio can't run here and there
' is no COM, so CreateObject finds these classes by their ProgId. Only the members that
' Installer.vb calls. A version's commands are the lines of the file VS_COMMANDS_DIR/<ProgId>.txt;
' where that file is absent, the version is not installed and creating it fails.
Public MustInherit Class DTE
    Public ReadOnly Property Commands As Commands
    Public Property UserControl As Boolean

    Protected Sub New()
        Dim progId As ProgIdAttribute = Attribute.GetCustomAttribute(Me.GetType(), GetType(ProgIdAttribute))
        Commands = New Commands(Path.Combine(Environment.GetEnvironmentVariable("VS_COMMANDS_DIR"), progId.Value & ".txt"))
    End Sub

    Public Sub Quit()
    End Sub
End Class

<ProgId("VisualStudio.DTE.8.0")> Public Class DTE80
    Inherits DTE
End Class

<ProgId("VisualStudio.DTE.7.1")> Public Class DTE71
    Inherits DTE
End Class

<ProgId("VisualStudio.DTE.7")> Public Class DTE7
    Inherits DTE
End Class

Public Class Commands
    Implements IEnumerable

    Private ReadOnly file As String

    Friend Sub New(ByVal file As String)
        If Not IO.File.Exists(file) Then Throw New COMException("Not installed: " & file)
        Me.file = file
    End Sub

    Private Function Names() As List(Of String)
        Return IO.File.ReadAllLines(file).Where(Function(line) line <> "").ToList()
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Names().Select(Function(name) New Command(Me, name)).GetEnumerator()
    End Function

    Public Function Item(ByVal name As String, ByVal id As Integer) As Command
        If Not Names().Contains(name) Then Throw New ArgumentException("No such command: " & name)
        Return New Command(Me, name)
    End Function

    Friend Sub Remove(ByVal name As String)
        IO.File.WriteAllLines(file, Names().Where(Function(line) line <> name))
    End Sub
End Class

Public Class Command
    Private ReadOnly owner As Commands
    Public ReadOnly Property Name As String

    Friend Sub New(ByVal owner As Commands, ByVal name As String)
        Me.owner = owner
        Me.Name = name
    End Sub

    Public Sub Delete()
        owner.Remove(Name)
    End Sub
End Class
