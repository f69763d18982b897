Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Each test gets a new temporary folder with an empty scripts subfolder from Game, so App.ini is
''' absent unless Ini writes it first.
''' </summary>
Public Class CustomIniFileTests
    Inherits Game

    <Fact>
    Public Sub MissingSettingsGetTheirDefaultsWrittenBack()
        Start(GetType(Example))
        Assert.Contains("[subtitle] Menu key F5, width 0.2, chosen 0", Output.ToString())
        ' LoopList's default 1 is written as 1. Width's 0.2 is written with a point.
        Assert.Equal("[Example]|MenuKey=F5|Title=Example menu|Count=0|Width=0.2|LoopList=1", String.Join("|", File.ReadAllLines("scripts/App.ini")))
    End Sub

    <Theory>
    <InlineData("0.3", "en-US")>
    <InlineData("0,3", "en-US")>
    <InlineData("0.3", "de-DE")>
    Public Sub PresentSettingsAreReadWhateverTheirCaseOrDecimalSeparator(width As String, culture As String)
        Dim previous = Threading.Thread.CurrentThread.CurrentCulture
        ' Width must parse as 0.3 whether it uses a point or a comma, under both an English and a
        ' German culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
        ' The section and key names differ in case from the ones Example reads. LoopList is
        ' absent, so it takes its default.
        Ini("App.ini", "[example]" & vbLf & "menukey=F6" & vbLf & "TITLE=Mine" & vbLf & "Count=4" & vbLf & "Width=" & width & vbLf)
        Start(GetType(Example))
        Run("key F6", "tick")
        ' 0.3 is concatenated under the current culture, as Example's subtitle is, so the expected
        ' text uses the same decimal separator.
        Assert.Contains("[subtitle] Menu key F6, width " & 0.3 & ", chosen 4", Output.ToString())
        Assert.Equal("[screen] Item one | Loop: True | Close | [Chosen: 4] | [Mine]", Screens().Single())
        Threading.Thread.CurrentThread.CurrentCulture = previous
    End Sub

    <Fact>
    Public Sub ValuesThatDoNotParseGiveTheDefaultAndStayAsTheyAre()
        ' Each value fails to parse for its type: a lowercase key name, an integer with a
        ' fraction, a double with two points.
        Dim text As String = "[S]" & vbLf & "Key=f5" & vbLf & "Int=1.5" & vbLf & "Double=1.2.3" & vbLf
        Ini("Own.ini", text)
        Dim file As New CustomIniFile(".\Scripts\Own.ini")
        Assert.Equal(Keys.F7, file.settingsGetKey("Key", "S", Keys.F7))
        Assert.Equal(3, file.settingsGetInt32("Int", "S", 3))
        Assert.Equal(0.5, file.settingsGetDouble("Double", "S", 0.5))
        ' A present but unparsable value is not overwritten with the default.
        Assert.Equal(text, IniText("Own.ini"))
    End Sub

    <Fact>
    Public Sub ReadMatchesNamesWithoutCaseAndGivesTheDefaultOutsideTheSection()
        Ini("Own.ini", "[Main]" & vbLf & "Speed = 5" & vbLf & "[Other]" & vbLf & "Size=6" & vbLf)
        ' The path differs in case from the file written by Ini.
        Dim file As New CustomIniFile(".\scripts\own.INI")
        ' Spaces around the equals sign are dropped. Key and section match without regard to case.
        Assert.Equal("5", file.ReadINI("SPEED", "main", "d"))
        Assert.Equal("d", file.ReadINI("Speed", "Missing", "d"))
        ' Size exists only under [Other], so a read from Main gives the default.
        Assert.Equal("d", file.ReadINI("Size", "Main", "d"))
    End Sub

    <Fact>
    Public Sub LongValuesAreCutToTheBufferLessOne()
        Ini("Own.ini", "[S]" & vbLf & "Long=" & New String("x"c, 600) & vbLf)
        ' Only 499 of the 600 characters come back, one less than a 500-character buffer.
        Assert.Equal(New String("x"c, 499), New CustomIniFile(".\Scripts\Own.ini").ReadINI("Long", "S", ""))
    End Sub

    <Fact>
    Public Sub WrittenValuesAreReadBackByANewInstanceWithOtherLinesKept()
        Ini("Own.ini", "; note" & vbLf & "[S]" & vbLf & "Old=1" & vbLf & "Keep=k" & vbLf)
        Dim file As New CustomIniFile(".\Scripts\Own.ini")
        ' The lowercase section name updates the existing [S]. The next write creates section
        ' [New].
        file.WriteINI("Old", "s", "2")
        file.WriteINI("Name", "New", "n")
        file.WriteINIBool("On", "S", True)
        file.WriteINIBool("Off", "S", False)
        Dim again As New CustomIniFile(".\Scripts\Own.ini")
        Assert.Equal({"2", "n", "1", "0", "k"}, {again.ReadINI("Old", "S", ""), again.ReadINI("Name", "New", ""), again.ReadINI("On", "S", ""), again.ReadINI("Off", "S", ""), again.ReadINI("Keep", "S", "")})
        ' The comment line before the first section survives the writes.
        Assert.StartsWith("; note", IniText("Own.ini"))
    End Sub

    <Fact>
    Public Sub TheConstructorCreatesAMissingFileAndThrowsWhenItCannot()
        Dim created As New CustomIniFile(".\Scripts\New.ini")
        Assert.True(File.Exists("scripts/New.ini"))
        ' A folder that does not exist makes the constructor throw instead of creating the file.
        Assert.ThrowsAny(Of Exception)(Function() New CustomIniFile(".\NoFolder\New.ini"))
    End Sub
End Class
