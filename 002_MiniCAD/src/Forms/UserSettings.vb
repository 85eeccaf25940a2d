' Keeps the editor's preferences, window placement and recent-file list in one per-user XML file.
' Load starts from the property initializers and overrides each value that the file holds and that
' parses. Save rebuilds the whole document from the current properties. The element names written
' by Save must match those read by Load, or that value silently reverts to its default. Both
' methods catch every exception, so callers never see I/O or XML errors.
Imports System.IO
Imports System.Xml
Imports System.Globalization

Namespace MiniCAD.Forms
''' <summary>User settings persisted to %APPDATA%\MiniCAD\settings.xml</summary>
Friend Class UserSettings
    ''' <summary>
    ''' Computed once when the type initializes and shared by Load and Save.
    ''' </summary>
    Private Shared ReadOnly SettingsPath As String =
        IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                        "MiniCAD", "settings.xml")

    ' ── Properties ──────────────────────────────────────────────────────────
    Public Property OsnapEnabled As Boolean = True
    ''' <summary>
    ''' Comma-separated list; Load passes this initializer value as the fallback when the element is
    ''' absent.
    ''' </summary>
    Public Property OsnapEnabledTypes As String =
        "EndPoint,MidPoint,Center,Quadrant,NodePoint,Intersection"
    Public Property SnapEnabled As Boolean = True
    Public Property GridSpacing As Double = 100.0
    Public Property LastSaveFolder As String = ""
    Public Property WallDefaultHeight As Double = 2700.0
    ''' <summary>
    ''' Kept as an ARGB integer so it round-trips through XML as a plain number.
    ''' </summary>
    Public Property HoverColorArgb As Integer = Color.Yellow.ToArgb()
    Public Property AIImageSize As String = "1536x1024"
    ' ── Window layout ───────────────────────────────────────────────────────
    Public Property HasWindowPlacement As Boolean = False
    Public Property WindowLeft As Integer = 0
    Public Property WindowTop As Integer = 0
    Public Property WindowWidth As Integer = 1280
    Public Property WindowHeight As Integer = 800
    Public Property WindowMaximized As Boolean = True
    ''' <summary>
    ''' Upper bound on RecentFiles, enforced only by AddRecentFile.
    ''' </summary>
    Private Const MaxRecentFiles As Integer = 10
    Public Property RecentFiles As New List(Of String)

    ' ── Recent file operations ───────────────────────────────────────────────
    Public Sub AddRecentFile(path As String)
        If String.IsNullOrWhiteSpace(path) Then Return
        ' Remove duplicate then re-insert at top
        RecentFiles.RemoveAll(Function(f) f.Equals(path, StringComparison.OrdinalIgnoreCase))
        RecentFiles.Insert(0, path)
        ' With 11 entries, RemoveRange(10, 1) drops the oldest entry, at the end.
        If RecentFiles.Count > MaxRecentFiles Then
            RecentFiles.RemoveRange(MaxRecentFiles, RecentFiles.Count - MaxRecentFiles)
        End If
        ' Every change rewrites the entire settings file at once.
        Save()
    End Sub

    Public Sub RemoveRecentFile(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) Then Return
        ' Saves even when nothing matched.
        RecentFiles.RemoveAll(Function(f) f.Equals(filePath, StringComparison.OrdinalIgnoreCase))
        Save()
    End Sub

    ' ── Shared static helpers ────────────────────────────────────────────────
    Public Shared Function Load() As UserSettings
        Dim s As New UserSettings()
        Try
            ' First run: the property defaults are returned unchanged.
            If Not IO.File.Exists(SettingsPath) Then Return s
            Dim doc As New XmlDocument()
            doc.Load(SettingsPath)
            Dim root = doc.DocumentElement
            s.OsnapEnabled = GetBool(root, "OsnapEnabled", True)
            s.OsnapEnabledTypes = GetString(root, "OsnapEnabledTypes", s.OsnapEnabledTypes)
            s.SnapEnabled = GetBool(root, "SnapEnabled", True)
            s.GridSpacing = GetDouble(root, "GridSpacing", 100.0)
            s.LastSaveFolder = GetString(root, "LastSaveFolder", "")
            s.WallDefaultHeight = GetDouble(root, "WallDefaultHeight", 2700.0)
            s.HoverColorArgb = GetInt(root, "HoverColorArgb", Color.Yellow.ToArgb())
            s.AIImageSize = GetString(root, "AIImageSize", "1536x1024")
            s.HasWindowPlacement = GetBool(root, "HasWindowPlacement", False)
            s.WindowLeft = GetInt(root, "WindowLeft", 0)
            s.WindowTop = GetInt(root, "WindowTop", 0)
            s.WindowWidth = GetInt(root, "WindowWidth", 1280)
            s.WindowHeight = GetInt(root, "WindowHeight", 800)
            s.WindowMaximized = GetBool(root, "WindowMaximized", True)
            ' Path is relative to the root element, and document order is kept; blank entries are
            ' skipped, and the count is not capped here.
            Dim recentNodes = root.SelectNodes("RecentFiles/File")
            If recentNodes IsNot Nothing Then
                For Each node As XmlNode In recentNodes
                    If Not String.IsNullOrWhiteSpace(node.InnerText) Then
                        s.RecentFiles.Add(node.InnerText.Trim())
                    End If
                Next
            End If
        Catch
        End Try
        ' If an exception stops parsing partway, properties already assigned keep their file
        ' values and the rest keep their defaults.
        Return s
    End Function

    Public Sub Save()
        Try
            Dim dir = IO.Path.GetDirectoryName(SettingsPath)
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            Dim doc As New XmlDocument()
            doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
            Dim root = doc.CreateElement("MiniCADSettings")
            doc.AppendChild(root)
            ' Boolean.ToString writes "True" or "False", which Boolean.TryParse in GetBool reads
            ' back.
            AppendElem(doc, root, "OsnapEnabled", OsnapEnabled.ToString())
            AppendElem(doc, root, "OsnapEnabledTypes", OsnapEnabledTypes)
            AppendElem(doc, root, "SnapEnabled", SnapEnabled.ToString())
            ' Invariant culture writes "100.5" rather than "100,5", matching the culture GetDouble
            ' parses with.
            AppendElem(doc, root, "GridSpacing", GridSpacing.ToString(CultureInfo.InvariantCulture))
            AppendElem(doc, root, "LastSaveFolder", LastSaveFolder)
            AppendElem(doc, root, "WallDefaultHeight", WallDefaultHeight.ToString(CultureInfo.InvariantCulture))
            AppendElem(doc, root, "HoverColorArgb", HoverColorArgb.ToString(CultureInfo.InvariantCulture))
            AppendElem(doc, root, "AIImageSize", AIImageSize)
            AppendElem(doc, root, "HasWindowPlacement", HasWindowPlacement.ToString())
            AppendElem(doc, root, "WindowLeft", WindowLeft.ToString(CultureInfo.InvariantCulture))
            AppendElem(doc, root, "WindowTop", WindowTop.ToString(CultureInfo.InvariantCulture))
            AppendElem(doc, root, "WindowWidth", WindowWidth.ToString(CultureInfo.InvariantCulture))
            AppendElem(doc, root, "WindowHeight", WindowHeight.ToString(CultureInfo.InvariantCulture))
            AppendElem(doc, root, "WindowMaximized", WindowMaximized.ToString())
            Dim recentRoot = doc.CreateElement("RecentFiles")
            root.AppendChild(recentRoot)
            For Each rf In RecentFiles
                AppendElem(doc, recentRoot, "File", rf)
            Next
            ' Overwrites any existing file.
            doc.Save(SettingsPath)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' InnerText escapes XML special characters, so paths containing &amp; or &lt; are stored
    ''' intact.
    ''' </summary>
    Private Shared Sub AppendElem(doc As XmlDocument, parent As XmlElement, name As String, value As String)
        Dim el = doc.CreateElement(name)
        el.InnerText = value
        parent.AppendChild(el)
    End Sub

    Private Shared Function GetBool(root As XmlElement, name As String, defaultVal As Boolean) As Boolean
        Dim n = root.SelectSingleNode(name)
        Dim result As Boolean
        ' A missing or unparsable value such as "yes" yields defaultVal.
        If n IsNot Nothing AndAlso Boolean.TryParse(n.InnerText, result) Then Return result
        Return defaultVal
    End Function

    Private Shared Function GetDouble(root As XmlElement, name As String, defaultVal As Double) As Double
        Dim n = root.SelectSingleNode(name)
        Dim result As Double
        ' NumberStyles.Any also accepts group separators, so "2,700" parses as 2700.
        If n IsNot Nothing AndAlso Double.TryParse(n.InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then Return result
        Return defaultVal
    End Function

    Private Shared Function GetInt(root As XmlElement, name As String, defaultVal As Integer) As Integer
        Dim n = root.SelectSingleNode(name)
        Dim result As Integer
        ' ARGB values with alpha above 127 are negative, and NumberStyles.Any accepts the leading
        ' sign.
        If n IsNot Nothing AndAlso Integer.TryParse(n.InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then Return result
        Return defaultVal
    End Function

    Private Shared Function GetString(root As XmlElement, name As String, defaultVal As String) As String
        Dim n = root.SelectSingleNode(name)
        ' An empty element returns an empty string rather than the default; only a missing element
        ' yields defaultVal, and the text is not trimmed.
        If n IsNot Nothing Then Return n.InnerText
        Return defaultVal
    End Function
End Class
End Namespace
