Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions

' Every key the program uses has a text, with the placeholders its callers pass, in each language.
Public Class LocalizationKeysTests

    Private Shared ReadOnly Languages As String() = {"it", "en", "es", "pt"}
    ' T("Key", args...) with or without the Localization. prefix (Form1 has its own T); a key
    ' composed at run time ("Lang_" & code) is not a literal key and is added further down.
    Private Shared ReadOnly TCall As New Regex("(?:\bLocalization\s*\.\s*|(?<![\w.]))T\(\s*""(\w+)""\s*[,)]")
    Private Shared ReadOnly TagSet As New Regex("\bTag\s*=\s*""(\w+)""")
    Private Shared ReadOnly NamingToken As New Regex("New FileNamingToken\(\s*""\w*""\s*,\s*""(\w+)""\s*,\s*""(\w+)""")
    Private Shared ReadOnly LangItem As New Regex("New LangItem\(\s*""(\w+)""")
    Private Shared ReadOnly Placeholder As New Regex("(?<!\{)\{(\d+)(?:,[^}:]*)?(?::[^}]*)?\}")

    <Fact>
    Public Sub EveryKeyHasATextWithMatchingPlaceholdersInEachLanguage()
        Dim used = UsedKeys()
        Assert.True(used.Count > 500, $"only {used.Count} keys found: the extraction is broken")

        Dim problems As New List(Of String)
        For Each lang In Languages
            Dim texts = ReadTexts(lang)
            For Each pair In used
                Dim text As String = Nothing
                If Not texts.TryGetValue(pair.Key, text) Then
                    problems.Add($"{lang}: missing {pair.Key}")
                    Continue For
                End If
                Dim indices = Placeholder.Matches(text).Cast(Of Match)().Select(Function(m) CInt(m.Groups(1).Value)).Distinct().OrderBy(Function(i) i)
                For Each argCount In pair.Value
                    If Not indices.SequenceEqual(Enumerable.Range(0, argCount)) Then
                        problems.Add($"{lang}: {pair.Key} is passed {argCount} value(s) but has [{String.Join(",", indices)}]")
                    End If
                Next
                If text = pair.Key OrElse text.Trim() = "" Then problems.Add($"{lang}: {pair.Key} has no real text")
            Next
        Next
        Assert.True(problems.Count = 0, String.Join(Environment.NewLine, problems))
    End Sub

    ' Key -> the numbers of values its callers pass (a Tag or a bare call passes none).
    Private Shared Function UsedKeys() As Dictionary(Of String, HashSet(Of Integer))
        Dim keys As New Dictionary(Of String, HashSet(Of Integer))
        Dim add = Sub(key As String, count As Integer)
                      If Not keys.ContainsKey(key) Then keys(key) = New HashSet(Of Integer)
                      keys(key).Add(count)
                  End Sub
        For Each file In Directory.GetFiles(Path.Combine(RepoRoot(), "src"), "*.vb", SearchOption.AllDirectories)
            If Regex.IsMatch(file, "[\\/](obj|bin)[\\/]") Then Continue For
            Dim code = StripComments(IO.File.ReadAllText(file))
            For Each m As Match In TCall.Matches(code)
                Dim count = CountArgs(code, m.Index + m.Value.IndexOf("("c) + 1) - 1
                ' String.Format(T("Key"), a, b) formats the bare template itself
                Dim format = Regex.Match(code.Substring(0, m.Index), "String\.Format\(\s*$")
                If count = 0 AndAlso format.Success Then count = CountArgs(code, format.Index + format.Length) - 1
                add(m.Groups(1).Value, count)
            Next
            For Each m As Match In TagSet.Matches(code) : add(m.Groups(1).Value, 0) : Next
            For Each m As Match In NamingToken.Matches(code) : add(m.Groups(1).Value, 0) : add(m.Groups(2).Value, 0) : Next
            For Each m As Match In LangItem.Matches(code) : add("Lang_" & m.Groups(1).Value, 0) : Next
        Next
        ' Keys composed at run time from the shortcut table (FormSettings.PopulateShortcutsList)
        For Each s In KeyboardShortcutManager.Instance.GetAllShortcuts()
            add("Shortcut_" & s.ActionId, 0) : add(s.DisplayNameKey, 0) : add("ShortcutCategory_" & s.Category, 0)
        Next
        Return keys
    End Function

    ' Number of top-level arguments of the call whose "(" ends just before start.
    Private Shared Function CountArgs(code As String, start As Integer) As Integer
        Dim depth = 0, count = 1, inString = False
        For i = start To code.Length - 1
            Dim c = code(i)
            If c = """"c Then   ' "" inside a string toggles twice
                inString = Not inString
            ElseIf inString Then
                Continue For
            ElseIf c = "("c OrElse c = "{"c Then
                depth += 1
            ElseIf c = ")"c OrElse c = "}"c Then
                If depth = 0 Then Return count
                depth -= 1
            ElseIf c = ","c AndAlso depth = 0 Then
                count += 1
            End If
        Next
        Return count
    End Function

    ' Drops a ' comment that is not inside a string (a key named in a comment is not used).
    Private Shared Function StripComments(code As String) As String
        Return Regex.Replace(code, "^((?:[^""'\r\n]|""[^""\r\n]*"")*)'.*$", "$1", RegexOptions.Multiline)
    End Function

    ' Reads the file the program loads (output Lang folder), else the one in src/Lang.
    Private Shared Function ReadTexts(lang As String) As Dictionary(Of String, String)
        Dim file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Lang", lang & ".txt")
        If Not IO.File.Exists(file) Then file = Path.Combine(RepoRoot(), "src", "Lang", lang & ".txt")
        Return IO.File.ReadAllLines(file).
            Where(Function(l) l.Trim() <> "" AndAlso Not l.TrimStart().StartsWith("#") AndAlso l.IndexOf("="c) > 0).
            ToDictionary(Function(l) l.Substring(0, l.IndexOf("="c)).Trim(), Function(l) l.Substring(l.IndexOf("="c) + 1).Replace("\n", Environment.NewLine))
    End Function
End Class
