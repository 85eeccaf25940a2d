Imports System.Globalization
Imports System.Resources
Imports System.Text.RegularExpressions
Imports MiniCAD.Localization

Public Class StringsTests

    ''' <summary>Every Loc.T("key", args...) call in the program's sources, with its number of arguments.</summary>
    Private Shared Function KeysUsedByTheCode() As Dictionary(Of String, Integer)
        Dim keys As New Dictionary(Of String, Integer)
        Dim src = Path.Combine(Ui.RepoRoot(), "002_MiniCAD", "src")
        For Each file In Directory.GetFiles(src, "*.vb", SearchOption.AllDirectories)
            Dim s = IO.File.ReadAllText(file)
            For Each m As Match In Regex.Matches(s, "\bLoc\.T\(\s*""([A-Za-z0-9_]*)""")
                Dim depth = 1, args = 0, inString = False, i = m.Index + m.Length
                While i < s.Length AndAlso depth > 0
                    Dim c = s(i)
                    If inString Then
                        If c = """"c Then inString = False
                    ElseIf c = """"c Then
                        inString = True
                    ElseIf c = "("c OrElse c = "{"c Then
                        depth += 1
                    ElseIf c = ")"c OrElse c = "}"c Then
                        depth -= 1
                    ElseIf c = ","c AndAlso depth = 1 Then
                        args += 1
                    End If
                    i += 1
                End While
                keys(m.Groups(1).Value) = args
            Next
        Next
        Return keys
    End Function

    <Fact>
    Public Sub Every_key_the_code_uses_has_a_text_in_each_language_with_its_placeholders()
        Dim keys = KeysUsedByTheCode()
        Assert.True(keys.Count > 1000)
        Dim rm As New ResourceManager("MiniCAD.Strings", GetType(Loc).Assembly)
        Dim problems As New List(Of String)
        For Each culture In {CultureInfo.InvariantCulture, New CultureInfo("en"), New CultureInfo("de"), New CultureInfo("es")}
            Dim texts = rm.GetResourceSet(culture, True, False)
            Assert.NotNull(texts)
            For Each kv In keys
                Dim text = texts.GetString(kv.Key)
                If String.IsNullOrWhiteSpace(text) Then
                    problems.Add(culture.Name & ": " & kv.Key & " missing")
                    Continue For
                End If
                Dim used = Regex.Matches(text, "\{(\d+)(:[^}]*)?\}").Cast(Of Match)().Select(Function(p) CInt(p.Groups(1).Value)).Distinct().OrderBy(Function(n) n)
                If Not used.SequenceEqual(Enumerable.Range(0, kv.Value)) Then problems.Add(culture.Name & ": " & kv.Key & " placeholders")
            Next
        Next
        Assert.Empty(problems)
    End Sub

    <Fact>
    Public Sub The_UI_language_picks_the_texts()
        Dim previous = Threading.Thread.CurrentThread.CurrentUICulture
        Try
            Dim menus As New List(Of String)
            For Each lang In {"it", "en", "de", "es"}
                Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo(lang)
                menus.Add(Loc.T("MainForm_Menu_View"))
            Next
            Assert.Equal({"Visualizza", "View", "Ansicht", "Ver"}, menus)
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = previous
        End Try
    End Sub

    <Fact>
    Public Sub Prompts_name_the_keys_and_values_the_commands_read()
        Dim rm As New ResourceManager("MiniCAD.Strings", GetType(Loc).Assembly)
        For Each culture In {CultureInfo.InvariantCulture, New CultureInfo("en"), New CultureInfo("de"), New CultureInfo("es")}
            Dim texts = rm.GetResourceSet(culture, True, False)
            ' The wall command reads W for the thickness; the polygon command takes the typed
            ' number as the side length, has no L key and accepts 3 to 1024 sides.
            Assert.Contains(" W = ", texts.GetString("DrawWallCommand_Prompt_FirstPoint"))
            Assert.DoesNotContain("L = ", texts.GetString("DrawPolygonCommand_Prompt_Center"))
            Assert.Contains("3-1024", texts.GetString("DrawPolygonCommand_Input_SidesPrompt"))
            For Each key In {"DrawPolygonCommand_Prompt_Size", "DrawPolygonCommand_Prompt_Typed"}
                Assert.DoesNotMatch("(?i)raggio|radius|radio", texts.GetString(key))
            Next
            ' "Carica da file..." reads a text file of sections.
            Assert.Contains("|*.txt|", texts.GetString("ApplicationSettingsDialog_LoadFromFileFilter"))
        Next
    End Sub
End Class
