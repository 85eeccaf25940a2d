' MiniCAD.Updater: started by UpdateApplier.LaunchUpdaterAndExit once the update is staged.
' usage: MiniCAD.Updater "<staged files folder>" "<program folder>" "<MiniCAD.exe path>" <pid>
' Waits for MiniCAD (the pid) to end, copies the staged files over the program folder, subfolders
' too, and starts MiniCAD again.
Friend Module Updater

    Function Main(args As String()) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("usage: MiniCAD.Updater ""<staged files>"" ""<program folder>"" ""<MiniCAD.exe>"" <pid>")
            Return 1
        End If
        Dim staged = Path.GetFullPath(args(0))
        Try
            ' Polled: under Mono, WaitForExit does not wait for a process that is not a child.
            Dim running = Process.GetProcessById(CInt(args(3)))
            While Not running.HasExited
                Threading.Thread.Sleep(200)
            End While
        Catch ex As ArgumentException
            ' The process has already ended.
        End Try
        For Each file In Directory.GetFiles(staged, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(args(1), file.Substring(staged.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target, True)
        Next
        Process.Start(args(2))
        Return 0
    End Function
End Module
