Imports System.Globalization
Imports System.Resources
Imports System.Text.RegularExpressions
Imports MiniCAD.Localization

Public Class StringsTests

    ''' <summary>Every Loc.T("key", args...) call in the program's sources, with its number of arguments.</summary>
    Private Shared Function KeysUsedByTheCode() As Dictionary(Of String, Integer)
        ' Maps each key to the number of arguments passed after it. A key used several times keeps
        ' the count of its last match.
        Dim keys As New Dictionary(Of String, Integer)
        Dim src = Path.Combine(Ui.RepoRoot(), "002_MiniCAD", "src")
        For Each file In Directory.GetFiles(src, "*.vb", SearchOption.AllDirectories)
            Dim s = IO.File.ReadAllText(file)
            ' Only calls whose first argument is a literal key string match. A key built at run
            ' time is not checked.
            For Each m As Match In Regex.Matches(s, "\bLoc\.T\(\s*""([A-Za-z0-9_]*)""")
                ' The scan starts just after the key's closing quote, at depth 1 inside the call's
                ' own parenthesis, and stops when that parenthesis closes.
                Dim depth = 1, args = 0, inString = False, i = m.Index + m.Length
                While i < s.Length AndAlso depth > 0
                    Dim c = s(i)
                    If inString Then
                        ' A doubled quote inside a string switches the flag off and back on, so
                        ' the string stays open.
                        If c = """"c Then inString = False
                    ElseIf c = """"c Then
                        inString = True
                    ElseIf c = "("c OrElse c = "{"c Then
                        depth += 1
                    ElseIf c = ")"c OrElse c = "}"c Then
                        depth -= 1
                    ElseIf c = ","c AndAlso depth = 1 Then
                        ' Only top-level commas count. For example, Loc.T("K", a, f(b, c)) gives
                        ' 2.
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
            ' With parent lookup off, each culture's own set must hold every key. The invariant
            ' culture is the neutral file.
            Dim texts = rm.GetResourceSet(culture, True, False)
            Assert.NotNull(texts)
            For Each kv In keys
                Dim text = texts.GetString(kv.Key)
                If String.IsNullOrWhiteSpace(text) Then
                    problems.Add(culture.Name & ": " & kv.Key & " missing")
                    Continue For
                End If
                ' Collects the distinct placeholder indexes, sorted, and they must be exactly 0 to
                ' n-1. For two arguments, {0} and {1:N2} pass, while {1} alone fails.
                Dim used = Regex.Matches(text, "\{(\d+)(:[^}]*)?\}").Cast(Of Match)().Select(Function(p) CInt(p.Groups(1).Value)).Distinct().OrderBy(Function(n) n)
                If Not used.SequenceEqual(Enumerable.Range(0, kv.Value)) Then problems.Add(culture.Name & ": " & kv.Key & " placeholders")
            Next
        Next
        Assert.Empty(problems)
    End Sub
End Class
