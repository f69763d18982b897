Imports System.IO
Imports System.Reflection
Imports GTA
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A fresh game folder holding the shipped IronmanV files and a fresh world for each test, with
' IronmanV loaded as the runner loads it.
Public MustInherit Class Game
    Implements IDisposable

    Protected ReadOnly Output As New StringWriter()
    Private ReadOnly previousFolder As String = Environment.CurrentDirectory

    Protected Sub New()
        Dim shipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "shipped")
        Dim folder As String = Path.Combine(Path.GetTempPath(), "game-" & Guid.NewGuid().ToString("N"))
        For Each f In Directory.GetFiles(shipped, "*", SearchOption.AllDirectories)
            Dim target As String = Path.Combine(folder, "scripts", f.Substring(shipped.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        Environment.CurrentDirectory = folder
        Start()
    End Sub

    ' Loads IronmanV into a new world, as a restart of the game does; the files stay.
    Protected Sub Start()
        Host.Reset()
        Host.Output = Output
        Host.Load(GetType(IronmanV).Assembly.Location)
        Run("tick")
    End Sub

    Protected Sub Run(ParamArray commands As String())
        For Each c As String In commands
            Runner.Execute(c)
        Next
    End Sub

    ' The player's suit object, as the script holds it.
    Protected Function Suit() As Object
        Return GetType(IronmanV).GetField("armorEquipped", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Host.Scripts(0))
    End Function

    ' Wears a suit by its hotkey with Ctrl, once TMenu's key pause is over.
    Protected Sub Wear(hotkey As String)
        Run("sleep 550", "down LControlKey", "key " & hotkey, "up LControlKey", "tick")
    End Sub

    Protected Function Ini(name As String) As String
        Return File.ReadAllText(Path.Combine("scripts", name))
    End Function

    ' Asks for the menu through the shared menu ini, as another script does, and waits for it.
    Protected Sub OpenMenu()
        File.WriteAllText(Path.Combine("scripts", "App.ini"), "[display]" & vbLf & "menu=IronmanV" & vbLf)
        Run("sleep 1050", "tick", "sleep 550")
    End Sub

    Protected Function Screens() As String()
        Return Output.ToString().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("[screen] ") AndAlso l.Contains(" | ")).ToArray()
    End Function

    Protected Function LastScreen() As String
        Run("tick")
        Return Screens().Last()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = previousFolder
        Host.Output = Console.Out
    End Sub
End Class
