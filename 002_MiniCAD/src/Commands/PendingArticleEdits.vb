' Keeps pending edits to articles in a JSON file next to the drawing, with the extension
' ".pendingedits". The file maps each article key to a dictionary of field names and values. Each
' public call reloads the whole file, changes one entry and writes everything back. No state is
' held in memory between calls.
Imports System.IO
Imports Newtonsoft.Json

Namespace MiniCAD.Commands
    Friend Module PendingArticleEdits
        Private Function SidecarPath(drawingFileName As String) As String
            If String.IsNullOrWhiteSpace(drawingFileName) Then Return ""
            Return Path.ChangeExtension(drawingFileName, ".pendingedits")
        End Function

        Private Function LoadAll(drawingFileName As String) As Dictionary(Of String, Dictionary(Of String, String))
            ' Outer keys are compared case-insensitively; the inner dictionaries are used as they
            ' come from the deserializer.
            Dim result As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
            Dim filePath = SidecarPath(drawingFileName)
            If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then Return result
            Dim json = File.ReadAllText(filePath)
            ' Entries are copied into the case-insensitive result; keys that differ only by case
            ' collapse, and the later one wins.
            Dim loaded = JsonConvert.DeserializeObject(Of Dictionary(Of String, Dictionary(Of String, String)))(json)
            If loaded IsNot Nothing Then
                For Each kv In loaded
                    result(kv.Key) = kv.Value
                Next
            End If
            Return result
        End Function

        Private Sub SaveAll(drawingFileName As String, data As Dictionary(Of String, Dictionary(Of String, String)))
            Dim filePath = SidecarPath(drawingFileName)
            If String.IsNullOrEmpty(filePath) Then Return
            ' Write and delete errors are passed on to the caller.
            ' When the last edit is removed, the file is deleted rather than left holding an
            ' empty object.
            If data.Count = 0 Then
                If File.Exists(filePath) Then File.Delete(filePath)
                Return
            End If
            Dim json = JsonConvert.SerializeObject(data, Formatting.Indented)
            File.WriteAllText(filePath, json)
        End Sub

        Public Sub SetOrUpdate(drawingFileName As String, articleKey As String, values As Dictionary(Of String, String))
            If String.IsNullOrWhiteSpace(articleKey) Then Return
            Dim data = LoadAll(drawingFileName)
            ' The key is trimmed, so " A1 " and "a1" hit the same entry; the whole value
            ' dictionary is replaced, not merged.
            data(articleKey.Trim()) = values
            SaveAll(drawingFileName, data)
        End Sub

        Public Function TryGet(drawingFileName As String, articleKey As String, ByRef values As Dictionary(Of String, String)) As Boolean
            If String.IsNullOrWhiteSpace(articleKey) Then Return False
            ' Uses the same trimmed, case-insensitive key as SetOrUpdate, and reads the file on
            ' every call.
            Return LoadAll(drawingFileName).TryGetValue(articleKey.Trim(), values)
        End Function

        Public Sub Remove(drawingFileName As String, articleKey As String)
            If String.IsNullOrWhiteSpace(articleKey) Then Return
            Dim data = LoadAll(drawingFileName)
            ' Writes only when an entry was actually removed, so an unknown key leaves the file
            ' untouched.
            If data.Remove(articleKey.Trim()) Then SaveAll(drawingFileName, data)
        End Sub
    End Module
End Namespace
