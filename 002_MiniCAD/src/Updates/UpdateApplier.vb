Imports System.IO.Compression

Namespace MiniCAD.Updates
    ''' <summary>
    ''' Procedura di aggiornamento ad alto livello (lato principale): scarica il
    ''' pacchetto degli aggiornamenti in una cartella <c>Update\{version}\files</c>
    ''' (cancella prima eventuali rimasugli) e poi lancia MiniCAD.Updater.exe,
    ''' passandogli la sorgente con i nuovi file e la cartella di MiniCAD.
    ''' </summary>
    Module UpdateApplier

        ''' <summary>
        ''' Scarica e prepara l'aggiornamento. Ritorna la cartella "files" contenente
        ''' i nuovi file della versione corrispondente.
        ''' Solleva un'eccezione in caso di errore di rete o estrazione.
        ''' </summary>
        Friend Function DownloadAndStage(info As UpdateInfo, progress As Action(Of String)) As String
            If Not IsPlainFileName(info.Version) OrElse Not IsPlainFileName(info.FileName) Then
                Throw New IO.InvalidDataException("Dati dell'aggiornamento non validi.")
            End If

            Dim updateRoot As String = IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "MiniCAD", "Update", info.Version)
            Dim stagedFilesDir As String = IO.Path.Combine(updateRoot, "files")
            Dim zipPath As String = IO.Path.Combine(updateRoot, info.FileName)

            ' Pulisci qualsiasi rimasuglio da tentativi precedenti
            If IO.Directory.Exists(stagedFilesDir) Then
                IO.Directory.Delete(stagedFilesDir, True)
            End If
            IO.Directory.CreateDirectory(updateRoot)

            ' Download dello zip
            progress("Download dell'aggiornamento in corso...")
            Using http As New Net.Http.HttpClient With {.Timeout = TimeSpan.FromMinutes(5)}
                Dim bytes As Byte() = http.GetByteArrayAsync(UpdateChecker.UpdateBaseUrl & info.FileName) _
                                          .GetAwaiter().GetResult()
                IO.File.WriteAllBytes(zipPath, bytes)
            End Using

            ' Estrazione
            progress("Estrazione dei file...")
            ZipFile.ExtractToDirectory(zipPath, stagedFilesDir)

            ' Lo zip non serve più una volta estratto
            IO.File.Delete(zipPath)

            Return stagedFilesDir
        End Function

        Private Function IsPlainFileName(name As String) As Boolean
            Return Not String.IsNullOrEmpty(name) AndAlso
                   name <> "." AndAlso name <> ".." AndAlso
                   name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) < 0
        End Function

        ''' <summary>
        ''' Esegue MiniCAD.Updater.exe con i parametri richiesti e termina MiniCAD.
        ''' </summary>
        Friend Sub LaunchUpdaterAndExit(stagedFilesDir As String)
            Dim folder As String = Application.StartupPath
            Dim mainExe As String = IO.Path.Combine(folder, "MiniCAD.exe")
            Dim updaterExe As String = IO.Path.Combine(folder, "MiniCAD.Updater.exe")
            Dim pid As Integer = Process.GetCurrentProcess().Id

            Dim psi As New ProcessStartInfo(updaterExe)
            psi.Arguments = $"""{stagedFilesDir}"" ""{folder}"" ""{mainExe}"" {pid}"
            psi.UseShellExecute = True
            Process.Start(psi)

            ' Chiude MiniCAD.
            Application.Exit()
            ' Under Mono the quit message ends only the update dialog's own loop: once every window
            ' has closed, the process ends here so that the updater can go on.
            If Application.OpenForms.Count = 0 Then Environment.Exit(0)
        End Sub
    End Module
End Namespace
