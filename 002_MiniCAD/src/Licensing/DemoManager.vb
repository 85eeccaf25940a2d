Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Namespace MiniCAD.Licensing
    ''' <summary>
    ''' The trial: TrialDays days from the first demo start, kept in %APPDATA%\MiniCAD\demo.xml
    ''' (left out of configuration packages, see ConfigurationPackage).
    ''' </summary>
    Public Module DemoManager

        Public Const TrialDays As Integer = 30

        Friend ReadOnly Property DemoFilePath As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MiniCAD", "demo.xml")
            End Get
        End Property

        ''' <summary>The day of the first demo start, or Nothing before it.</summary>
        Private Function ReadStartDate() As Date?
            If Not File.Exists(DemoFilePath) Then Return Nothing
            Try
                Return Date.ParseExact(CStr(XElement.Load(DemoFilePath).Element("FirstStart")), "yyyy-MM-dd", CultureInfo.InvariantCulture)
            Catch
                ' A damaged file counts as a used-up trial, so deleting its content gives no new days.
                Return Date.MinValue
            End Try
        End Function

        ''' <summary>Days left: TrialDays before the first start, 0 once the trial is over.</summary>
        Public Function DaysRemaining() As Integer
            Dim start = ReadStartDate()
            If Not start.HasValue Then Return TrialDays
            Dim used = (DateTime.Today - start.Value.Date).TotalDays
            ' A start date in the future (clock turned back) counts as over.
            If used < 0 Then Return 0
            Return CInt(Math.Max(0, TrialDays - used))
        End Function

        Public Function IsDemoAvailable() As Boolean
            Return DaysRemaining() > 0
        End Function

        ''' <summary>Records the first demo start; later starts keep the first date.</summary>
        Public Sub StartDemo()
            If File.Exists(DemoFilePath) Then Return
            Directory.CreateDirectory(Path.GetDirectoryName(DemoFilePath))
            Call New XElement("Demo", New XElement("FirstStart", DateTime.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))).Save(DemoFilePath)
        End Sub

    End Module
End Namespace
