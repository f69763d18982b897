Imports System.IO
Imports GTA
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A fresh game folder and world for each test, with the scripts loaded as the runner loads them.
Public MustInherit Class Game
    Implements IDisposable

    Protected ReadOnly Output As New StringWriter()
    Private ReadOnly previousFolder As String = Environment.CurrentDirectory

    Protected Sub New()
        Host.Reset()
        Host.Output = Output
        Dim folder As String = Path.Combine(Path.GetTempPath(), "game-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "scripts"))
        Environment.CurrentDirectory = folder
    End Sub

    Protected Sub Ini(name As String, text As String)
        File.WriteAllText(Path.Combine("scripts", name), text)
    End Sub

    Protected Function IniText(name As String) As String
        Return File.ReadAllText(Path.Combine("scripts", name))
    End Function

    Protected Sub Start(script As Type)
        Host.Load(script.Assembly.Location)
    End Sub

    Protected Sub Run(ParamArray commands As String())
        For Each command As String In commands
            Runner.Execute(command)
        Next
    End Sub

    ' The [screen] lines printed so far.
    Protected Function Screens() As String()
        Return Output.ToString().Split({vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("[screen]")).ToArray()
    End Function

    ' The highlighted row of each screen: the one drawn last before the title.
    Protected Function Highlighted() As String()
        Return Screens().Select(Function(l) l.Split({" | "}, StringSplitOptions.None).Reverse().ElementAt(1)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = previousFolder
        Host.Output = Console.Out
    End Sub
End Class
