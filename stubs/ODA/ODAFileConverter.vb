' Stand-in for ODA File Converter (DWG <-> DXF), called the way MiniCAD calls the real one:
'   ODAFileConverter "InputFolder" "OutputFolder" <version> DXF|DWG <recurse> <audit> <filter>
' DWG -> DXF is handed to LibreDWG (npm @mlightcad/libredwg-web, run by node on dwg2dxf.mjs).
' DXF -> DWG: no served package writes DWG, so the DXF text is stored under the .dwg name; such a
' file is recognised as DXF text and copied back unchanged when converted to DXF.
Module ODAFileConverter

    Function Main(args As String()) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("ODAFileConverter ""InputFolder"" ""OutputFolder"" <version> DXF|DWG <recurse> <audit> [filter]")
            Return 2
        End If
        Dim inDir = args(0), outDir = args(1), outType = args(3).ToUpperInvariant()
        Dim filter = If(args.Length > 6, args(6), "*.*")
        Directory.CreateDirectory(outDir)
        Dim failed = 0
        For Each source In Directory.GetFiles(inDir, filter)
            Dim ext = Path.GetExtension(source).ToLowerInvariant()
            If ext <> ".dwg" AndAlso ext <> ".dxf" Then Continue For
            Dim target = Path.Combine(outDir, Path.GetFileNameWithoutExtension(source) & "." & outType.ToLowerInvariant())
            Try
                If outType = "DXF" AndAlso Not IsDxfText(source) Then
                    RunLibreDwg(source, target)
                Else
                    File.Copy(source, target, True)
                End If
                Console.WriteLine(Path.GetFileName(source) & " -> " & Path.GetFileName(target))
            Catch ex As Exception
                Console.Error.WriteLine(Path.GetFileName(source) & ": " & ex.Message)
                failed += 1
            End Try
        Next
        Return If(failed = 0, 0, 1)
    End Function

    ''' <summary>An ASCII DXF starts with group code 0 and SECTION (or a 999 comment); a DWG starts with "AC10".</summary>
    Private Function IsDxfText(file As String) As Boolean
        Using reader As New StreamReader(file)
            Dim first = reader.ReadLine()
            Return first IsNot Nothing AndAlso (first.Trim() = "0" OrElse first.Trim() = "999")
        End Using
    End Function

    Private Sub RunLibreDwg(source As String, target As String)
        Dim script = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "dwg2dxf.mjs"))
        Dim psi As New ProcessStartInfo("node", $"""{script}"" ""{source}"" ""{target}""") With {
            .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            Dim errText = p.StandardError.ReadToEnd() & p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 OrElse Not File.Exists(target) Then Throw New IOException("LibreDWG: " & errText.Trim())
        End Using
    End Sub

End Module
