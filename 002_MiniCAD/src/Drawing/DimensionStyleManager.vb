' Stores dimension drawing settings as plain property bags and keeps one current style plus a list
' of named presets in shared module state. Every public member except Persist first runs a
' one-time lazy load from an XML settings file under the user's application-data folder. If that
' file is missing, it falls back to a file beside the executable and copies found presets into the
' per-user file. Saving rewrites only the DimStyles section and keeps the rest of the settings
' file. Load and save errors are swallowed, so failures leave defaults or the previous file in
' place.
Namespace MiniCAD.Drawing
Public Class DimensionStyle
    Public Property Name As String = "Standard"
    Public Property DimType As DimensionType = DimensionType.Allineata
    Public Property FontFamily As String = "Arial"
    Public Property FontBold As Boolean = False
    Public Property FontItalic As Boolean = False
    ''' <summary>
    ''' Colours are held as ARGB integers, so they serialise as plain numbers in WriteStyle.
    ''' </summary>
    Public Property TextColorArgb As Integer = System.Drawing.Color.White.ToArgb()
    Public Property LineColorArgb As Integer = System.Drawing.Color.White.ToArgb()
    Public Property TextHeight As Double = 2.5
    Public Property ArrowSize As Double = 2.0
    Public Property ExtLineGap As Double = 1.0
    Public Property ExtLineOvershoot As Double = 1.5
    Public Property Layer As String = "Quote"

    ''' <summary>
    ''' Copies each property by value; every member is a string, enum, number or boolean, so the
    ''' copy shares nothing mutable. A new property has to be added here and in ReadStyle and
    ''' WriteStyle.
    ''' </summary>
    Public Function Clone() As DimensionStyle
        Return New DimensionStyle() With {
            .Name = Me.Name,
            .DimType = Me.DimType,
            .FontFamily = Me.FontFamily,
            .FontBold = Me.FontBold,
            .FontItalic = Me.FontItalic,
            .TextColorArgb = Me.TextColorArgb,
            .LineColorArgb = Me.LineColorArgb,
            .TextHeight = Me.TextHeight,
            .ArrowSize = Me.ArrowSize,
            .ExtLineGap = Me.ExtLineGap,
            .ExtLineOvershoot = Me.ExtLineOvershoot,
            .Layer = Me.Layer
        }
    End Function
End Class

