' Packs the user's configuration XML files, optional custom reports and an optional administrator
' settings file into a ZIP archive, and reads or restores such archives. Export writes a manifest
' first, then user files under "user/", reports under "user/CustomReports/" and the admin file
' under "admin/". ReadInfo and Import rely on exactly those entry names. Outside backup mode, XML
' files are parsed and stripped of per-machine elements, and of the API key unless requested,
' before being stored. Import copies user entries into the per-user folder and merges
' appsettings.xml and settings.xml into existing copies instead of overwriting them.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Namespace MiniCAD.Drawing

''' <summary>
'''POR-95: export/import di un pacchetto unico di configurazione condivisibile (".mkconfig",
'''uno ZIP). Contiene la configurazione utente (impostazioni, stili di quotatura, prompt
'''di rendering AI, preset delle tabelle) e, a scelta, la configurazione di
'''amministratore (MiniCAD.settings.xml), i report personalizzati e la chiave API AI.
'''Questo modulo e' autonomo (solo System.IO.Compression + XmlDocument).
'''
'''Salvo che nel backup, non si esportano le impostazioni specifiche della macchina:
'''LastSaveFolder, posizione/dimensioni/massimizzazione della finestra, file recenti,
'''l'ultima voce del Catalogo e dell'Offerta visitata.
'''In importazione "license.xml" e "demo.xml" vengono ignorati; appsettings.xml e
'''settings.xml esistenti vengono uniti a quelli del pacchetto.
''' </summary>
Public Module ConfigurationPackage

    Public Const FileExtension As String = ".mkconfig"
    Private Const CustomReportsFolder As String = "CustomReports"
    Private Const AdminFileName As String = "MiniCAD.settings.xml"
    Private Const ManifestEntry As String = "manifest.xml"
    Private Const UserPrefix As String = "user/"
    Private Const AdminPrefix As String = "admin/"

    ''' <summary>
    ''' Only appsettings.xml and settings.xml among these get sanitized on export and merged on
    ''' import; the others travel unchanged apart from being re-serialized.
    ''' </summary>
    Private ReadOnly UserFiles() As String = {"appsettings.xml", "settings.xml", "dimstyles.xml", "airenderingprompts.xml", "tabellapresets.xml"}
    ''' <summary>
    ''' Child elements of the settings.xml root that a non-backup export removes.
    ''' </summary>
    Private ReadOnly MachineSpecificSettings() As String = {"LastSaveFolder", "HasWindowPlacement", "WindowLeft", "WindowTop", "WindowWidth", "WindowHeight", "WindowMaximized", "RecentFiles"}
    ''' <summary>
    ''' Children of the UI section of appsettings.xml that a non-backup export removes.
    ''' </summary>
    Private ReadOnly MachineSpecificUi() As String = {"AsOfferteLastNodeID", "CatalogoLastNodeID"}
    ''' <summary>
    ''' Sections of appsettings.xml merged child by child on import; every other top-level section
    ''' is replaced whole.
    ''' </summary>
    Private ReadOnly MergeChildSections() As String = {"UI", "OpenAI"}

    Public ReadOnly Property UserFolder As String
        Get
            ' Recomputed on each access from the per-user roaming application data folder.
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MiniCAD")
        End Get
    End Property

    Public ReadOnly Property AdminFilePath As String
        Get
            ' The admin file lives beside the executable, where writing may be denied; Import
            ' catches exactly that case.
            Return IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), AdminFileName)
        End Get
    End Property

    Public Sub Export(zipPath As String, includeAdmin As Boolean, includeReports As Boolean, includeApiKey As Boolean, Optional forBackup As Boolean = False)
        ' ZipArchiveMode.Create opens the file as new and fails if it already exists, so an old
        ' package is removed first.
        If IO.File.Exists(zipPath) Then IO.File.Delete(zipPath)
        Using zip = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            Dim manifest As New XmlDocument()
            Dim root = manifest.CreateElement("MiniKadConfig")
            root.SetAttribute("version", "1")
            root.SetAttribute("created", Date.Now.ToString("yyyy-MM-dd HH:mm"))
            root.SetAttribute("appVersion", Application.ProductVersion)
            manifest.AppendChild(root)
            ' Written first; ReadInfo rejects any archive without this entry or with another root
            ' name.
            WriteXmlEntry(zip, ManifestEntry, manifest)

            For Each fname In UserFiles
                Dim full = IO.Path.Combine(UserFolder, fname)
                If Not IO.File.Exists(full) Then Continue For
                If forBackup Then
                    ' Backup copies bytes verbatim, keeping machine-specific values, the API key
                    ' and even files that would not parse.
                    zip.CreateEntryFromFile(full, UserPrefix & fname)
                Else
                    Dim doc As New XmlDocument()
                    Try
                        doc.Load(full)
                    Catch
                        Continue For
                    End Try
                    Select Case fname.ToLowerInvariant()
                        Case "appsettings.xml" : SanitizeAppSettings(doc, includeApiKey)
                        Case "settings.xml" : RemoveChildren(doc.DocumentElement, MachineSpecificSettings)
                    End Select
                    WriteXmlEntry(zip, UserPrefix & fname, doc)
                End If
            Next

            Dim reportsDir = IO.Path.Combine(UserFolder, CustomReportsFolder)
            If (includeReports OrElse forBackup) AndAlso IO.Directory.Exists(reportsDir) Then
                For Each f In IO.Directory.GetFiles(reportsDir, "*", SearchOption.AllDirectories)
                    Dim rel = f.Substring(reportsDir.Length).TrimStart("\"c, "/"c).Replace("\"c, "/"c)
                    zip.CreateEntryFromFile(f, "user/CustomReports/" & rel)
                Next
            End If

            ' Backup mode includes reports and the admin file regardless of the caller's flags.
            If (includeAdmin OrElse forBackup) AndAlso IO.File.Exists(AdminFilePath) Then
                zip.CreateEntryFromFile(AdminFilePath, "admin/MiniCAD.settings.xml")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Summary returned by ReadInfo so a package can be described before importing; missing
    ''' manifest attributes leave the strings empty.
    ''' </summary>
    Public Class PackageInfo
        Public Property CreatedOn As String = ""
        Public Property AppVersion As String = ""
        Public Property HasAdminConfig As Boolean
        Public Property UserFileCount As Integer
        Public Property ReportCount As Integer
    End Class

    Public Function ReadInfo(zipPath As String) As PackageInfo
        Using zip = ZipFile.OpenRead(zipPath)
            Dim manifestZipEntry = zip.GetEntry(ManifestEntry)
            If manifestZipEntry Is Nothing Then Throw New InvalidDataException("manifest mancante")
            Dim info As New PackageInfo()
            Dim manifest As New XmlDocument()
            Using s = manifestZipEntry.Open()
                manifest.Load(s)
            End Using
            ' The root name must match the one Export writes, so unrelated ZIP files are refused.
            If manifest.DocumentElement Is Nothing OrElse manifest.DocumentElement.Name <> "MiniKadConfig" Then
                Throw New InvalidDataException("manifest non valido")
            End If
            info.CreatedOn = manifest.DocumentElement.GetAttribute("created")
            info.AppVersion = manifest.DocumentElement.GetAttribute("appVersion")
            ' Reports are tested before the general "user/" prefix so they are not counted twice;
            ' entries with any other prefix are ignored.
            For Each entry In zip.Entries
                If entry.FullName.Equals("admin/MiniCAD.settings.xml", StringComparison.OrdinalIgnoreCase) Then
                    info.HasAdminConfig = True
                ElseIf entry.FullName.StartsWith("user/CustomReports/", StringComparison.OrdinalIgnoreCase) Then
                    ' An empty Name marks a directory entry, which is not a report.
                    If entry.Name.Length > 0 Then info.ReportCount += 1
                ElseIf entry.FullName.StartsWith(UserPrefix, StringComparison.OrdinalIgnoreCase) Then
                    info.UserFileCount += 1
                End If
            Next
            Return info
        End Using
    End Function

    ''' <summary>
    ''' Returns False only when the admin file could not be written; malformed incoming XML or other
    ''' extraction failures surface as exceptions.
    ''' </summary>
    Public Function Import(zipPath As String, applyAdmin As Boolean) As Boolean
        Dim ok = True
        IO.Directory.CreateDirectory(UserFolder)
        Using zip = ZipFile.OpenRead(zipPath)
            For Each entry In zip.Entries
                ' Directory entries carry no content and are skipped.
                If entry.Name.Length = 0 Then Continue For
                If entry.FullName.Equals("admin/MiniCAD.settings.xml", StringComparison.OrdinalIgnoreCase) Then
                    If applyAdmin Then
                        Try
                            entry.ExtractToFile(AdminFilePath, True)
                        Catch ex As UnauthorizedAccessException
                            ok = False
                        Catch ex As IO.IOException
                            ok = False
                        End Try
                    End If
                    ' The admin entry never falls through to user handling, even when applyAdmin
                    ' is False.
                    Continue For
                End If
                If Not entry.FullName.StartsWith(UserPrefix, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim rel = entry.FullName.Substring(UserPrefix.Length).Replace("/"c, IO.Path.DirectorySeparatorChar)
                ' Example: "user/../x.xml" resolves to the parent of UserFolder and is skipped;
                ' the trailing separator keeps a sibling folder whose name merely starts with the
                ' same text from passing.
                Dim target = IO.Path.GetFullPath(IO.Path.Combine(UserFolder, rel))
                If Not target.StartsWith(IO.Path.GetFullPath(UserFolder) & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim fname = IO.Path.GetFileName(target).ToLowerInvariant()
                ' These two names are never imported, in any subfolder.
                If fname = "license.xml" OrElse fname = "demo.xml" Then Continue For
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                ' Merging happens only for an existing file directly in UserFolder; same-named
                ' files in subfolders are extracted as they are.
                If (fname = "appsettings.xml" OrElse fname = "settings.xml") AndAlso IO.File.Exists(target) AndAlso _
                   IO.Path.GetDirectoryName(target).Equals(IO.Path.GetFullPath(UserFolder), StringComparison.OrdinalIgnoreCase) Then
                    Dim incoming As New XmlDocument()
                    Using s = entry.Open()
                        incoming.Load(s)
                    End Using
                    Dim localDoc As New XmlDocument()
                    Try
                        localDoc.Load(target)
                    Catch
                        localDoc = Nothing
                    End Try
                    ' An unreadable or empty local copy is simply replaced by the package's
                    ' version.
                    If localDoc Is Nothing OrElse localDoc.DocumentElement Is Nothing Then
                        incoming.Save(target)
                        Continue For
                    End If
                    ' For settings.xml every top-level section is replaced whole; in both cases
                    ' local elements absent from the package are kept.
                    MergeXml(localDoc, incoming, If(fname = "appsettings.xml", MergeChildSections, Nothing))
                    localDoc.Save(target)
                Else
                    ' Any other file overwrites its existing copy.
                    entry.ExtractToFile(target, True)
                End If
            Next
        End Using
        Return ok
    End Function

    Public Function BackupCurrent() As String
        Dim dir = IO.Path.Combine(UserFolder, "Backup")
        IO.Directory.CreateDirectory(dir)
        ' A second backup within the same second reuses the name and replaces the first, because
        ' Export deletes the existing file.
        Dim path = IO.Path.Combine(dir, "config_" & Date.Now.ToString("yyyyMMdd_HHmmss") & FileExtension)
        ' Includes admin file, reports and API key in backup mode.
        Export(path, True, True, True, True)
        Return path
    End Function

    Private Sub SanitizeAppSettings(doc As XmlDocument, includeApiKey As Boolean)
        Dim settingsEl = doc.DocumentElement
        If settingsEl Is Nothing Then Return
        Dim uiEl = TryCast(settingsEl.SelectSingleNode("UI"), XmlElement)
        If uiEl IsNot Nothing Then RemoveChildren(uiEl, MachineSpecificUi)
        If Not includeApiKey Then
            Dim aiEl = TryCast(settingsEl.SelectSingleNode("OpenAI"), XmlElement)
            If aiEl IsNot Nothing Then RemoveChildren(aiEl, {"ApiKey"})
        End If
    End Sub

    Private Sub RemoveChildren(parent As XmlElement, names As IEnumerable(Of String))
        If parent Is Nothing Then Return
        For Each name In names
            ' The match list is copied before removal so that deleting nodes does not disturb the
            ' enumeration; every match of each name is removed.
            For Each n In parent.SelectNodes(name).Cast(Of XmlNode)().ToList()
                parent.RemoveChild(n)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Incoming top-level elements replace the first local element with the same name or are
    ''' appended; for the names in mergeChildren that already exist locally, the same
    ''' replace-or-append rule is applied one level down instead.
    ''' </summary>
    Private Sub MergeXml(local As XmlDocument, incoming As XmlDocument, mergeChildren() As String)
        If incoming.DocumentElement Is Nothing Then Return
        Dim localRoot = local.DocumentElement
        For Each incomingNode As XmlNode In incoming.DocumentElement.ChildNodes
            If incomingNode.NodeType <> XmlNodeType.Element Then Continue For
            Dim localSection As XmlNode = localRoot.SelectSingleNode(incomingNode.Name)
            If mergeChildren IsNot Nothing AndAlso mergeChildren.Contains(incomingNode.Name) AndAlso localSection IsNot Nothing Then
                For Each child As XmlNode In incomingNode.ChildNodes
                    If child.NodeType <> XmlNodeType.Element Then Continue For
                    ' Nodes from another document must be imported before they can be inserted.
                    Dim imported = local.ImportNode(child, True)
                    Dim existing = localSection.SelectSingleNode(child.Name)
                    ' Example: local UI holds A and B and incoming UI holds B' and C; the result
                    ' is A, B', C.
                    If existing IsNot Nothing Then localSection.ReplaceChild(imported, existing) Else localSection.AppendChild(imported)
                Next
            Else
                Dim imported = local.ImportNode(incomingNode, True)
                If localSection IsNot Nothing Then localRoot.ReplaceChild(imported, localSection) Else localRoot.AppendChild(imported)
            End If
        Next
    End Sub

    Private Sub WriteXmlEntry(zip As ZipArchive, entryName As String, doc As XmlDocument)
        ' The entry stream is disposed before the next entry is created, since a ZIP archive in
        ' Create mode allows only one open entry at a time.
        Using s = zip.CreateEntry(entryName).Open()
            doc.Save(s)
        End Using
    End Sub

End Module
End Namespace
