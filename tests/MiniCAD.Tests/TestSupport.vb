Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test class gets its own per-user folder (%APPDATA% is $XDG_CONFIG_HOME under Mono), so the
''' settings, licence and demo files the program writes never leak between tests.
''' </summary>
Public MustInherit Class IsolatedUserFolder
    Implements IDisposable

    Protected ReadOnly UserFolder As String = Path.Combine(Path.GetTempPath(), "minicad-tests-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(UserFolder)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", UserFolder)
    End Sub

    Protected ReadOnly Property MiniCADFolder As String
        Get
            Return Path.Combine(UserFolder, "MiniCAD")
        End Get
    End Property

    Protected Overridable Sub Cleanup()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cleanup()
        Try
            Directory.Delete(UserFolder, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>Drives the program's modal windows the way a user would.</summary>
Friend Module Ui

    ''' <summary>Runs <paramref name="action"/> on the first visible form of type T (with that caption, if given), polling from the UI loop.</summary>
    Friend Sub WhenShown(Of T As Form)(action As Action(Of T), Optional caption As String = Nothing)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible AndAlso (caption Is Nothing OrElse x.Text = caption))
                                   If f Is Nothing Then Return
                                   timer.Stop()
                                   timer.Dispose()
                                   action(f)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Closes the next message box the program shows and hands back its caption, or the message that Mono paints itself.</summary>
    Friend Function AnswerMessageBox(answer As DialogResult, Optional message As Boolean = False) As Func(Of String)
        Dim text As String = Nothing
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso x.GetType().Name.Contains("MessageBox"))
                                   If f Is Nothing Then Return
                                   timer.Stop()
                                   timer.Dispose()
                                   text = If(message, CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)), f.Text)
                                   f.DialogResult = answer
                               End Sub
        timer.Start()
        Return Function() text
    End Function

    Friend Function Find(Of T As Control)(root As Control, Optional text As String = Nothing) As T
        For Each c As Control In root.Controls
            Dim hit = TryCast(c, T)
            If hit IsNot Nothing AndAlso (text Is Nothing OrElse c.Text = text) Then Return hit
            Dim inner = Find(Of T)(c, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Friend Function Click(root As Control, text As String) As Boolean
        Dim b = Find(Of Button)(root, text)
        If b Is Nothing Then Return False
        b.PerformClick()
        Return True
    End Function

    ''' <summary>Answers the next file dialog with that title (Mono draws it as a form) with a path, typed in its file name box.</summary>
    Friend Sub AnswerFileDialog(path As String, title As String)
        WhenShown(Of Form)(Sub(f) TypeFileName(f, path), title)
    End Sub

    ''' <summary>Answers the next file dialog whatever its title.</summary>
    Friend Sub AnswerFileDialog(path As String)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub() AnswerIfShown(timer, path)
        timer.Start()
    End Sub

    Private Sub AnswerIfShown(timer As System.Windows.Forms.Timer, path As String)
        Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso x.GetType().Name = "DialogForm")
        If dialog Is Nothing Then Return
        timer.Stop()
        timer.Dispose()
        TypeFileName(dialog, path)
    End Sub

    Private Sub TypeFileName(dialog As Form, path As String)
        ' Mono's dialog refuses any name while the folder it starts in (the desktop) is missing.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
        Dim box = Descendants(Of ComboBox)(dialog).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
        box.Text = path
        Dim accept = Descendants(Of Button)(dialog).First(Function(b) b.Text = "Open" OrElse b.Text = "Save")
        accept.PerformClick()
    End Sub

    Friend Iterator Function Descendants(Of T As Control)(root As Control) As IEnumerable(Of T)
        For Each c As Control In root.Controls
            If TypeOf c Is T Then Yield DirectCast(c, T)
            For Each inner In Descendants(Of T)(c)
                Yield inner
            Next
        Next
    End Function

    ''' <summary>Turns the offers mode on (or off), as /ASOFFERTE on the program's command line does.</summary>
    Friend Sub UseAsOfferte(Optional enabled As Boolean = True)
        GetType(MiniCAD.Drawing.AppSettings).GetField("_useAsOfferte", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, CType(enabled, Boolean?))
    End Sub

    ''' <summary>Keeps the UI loop running until <paramref name="done"/> holds or the seconds have passed.</summary>
    Friend Sub WaitUntil(done As Func(Of Boolean), seconds As Integer)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While Not done() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>Writes the user file appsettings.xml, as a user (or start.sh) does, and has the program read its settings again, as at its next start.</summary>
    Friend Sub WriteUserSettings(xml As String)
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MiniCAD")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "appsettings.xml"), "<MiniCADUserSettings>" & xml & "</MiniCADUserSettings>")
        GetType(MiniCAD.Drawing.AppSettings).GetField("_loaded", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, False)
    End Sub

    ''' <summary>Presses the named button on the next form of type T, after <paramref name="fill"/> has filled it in.</summary>
    Friend Sub Confirm(Of T As Form)(button As String, Optional fill As Action(Of Form) = Nothing)
        WhenShown(Of T)(Sub(f)
                            fill?.Invoke(f)
                            Click(f, MiniCAD.Localization.Loc.T(button))
                        End Sub)
    End Sub

    ''' <summary>Hands back the data bound to the next report preview (the report stand-in's grid) and closes the preview.</summary>
    Friend Function ReportPreviewData() As Func(Of System.Data.DataSet)
        Dim data As System.Data.DataSet = Nothing
        WhenShown(Of Form)(Sub(f)
                               data = DirectCast(Find(Of DataGridView)(f).DataSource, System.Data.DataSet)
                               f.Close()
                           End Sub)
        Return Function() data
    End Function

    ''' <summary>Writes a drawing file of these entities through the program's own DWG export (its folder is created).</summary>
    Friend Sub WriteDwg(file As String, ParamArray entities As MiniCAD.Entities.EntityBase())
        Dim doc As New MiniCAD.Drawing.DrawingDocument()
        For Each ent In entities
            doc.AddEntity(ent)
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Assert.True(MiniCAD.DXF.DrawingExporter.ExportDwg(doc.Entities, doc, file, Nothing))
    End Sub

    ''' <summary>Reads a private field of the program, e.g. a control a window keeps.</summary>
    Friend Function PrivateField(Of T)(target As Object, name As String) As T
        Return DirectCast(target.GetType().GetField(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(target), T)
    End Function

    ''' <summary>Calls a private member of the program, e.g. the handler behind a button.</summary>
    Friend Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(target, args)
    End Function

    ''' <summary>The top folder of the checkout, found from the test assembly's folder.</summary>
    Friend Function RepoRoot() As String
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While d IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(d.FullName, "002_MiniCAD"))
            d = d.Parent
        End While
        Return d.FullName
    End Function
End Module