Public Module DimensionStyleManager
    ''' <summary>
    ''' Shared module state used by every caller; there is no locking around it.
    ''' </summary>
    Private _current As New DimensionStyle()
    Private _presets As New List(Of DimensionStyle)()
    ''' <summary>
    ''' Set at the start of EnsureLoaded, so a load that throws is not retried during this run.
    ''' </summary>
    Private _loaded As Boolean = False

    Public ReadOnly Property Current As DimensionStyle
        Get
            EnsureLoaded()
            Return _current
        End Get
    End Property

    ''' <summary>
    ''' Returns the internal list itself, so later SavePreset and DeletePreset calls show through an
    ''' already-obtained reference.
    ''' </summary>
    Public ReadOnly Property Presets As IReadOnlyList(Of DimensionStyle)
        Get
            EnsureLoaded()
            Return _presets
        End Get
    End Property

    ''' <summary>
    ''' Stores a clone, so later edits to the caller's object do not change the current style.
    ''' Nothing is saved here; the new current style reaches disk only on the next Persist.
    ''' </summary>
    Public Sub ApplyCurrent(style As DimensionStyle)
        EnsureLoaded()
        _current = style.Clone()
    End Sub

    ''' <summary>
    ''' A preset with an equal name is removed and the clone is appended, so a replaced preset moves
    ''' to the end of the list. Persist also writes the current style.
    ''' </summary>
    Public Sub SavePreset(style As DimensionStyle)
        EnsureLoaded()
        Dim existing = _presets.FirstOrDefault(Function(p) p.Name = style.Name)
        If existing IsNot Nothing Then _presets.Remove(existing)
        _presets.Add(style.Clone())
        Persist()
    End Sub

    ''' <summary>
    ''' Writes to disk only when a matching preset was actually removed.
    ''' </summary>
    Public Sub DeletePreset(name As String)
        EnsureLoaded()
        Dim existing = _presets.FirstOrDefault(Function(p) p.Name = name)
        If existing IsNot Nothing Then
            _presets.Remove(existing)
            Persist()
        End If
    End Sub

    ''' <summary>
    ''' Adds to _presets without clearing it, which relies on EnsureLoaded calling it once. The
    ''' current style is replaced only when a Current node exists.
    ''' </summary>
    Private Sub LoadFrom(xdoc As Xml.XmlDocument)
        Dim curNode = xdoc.SelectSingleNode("/MiniCADSettings/DimStyles/Current")
        If curNode IsNot Nothing Then _current = ReadStyle(curNode)
        Dim presetNodes = xdoc.SelectNodes("/MiniCADSettings/DimStyles/Preset")
        If presetNodes IsNot Nothing Then
            For Each pNode As Xml.XmlNode In presetNodes
                _presets.Add(ReadStyle(pNode))
            Next
        End If
    End Sub

    Private Sub EnsureLoaded()
        If _loaded Then Return
        _loaded = True
        ' The per-user file wins; the legacy file is read only when it is absent. Legacy presets
        ' are copied forward through Persist, but a legacy file with no presets is not copied, so
        ' it is read again on the next run. Any exception, such as malformed XML, is swallowed,
        ' and whatever LoadFrom had already set stays in place.
        Try
            Dim primaryPath As String = SettingsPath()
            If IO.File.Exists(primaryPath) Then
                Dim xdoc As New Xml.XmlDocument()
                xdoc.Load(primaryPath)
                LoadFrom(xdoc)
                Return
            End If
            Dim legacyPath As String = LegacySettingsPath()
            If IO.File.Exists(legacyPath) Then
                Dim xdoc As New Xml.XmlDocument()
                xdoc.Load(legacyPath)
                LoadFrom(xdoc)
                If _presets.Count > 0 Then Persist()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Does not call EnsureLoaded. If it runs before any other member, it writes the default
    ''' current style and an empty preset list over the stored ones.
    ''' </summary>
    Public Sub Persist()
        Try
            Dim filePath As String = SettingsPath()
            Dim dirPath As String = IO.Path.GetDirectoryName(filePath)
            If Not IO.Directory.Exists(dirPath) Then IO.Directory.CreateDirectory(dirPath)
            Dim xdoc As New Xml.XmlDocument()
            ' The existing file is loaded so sections other than DimStyles survive. If it cannot
            ' be parsed, Load throws, and the catch below skips the save.
            If IO.File.Exists(filePath) Then
                xdoc.Load(filePath)
            Else
                xdoc.AppendChild(xdoc.CreateElement("MiniCADSettings"))
            End If
            Dim root As Xml.XmlElement = xdoc.DocumentElement
            ' Drops the old DimStyles element completely, so removed presets do not linger. The
            ' new element holds Current first, then the presets in list order.
            Dim existing As Xml.XmlNode = xdoc.SelectSingleNode("/MiniCADSettings/DimStyles")
            If existing IsNot Nothing Then
                root.RemoveChild(existing)
            End If
            Dim dimStylesNode As Xml.XmlElement = xdoc.CreateElement("DimStyles")
            root.AppendChild(dimStylesNode)
            ' current
            Dim curNode As Xml.XmlElement = xdoc.CreateElement("Current")
            WriteStyle(xdoc, curNode, _current)
            dimStylesNode.AppendChild(curNode)
            ' presets
            For Each p In _presets
                Dim pNode As Xml.XmlElement = xdoc.CreateElement("Preset")
                WriteStyle(xdoc, pNode, p)
                dimStylesNode.AppendChild(pNode)
            Next
            xdoc.Save(filePath)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Starts from a default style, and any missing or unparsable element keeps its default.
    ''' Doubles are read with the invariant culture to match WriteStyle.
    ''' </summary>
    Private Function ReadStyle(n As Xml.XmlNode) As DimensionStyle
        Dim s As New DimensionStyle()
        Dim child As Xml.XmlNode
        child = n.SelectSingleNode("Name") : If child IsNot Nothing Then s.Name = child.InnerText
        child = n.SelectSingleNode("DimType")
        If child IsNot Nothing Then
            Dim parsed As DimensionType
            ' Enum.TryParse is case-sensitive here and also accepts numeric strings.
            If System.Enum.TryParse(child.InnerText, parsed) Then s.DimType = parsed
        End If
        child = n.SelectSingleNode("FontFamily") : If child IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(child.InnerText) Then s.FontFamily = child.InnerText
        ' The property is passed ByRef, so Visual Basic copies the TryParse result back even when
        ' parsing fails; text such as "yes" therefore sets the property to False.
        child = n.SelectSingleNode("FontBold") : If child IsNot Nothing Then Boolean.TryParse(child.InnerText, s.FontBold)
        child = n.SelectSingleNode("FontItalic") : If child IsNot Nothing Then Boolean.TryParse(child.InnerText, s.FontItalic)
        child = n.SelectSingleNode("TextColorArgb")
        If child IsNot Nothing Then
            Dim v As Integer : If Integer.TryParse(child.InnerText, v) Then s.TextColorArgb = v
        End If
        child = n.SelectSingleNode("LineColorArgb")
        If child IsNot Nothing Then
            Dim v As Integer : If Integer.TryParse(child.InnerText, v) Then s.LineColorArgb = v
        End If
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim d As Double
        child = n.SelectSingleNode("TextHeight")
        ' Only positive heights and arrow sizes are accepted: "0" or "-1" keeps 2.5 and 2.0. The
        ' extension-line gap and overshoot below take any parsed value, including zero or negative
        ' ones.
        If child IsNot Nothing AndAlso Double.TryParse(child.InnerText, System.Globalization.NumberStyles.Float, ci, d) Then If d > 0 Then s.TextHeight = d
        child = n.SelectSingleNode("ArrowSize")
        If child IsNot Nothing AndAlso Double.TryParse(child.InnerText, System.Globalization.NumberStyles.Float, ci, d) Then If d > 0 Then s.ArrowSize = d
        child = n.SelectSingleNode("ExtLineGap")
        If child IsNot Nothing AndAlso Double.TryParse(child.InnerText, System.Globalization.NumberStyles.Float, ci, d) Then s.ExtLineGap = d
        child = n.SelectSingleNode("ExtLineOvershoot")
        If child IsNot Nothing AndAlso Double.TryParse(child.InnerText, System.Globalization.NumberStyles.Float, ci, d) Then s.ExtLineOvershoot = d
        child = n.SelectSingleNode("Layer") : If child IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(child.InnerText) Then s.Layer = child.InnerText
        Return s
    End Function

    ''' <summary>
    ''' Doubles use the invariant culture, so 2.5 is written as "2.5" and not "2,5" on comma-decimal
    ''' locales, which keeps files readable by ReadStyle anywhere.
    ''' </summary>
    Private Sub WriteStyle(xdoc As Xml.XmlDocument, parent As Xml.XmlElement, s As DimensionStyle)
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        AppendText(xdoc, parent, "Name", s.Name)
        AppendText(xdoc, parent, "DimType", s.DimType.ToString())
        AppendText(xdoc, parent, "FontFamily", s.FontFamily)
        AppendText(xdoc, parent, "FontBold", s.FontBold.ToString())
        AppendText(xdoc, parent, "FontItalic", s.FontItalic.ToString())
        AppendText(xdoc, parent, "TextColorArgb", s.TextColorArgb.ToString())
        AppendText(xdoc, parent, "LineColorArgb", s.LineColorArgb.ToString())
        AppendText(xdoc, parent, "TextHeight", s.TextHeight.ToString(ci))
        AppendText(xdoc, parent, "ArrowSize", s.ArrowSize.ToString(ci))
        AppendText(xdoc, parent, "ExtLineGap", s.ExtLineGap.ToString(ci))
        AppendText(xdoc, parent, "ExtLineOvershoot", s.ExtLineOvershoot.ToString(ci))
        AppendText(xdoc, parent, "Layer", s.Layer)
    End Sub

    Private Sub AppendText(xdoc As Xml.XmlDocument, parent As Xml.XmlElement, tag As String, value As String)
        Dim el As Xml.XmlElement = xdoc.CreateElement(tag)
        ' Setting InnerText escapes XML special characters, so names containing < or & round-trip.
        el.InnerText = value
        parent.AppendChild(el)
    End Sub

    ''' <summary>
    ''' Per-user file: &lt;ApplicationData&gt;\MiniCAD\dimstyles.xml.
    ''' </summary>
    Private Function SettingsPath() As String
        Return IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "MiniCAD", "dimstyles.xml")
    End Function

    ''' <summary>
    ''' Read only as a fallback in EnsureLoaded; nothing here writes to this file.
    ''' </summary>
    Private Function LegacySettingsPath() As String
        Return IO.Path.Combine(
            IO.Path.GetDirectoryName(Application.ExecutablePath),
            "MiniCAD.settings.xml")
    End Function
End Module
End Namespace
