' Imports a drawing from an external CAD file into a DrawingDocument by having an external
' converter write a temporary DXF, which DxfReader then reads. Import uses the first converter
' found (FindOdaExe, then FindFirst over AcadConsolePaths). With no converter it reads a .dxf path
' directly or shows instructions. After reading, every path runs ApplyBlockLayerRules and then
' RemoveNonGeometricInserts; the converter paths run PromoteModelSpace before them. Failures are
' reported in message boxes and a False return rather than as exceptions. While TryOda waits for
' its converter, a polling task hides any window that process opens.
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Localization
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace MiniCAD.DXF
    Public Class DwgImporter
        ''' <summary>
        ''' Copied onto each DxfReader this class creates, so it applies to whichever import path
        ''' runs.
        ''' </summary>
        Public Property Allow3DEntities As Boolean = False
        ''' <summary>The dynamic blocks of the last DWG converted, by block name (see DynamicBlockReader).</summary>
        Public Property DynamicBlocks As New Dictionary(Of String, DynamicBlockState)(StringComparer.OrdinalIgnoreCase)

        ' -----------------------------------------------------------------------
        ' Win32 native API (declared once at class level for use in delegates)
        ' -----------------------------------------------------------------------
        Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

        ''' <summary>
        ''' EnumWindows calls the delegate once per top-level window and stops early only if it
        ''' returns False; the callback in HideProcessWindows returns True in every case, so every
        ''' window is visited.
        ''' </summary>
        <DllImport("user32.dll")> Private Shared Function EnumWindows(
            lpEnumFunc As EnumWindowsProc, lParam As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' The owning process id comes back through lpdwProcessId; the returned thread id is
        ''' ignored by the caller.
        ''' </summary>
        <DllImport("user32.dll", SetLastError:=True)> Private Shared Function GetWindowThreadProcessId(
            hWnd As IntPtr, ByRef lpdwProcessId As UInteger) As UInteger
        End Function

        ''' <summary>
        ''' Called with nCmdShow 0 by HideProcessWindows.
        ''' </summary>
        <DllImport("user32.dll")> Private Shared Function ShowWindow(
            hWnd As IntPtr, nCmdShow As Integer) As Boolean
        End Function

        ''' <summary>
        ''' Runs on a pool task started by TryOda and loops until that token is cancelled,
        ''' rescanning all top-level windows each pass so windows the child opens later are also
        ''' hidden. The callback is held in a local for the whole loop, which keeps the delegate
        ''' alive while native code calls it.
        ''' </summary>
        Private Shared Sub HideProcessWindows(pid As Integer, ct As CancellationToken)
            Dim targetPid As UInteger = CUInt(pid)
            Dim callback As New EnumWindowsProc(
                Function(hwnd As IntPtr, lParam As IntPtr) As Boolean
                    Dim wndPid As UInteger = 0
                    GetWindowThreadProcessId(hwnd, wndPid)
                    ' Only windows whose owner id equals the child's pid are hidden; windows of
                    ' other processes are left alone.
                    If wndPid = targetPid Then ShowWindow(hwnd, 0) ' SW_HIDE
                    Return True
                End Function)
            ' Cancellation is checked only between scans, so the loop can outlive the request by
            ' one scan plus the 50 ms sleep.
            While Not ct.IsCancellationRequested
                EnumWindows(callback, IntPtr.Zero)
                Thread.Sleep(50) ' ~20×/sec
            End While
        End Sub

        ' Paths searched for AutoCAD accoreconsole.exe
        Private Shared ReadOnly AcadConsolePaths As String() = {
            "C:\Program Files\Autodesk\AutoCAD 2024\accoreconsole.exe",
            "C:\Program Files\Autodesk\AutoCAD 2023\accoreconsole.exe",
            "C:\Program Files\Autodesk\AutoCAD 2022\accoreconsole.exe",
            "C:\Program Files\Autodesk\AutoCAD 2021\accoreconsole.exe",
            "C:\Program Files\Autodesk\AutoCAD 2020\accoreconsole.exe",
            "C:\Program Files\Autodesk\AutoCAD 2019\accoreconsole.exe",
            "C:\Program Files\Autodesk\AutoCAD 2018\accoreconsole.exe",
            "C:\Program Files\Autodesk\AutoCAD 2025\accoreconsole.exe"
        }

        ''' <summary>Search for ODAFileConverter.exe in common installation paths.</summary>
        Private Shared Function FindOdaExe() As String
            ' ProgramW6432 names the 64-bit Program Files folder even in a 32-bit process, where
            ' ProgramFiles maps to the x86 folder. Listing it first makes a 64-bit install win; in
            ' a 64-bit process the first two roots can be the same folder, which is then searched
            ' twice.
            Dim programW6432 As String = Environment.GetEnvironmentVariable("ProgramW6432")
            Dim programFilesX86 As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
            Dim programFiles As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)

            Dim searchRoots As New List(Of String)
            If Not String.IsNullOrEmpty(programW6432) Then searchRoots.Add(programW6432)
            If Not String.IsNullOrEmpty(programFiles) Then searchRoots.Add(programFiles)
            If Not String.IsNullOrEmpty(programFilesX86) Then searchRoots.Add(programFilesX86)

            ' Each root is checked for an ODA folder: its subfolders first, then the folder
            ' itself. The first existing exe is returned, and Nothing if none exists.
            For Each root In searchRoots
                Dim odaDir As String = Path.Combine(root, "ODA")
                If Directory.Exists(odaDir) Then
                    ' Directory.GetDirectories does not guarantee an order, so with several
                    ' versioned subfolders installed, which converter is picked depends on the
                    ' file system.
                    For Each subDir In Directory.GetDirectories(odaDir)
                        Dim exe As String = Path.Combine(subDir, "ODAFileConverter.exe")
                        If File.Exists(exe) Then Return exe
                    Next
                    Dim direct As String = Path.Combine(odaDir, "ODAFileConverter.exe")
                    If File.Exists(direct) Then Return direct
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>Import a DWG file into a DrawingDocument.
        ''' Tries ODA File Converter first, then AutoCAD Core Console, then prompts for manual conversion.</summary>
        Public Function Import(filePath As String, doc As DrawingDocument, owner As IWin32Window) As Boolean
            ' Once a converter is found, its result is returned even on failure; Import never
            ' falls through to the next converter or to the direct DXF read.
            Dim odaExe As String = FindOdaExe()
            If odaExe IsNot Nothing Then
                Return TryOda(odaExe, filePath, doc, owner)
            End If

            Dim acadExe As String = FindFirst(AcadConsolePaths)
            If acadExe IsNot Nothing Then
                Return TryAcadConsole(acadExe, filePath, doc, owner)
            End If

            ' Reached only when neither converter exists. A .dxf is then read as is, with no
            ' PromoteModelSpace step, and DynamicBlocks keeps whatever it held before.
            If Path.GetExtension(filePath).Equals(".dxf", StringComparison.OrdinalIgnoreCase) Then
                Try
                    Dim reader As New DxfReader() With {.Allow3DEntities = Me.Allow3DEntities}
                    reader.ReadFile(filePath, doc)
                    ApplyBlockLayerRules(doc)
                    RemoveNonGeometricInserts(doc)
                    Return True
                Catch ex As Exception
                    MessageBox.Show(Loc.T("DwgImporter_Msg_DxfReadError") & Environment.NewLine & ex.Message,
                                    Loc.T("DwgImporter_Title_Open"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End Try
            End If

            ' Any other extension with no converter ends here with the instructions message and
            ' False.
            ShowInstructions(owner)
            Return False
        End Function

        ''' <summary>Convert DWG via ODA File Converter to a temp DXF, then import.</summary>
        Private Function TryOda(odaExe As String, dwgPath As String, doc As DrawingDocument, owner As IWin32Window) As Boolean
            ' A random folder name per call keeps concurrent imports apart. The input gets its own
            ' "in" folder because the converter is given whole folders with the *.* filter, so
            ' that folder must hold only this file.
            Dim tempRoot As String = Path.Combine(Path.GetTempPath(), "MiniCAD_" & Path.GetRandomFileName())
            Dim dirIn As String = Path.Combine(tempRoot, "in")
            Dim dirOut As String = Path.Combine(tempRoot, "out")
            Directory.CreateDirectory(dirIn)
            Directory.CreateDirectory(dirOut)

            Try
                Dim dwgName As String = Path.GetFileName(dwgPath)
                ' Overwrite is True, though the folder is new, so a name clash cannot abort the
                ' copy.
                File.Copy(dwgPath, Path.Combine(dirIn, dwgName), True)

                ' ODA syntax: "InputFolder" "OutputFolder" <ACAD_VERSION> DXF/DWG <recurse 0|1> <audit 0|1> <filter>
                Dim args As String = $"""{dirIn}"" ""{dirOut}"" ACAD2010 DXF 0 0 *.*"
                ' Both output streams are redirected so the converter's own messages can be shown
                ' when no DXF appears.
                Dim psi As New ProcessStartInfo(odaExe, args) With {
                    .WindowStyle = ProcessWindowStyle.Hidden,
                    .UseShellExecute = False,
                    .CreateNoWindow = True,
                    .RedirectStandardOutput = True,
                    .RedirectStandardError = True
                }
                Dim odaOutput As String = String.Empty
                Using proc As Process = Process.Start(psi)
                    ' --- window watcher -------------------------------------------------
                    Using ct As New CancellationTokenSource()
                        ' Hide any window popped up by the child process.
                        Task.Run(Sub() HideProcessWindows(proc.Id, ct.Token))
                        ' Both streams are drained on separate tasks while WaitForExit runs, so
                        ' the child cannot block on a full pipe buffer before it exits.
                        Dim outTask = Task.Run(Function() proc.StandardOutput.ReadToEnd())
                        Dim errTask As Object = Task.Run(Function() proc.StandardError.ReadToEnd())
                        ' A converter still running after 90 s is stopped, which also ends its output.
                        If Not proc.WaitForExit(90000) Then proc.Kill()
                        ' Stops the window watcher once the process has ended or been killed; the
                        ' watcher task itself is not awaited.
                        ct.Cancel()
                        ' Result blocks until each stream reaches its end. For example, empty
                        ' stdout and "x" on stderr give NewLine & "x", which Trim reduces to "x".
                        odaOutput = CStr((outTask.Result & Environment.NewLine & errTask.Result).Trim())
                    End Using
                End Using

                ' ODA writes <name>.dxf in the out folder
                Dim dxfPath As String = Path.Combine(dirOut, Path.GetFileNameWithoutExtension(dwgPath) & ".dxf")
                ' If the output name differs from <name>.dxf, the first *.dxf in the out folder is
                ' taken instead; only one file was copied in, so normally at most one exists.
                If Not File.Exists(dxfPath) Then
                    Dim found As String() = Directory.GetFiles(dirOut, "*.dxf")
                    If found.Length = 0 Then
                        ' The converter text is appended only when it is non-blank, so the warning
                        ' never shows an empty label.
                        Dim odaInfo As String = If(String.IsNullOrWhiteSpace(odaOutput), "",
                                Environment.NewLine & Environment.NewLine & Loc.T("DwgImporter_Label_OdaOutput") & Environment.NewLine & odaOutput)
                        MessageBox.Show(Loc.T("DwgImporter_Msg_OdaNoOutput") & odaInfo,
                                        Loc.T("DwgImporter_Title_ImportDwg"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return False
                    End If
                    dxfPath = found(0)
                End If

                ' ReadFile fills doc from the DXF. DynamicBlockReader.Read then parses the same
                ' file separately and replaces the whole DynamicBlocks dictionary, which only this
                ' path sets.
                Dim reader As New DxfReader() With {.Allow3DEntities = Me.Allow3DEntities}
                reader.ReadFile(dxfPath, doc)
                DynamicBlocks = DynamicBlockReader.Read(dxfPath)
                ' The document is named after the source file, not the temp DXF, which is deleted
                ' in Finally.
                doc.FileName = dwgPath

                ' The model-space content may be stored in the *Model_Space BLOCK.
                ' After import we promote those entities to doc.Entities.
                PromoteModelSpace(doc)
                ' Layer rules run after promotion so they also reach entities that were inside the
                ' model-space block.
                ApplyBlockLayerRules(doc)
                RemoveNonGeometricInserts(doc)
                Return True

            Catch ex As Exception
                ' Any exception from the copy, process start, read or post-processing ends here,
                ' and doc may already hold part of the import.
                MessageBox.Show(Loc.T("DwgImporter_Msg_OdaError") & Environment.NewLine & ex.Message,
                                Loc.T("DwgImporter_Title_ImportDwg"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Finally
                Try
                    ' Cleanup errors are swallowed so they cannot replace the result already being
                    ' returned; the temp folder may then be left on disk.
                    If Directory.Exists(tempRoot) Then Directory.Delete(tempRoot, True)
                Catch
                End Try
            End Try
        End Function

        ''' <summary>Move entities from the *Model_Space BLOCK into doc.Entities,
        ''' then resolve the document's block references.</summary>
        Private Shared Sub PromoteModelSpace(doc As DrawingDocument)
            ' Found by a linear, case-insensitive scan, which works whatever key comparer
            ' doc.Blocks uses.
            Dim msBlock As BlockDefinition = Nothing
            For Each kvp As KeyValuePair(Of String, BlockDefinition) In doc.Blocks
                If kvp.Key.Equals("*Model_Space", StringComparison.OrdinalIgnoreCase) Then
                    msBlock = kvp.Value
                    Exit For
                End If
            Next
            ' With no model-space block or an empty one, the method returns before ResolveBlocks
            ' runs.
            If msBlock Is Nothing OrElse msBlock.Entities.Count = 0 Then Return
            ' Move all entities from the Model_Space block to doc.Entities.
            For Each e As EntityBase In msBlock.Entities
                ' Each entity is added through doc.AddEntity rather than inserted into
                ' doc.Entities directly.
                doc.AddEntity(e)
            Next
            ' Cleared after copying so no entity stays in both places, and the version counter is
            ' bumped because the block's list has changed.
            msBlock.Entities.Clear()
            msBlock.EntityListVersion += 1
            ' Block references are resolved only after the promoted entities are in doc.Entities.
            doc.ResolveBlocks()
        End Sub

        ''' <summary>Apply the block-name layer rules to a document.</summary>
        Public Sub ApplyLayerRules(doc As DrawingDocument)
            ' Gives outside callers the same rules the import paths apply, for example on a
            ' document loaded some other way.
            ApplyBlockLayerRules(doc)
        End Sub

        ''' <summary>Block names that belong to rendering only (AVE_RENDER and {…} names).
        ''' These inserts are removed from doc.Entities.</summary>
        Private Shared Function IsNonGeometricBlock(name As String) As Boolean
            ' For example, "{abc}" returns True, while "{}" returns False because the name must be
            ' longer than two characters.
            If String.IsNullOrEmpty(name) Then Return False
            If name.Equals("AVE_RENDER", StringComparison.OrdinalIgnoreCase) Then Return True
            If name.Length > 2 AndAlso name(0) = "{"c AndAlso name(name.Length - 1) = "}"c Then Return True
            Return False
        End Function

        ''' <summary>Assign layers to entities based on their block name.
        ''' Supports underscore, dash and space separators (Gas_xxx, Gas-xxx, Gas xxx).</summary>
        Private Shared Sub ApplyBlockLayerRules(doc As DrawingDocument)
            ' Keys are prefixes tested with BlockNameMatchesPrefix, values are target layers, and
            ' several prefixes share one layer. The case-insensitive comparer makes "gas" and
            ' "GAS" hit the same rule.
            Dim layerRules As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"Elettrico", "Elettrico"},
                {"Elettrici", "Elettrico"},
                {"Presa Elettrica", "Elettrico"},
                {"Presa_Elettrica", "Elettrico"},
                {"Gas", "Gas"},
                {"Idraulico", "Idraulico"},
                {"Scarico", "Idraulico"},
                {"Acqua Calda", "Idraulico"},
                {"Acqua_Calda", "Idraulico"},
                {"Acqua Fredda", "Idraulico"},
                {"Acqua_Fredda", "Idraulico"},
                {"Freon", "Idraulico"}
            }

            For Each kvp In layerRules
                Dim prefix As String = kvp.Key
                Dim layerName As String = kvp.Value
                ' Each rule layer is created even when no block matches, so these layers exist
                ' after every import.
                doc.EnsureLayer(layerName)

                ' Reassign BlockReference entities whose name starts with the prefix.
                For Each e As EntityBase In doc.Entities
                    ' First pass: top-level inserts whose block name matches get the rule layer
                    ' regardless of their current layer.
                    If TypeOf e Is BlockReference Then
                        Dim brEnt = DirectCast(e, BlockReference)
                        If BlockNameMatchesPrefix(brEnt.BlockName, prefix) Then
                            brEnt.Layer = layerName
                        End If
                    End If
                Next

                ' Reassign block references INSIDE block definitions as well.
                For Each blk As BlockDefinition In doc.Blocks.Values
                    ' Second pass covers inserts nested in any block definition; every definition
                    ' is visited, so deeper nesting is reached as well.
                    For Each e As EntityBase In blk.Entities
                        If TypeOf e Is BlockReference Then
                            Dim brEnt = DirectCast(e, BlockReference)
                            If BlockNameMatchesPrefix(brEnt.BlockName, prefix) Then
                                brEnt.Layer = layerName
                            End If
                        End If
                    Next
                Next

                ' Entities directly in a matching block definition that sit on layer "0"
                ' (or none) get the rule layer.
                For Each kvp2 In doc.Blocks
                    ' Third pass targets the content of the matching definitions themselves. Only
                    ' entities on "0" or with no layer are changed, so explicitly layered content
                    ' keeps its layer.
                    If BlockNameMatchesPrefix(kvp2.Key, prefix) Then
                        For Each e As EntityBase In kvp2.Value.Entities
                            If e.Layer = "0" OrElse String.IsNullOrEmpty(e.Layer) Then
                                e.Layer = layerName
                            End If
                        Next
                    End If
                Next
            Next

            ' Special case: *Dxx dimension blocks always go to the "Quote" layer.
            doc.EnsureLayer("Quote")
            ' Dimension passes run after all prefix rules, so they have the last word on layers
            ' for *D block references.
            For Each e As EntityBase In doc.Entities
                If TypeOf e Is BlockReference Then
                    Dim brEnt = DirectCast(e, BlockReference)
                    If IsDimensionBlock(brEnt.BlockName) Then
                        brEnt.Layer = "Quote"
                    End If
                End If
            Next
            For Each blk As BlockDefinition In doc.Blocks.Values
                For Each e As EntityBase In blk.Entities
                    If TypeOf e Is BlockReference Then
                        Dim brEnt = DirectCast(e, BlockReference)
                        If IsDimensionBlock(brEnt.BlockName) Then
                            brEnt.Layer = "Quote"
                        End If
                    End If
                Next
            Next
            ' Also reassign entities living directly inside dimension block definitions.
            For Each kvp In doc.Blocks
                ' Unlike the prefix rule, every entity inside a dimension block definition moves
                ' to "Quote", whatever layer it had.
                If IsDimensionBlock(kvp.Key) Then
                    For Each e As EntityBase In kvp.Value.Entities
                        e.Layer = "Quote"
                    Next
                End If
            Next
        End Sub

        ''' <summary>Remove BlockReference entities whose block names represent
        ''' rendering-only blocks, and purge the corresponding blocks from the
        ''' block dictionary.</summary>
        Private Shared Sub RemoveNonGeometricInserts(doc As DrawingDocument)
            ' -- entity-level inserts -------------------------------------------------
            Dim toRemove As New List(Of EntityBase)
            ' Matches are collected first and removed afterwards so doc.Entities is not changed
            ' while it is being enumerated.
            For Each e As EntityBase In doc.Entities
                ' Only top-level inserts are removed; references to these blocks nested inside
                ' other definitions stay in those definitions.
                If TypeOf e Is BlockReference AndAlso IsNonGeometricBlock(DirectCast(e, BlockReference).BlockName) Then
                    toRemove.Add(e)
                End If
            Next
            For Each e In toRemove
                doc.Entities.Remove(e)
            Next

            ' -- block-definition purge -----------------------------------------------
            ' Collect keys first to avoid modifying the dictionary while iterating.
            Dim keysToRemove As New List(Of String)
            For Each kvp In doc.Blocks
                If IsNonGeometricBlock(kvp.Key) Then
                    keysToRemove.Add(kvp.Key)
                End If
            Next
            For Each key In keysToRemove
                ' Definitions are removed by key after the scan, for the same reason as the entity
                ' list above.
                doc.Blocks.Remove(key)
            Next
        End Sub

        ''' <summary>Check if a block name starts with the given prefix:
        ''' matches Prefix_xxx, Prefix-xxx, Prefix xxx, or exact Prefix.</summary>
        Private Shared Function BlockNameMatchesPrefix(blockName As String, prefix As String) As Boolean
            ' With prefix "Gas": "Gas" and "gas-01" match, "Gas wall" matches, "Gasolio" fails
            ' because index 3 is "o", and "Ga" fails the length test.
            If String.IsNullOrEmpty(blockName) Then Return False
            If String.Equals(blockName, prefix, StringComparison.OrdinalIgnoreCase) Then Return True
            If blockName.Length > prefix.Length AndAlso blockName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                ' The character right after the prefix must be a separator, so a prefix never
                ' matches the start of a longer word.
                Dim sep As Char = blockName(prefix.Length)
                Return sep = "_"c OrElse sep = "-"c OrElse sep = " "c
            End If
            Return False
        End Function

        ''' <summary>Check if a block name is a dimension block (*D followed by a digit, e.g. *D0, *D30).</summary>
        Private Shared Function IsDimensionBlock(name As String) As Boolean
            ' "*D0" and "*d5" match; "*DIM" fails because its third character is not a digit. The
            ' length test comes first so the index reads stay in range.
            Return name.Length >= 3 AndAlso
                   name(0) = "*"c AndAlso
                   Char.ToUpperInvariant(name(1)) = "D"c AndAlso
                   Char.IsDigit(name(2))
        End Function

        ''' <summary>
        ''' Shows the localized message used when no converter is installed.
        ''' </summary>
        Private Shared Sub ShowInstructions(owner As IWin32Window)
            MessageBox.Show(Loc.T("DwgImporter_Msg_NoConverterInstructions"),
                            Loc.T("DwgImporter_Title_NoConverterFound"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        ''' <summary>Return the first existing path, or Nothing.</summary>
        Private Shared Function FindFirst(paths As String()) As String
            ' The first path that exists wins, so array order sets the priority.
            For Each p In paths
                If File.Exists(p) Then Return p
            Next
            Return Nothing
        End Function

        ''' <summary>Convert DWG via AutoCAD Core Console to a temp DXF, then import.</summary>
        Private Function TryAcadConsole(acadExe As String, dwgPath As String, doc As DrawingDocument, owner As IWin32Window) As Boolean
            ' A separate random temp folder holds both the generated script and the DXF the
            ' console writes.
            Dim tempDir As String = Path.Combine(Path.GetTempPath(), "MiniCAD_DWG_" & Path.GetRandomFileName())
            Directory.CreateDirectory(tempDir)
            Dim scrPath As String = Path.Combine(tempDir, "export.scr")
            Dim dxfPath As String = Path.Combine(tempDir, "output.dxf")
            Try
                ' Each command ends with a newline so the console runs it as its own line. The
                ' output path is quoted so spaces in the temp path stay inside one argument.
                Dim scrContent As String =
                    $"FILEDIA 0" & Environment.NewLine &
                    $"DXFOUT ""{dxfPath}"" 16" & Environment.NewLine &
                    $"QUIT Y" & Environment.NewLine
                File.WriteAllText(scrPath, scrContent, Text.Encoding.ASCII)

                ' The console opens the original file in place, with no copy, and is given the
                ' script path; both are quoted.
                Dim args As String = $"/i ""{dwgPath}"" /s ""{scrPath}"""
                Dim psi As New ProcessStartInfo(acadExe, args) With {
                    .WindowStyle = ProcessWindowStyle.Hidden,
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                }
                Using proc As Process = Process.Start(psi)
                    ' The return value of WaitForExit is not checked; success is judged only by
                    ' whether dxfPath exists afterwards.
                    proc.WaitForExit(90000)
                End Using

                ' A missing output file produces a warning without any console text, because this
                ' path redirects no streams.
                If Not File.Exists(dxfPath) Then
                    MessageBox.Show(
                        Loc.T("DwgImporter_Msg_AcadNoOutput"),
                        Loc.T("DwgImporter_Title_ImportDwg"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If

                Dim reader As New DxfReader() With {.Allow3DEntities = Me.Allow3DEntities}
                reader.ReadFile(dxfPath, doc)
                ' From here the post-processing matches TryOda, except that DynamicBlocks is not
                ' read.
                doc.FileName = dwgPath
                PromoteModelSpace(doc)
                ApplyBlockLayerRules(doc)
                RemoveNonGeometricInserts(doc)
                Return True
            Catch ex As Exception
                MessageBox.Show(Loc.T("DwgImporter_Msg_AcadConsoleError") & Environment.NewLine & ex.Message,
                                Loc.T("DwgImporter_Title_ImportDwg"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Finally
                Try
                    ' Cleanup failures are ignored, as in TryOda.
                    If Directory.Exists(tempDir) Then Directory.Delete(tempDir, True)
                Catch
                End Try
            End Try
        End Function

        ''' <summary>Try to import a DGN file using ODA File Converter.
        ''' DGN files cannot be opened by AutoCAD Core Console.</summary>
        Public Function ImportDgn(filePath As String, doc As DrawingDocument, owner As IWin32Window) As Boolean
            ' DGN input goes only through TryOda, with the same pipeline as DWG, so it also sets
            ' doc.FileName and DynamicBlocks.
            Dim odaExe As String = FindOdaExe()
            If odaExe IsNot Nothing Then
                Return TryOda(odaExe, filePath, doc, owner)
            End If

            MessageBox.Show(Loc.T("DwgImporter_Msg_OdaNotFoundForDgn"),
                            Loc.T("DwgImporter_Title_DgnNoConverterFound"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End Function

        Public Shared Function IsConverterAvailable() As Boolean
            ' Runs the same searches as Import without starting anything. True means Import would
            ' try a conversion rather than fall back.
            Return FindOdaExe() IsNot Nothing OrElse FindFirst(AcadConsolePaths) IsNot Nothing
        End Function

        ''' <summary>True when ODA File Converter is installed (needed for DGN import).</summary>
        Public Shared Function IsOdaAvailable() As Boolean
            ' Checks only the converter that ImportDgn can use.
            Return FindOdaExe() IsNot Nothing
        End Function
    End Class
End Namespace
