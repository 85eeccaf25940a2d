' Stand-in for DevExpress XtraReports (report, bands, designer form, preview) and its data access
' classes: only the members MiniCAD calls. The report engine is not rebuilt: the designer and the
' preview are a plain window that shows the report's name and the data bound to it, and the
' report file holds the report's settings as plain XML. Not DevExpress code.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Linq
Imports DevExpress.Drawing.Printing
Imports DevExpress.XtraReports.Localization
Imports DevExpress.XtraReports.UI

Namespace DevExpress.Drawing.Printing
    Public Enum DXPaperKind
        Custom = 0
        Letter = 1
        A3 = 8
        A4 = 9
    End Enum
End Namespace

Namespace DevExpress.DataAccess.ConnectionParameters
    Public Class CustomStringConnectionParameters
        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub
        Public Property ConnectionString As String
    End Class
End Namespace

Namespace DevExpress.DataAccess.Sql
    Public Class SqlDataSource
        Inherits Component
        Public Sub New(connectionName As String, connectionParameters As DevExpress.DataAccess.ConnectionParameters.CustomStringConnectionParameters)
            Me.ConnectionName = connectionName
            Me.ConnectionParameters = connectionParameters
        End Sub
        Public Property ConnectionName As String
        Public Property ConnectionParameters As DevExpress.DataAccess.ConnectionParameters.CustomStringConnectionParameters
    End Class
End Namespace

Namespace DevExpress.XtraReports.UI
    Public MustInherit Class Band
    End Class

    Public Class DetailBand
        Inherits Band
    End Class

    Public Class XtraReport
        Inherits Component

        Public ReadOnly Property Bands As New List(Of Band)()
        Public ReadOnly Property ComponentStorage As New List(Of Component)()
        Public Property DisplayName As String = ""
        Public Property PaperKind As DXPaperKind = DXPaperKind.Letter
        Public Property DataSource As Object
        Public Property DataMember As String = ""

        ''' <summary>
        ''' Writes only the name, paper kind, band type names and any SQL connection, in its own XML
        ''' that FromFile reads back, whereas the real SaveLayoutToXml writes the report's whole
        ''' layout.
        ''' </summary>
        Public Sub SaveLayoutToXml(path As String)
            Dim root As New XElement("XtraReport",
                New XAttribute("DisplayName", DisplayName),
                New XAttribute("PaperKind", PaperKind.ToString()),
                New XAttribute("Bands", String.Join(",", Bands.Select(Function(b) b.GetType().Name))))
            Dim sql = TryCast(DataSource, DevExpress.DataAccess.Sql.SqlDataSource)
            If sql IsNot Nothing Then
                root.Add(New XElement("SqlDataSource", New XAttribute("Name", sql.ConnectionName),
                                      New XAttribute("ConnectionString", If(sql.ConnectionParameters?.ConnectionString, ""))))
            End If
            root.Save(path)
        End Sub

        ''' <summary>
        ''' The loadState argument is ignored, and of the band names only DetailBand is rebuilt,
        ''' whereas the real FromFile restores every saved band and control.
        ''' </summary>
        Public Shared Function FromFile(path As String, loadState As Boolean) As XtraReport
            Dim root = XElement.Load(path)
            Dim report As New XtraReport With {
                .DisplayName = CStr(root.Attribute("DisplayName")),
                .PaperKind = CType([Enum].Parse(GetType(DXPaperKind), CStr(root.Attribute("PaperKind"))), DXPaperKind)}
            For Each name In CStr(root.Attribute("Bands")).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                If name = NameOf(DetailBand) Then report.Bands.Add(New DetailBand())
            Next
            Dim sql = root.Element("SqlDataSource")
            If sql IsNot Nothing Then
                Dim ds As New DevExpress.DataAccess.Sql.SqlDataSource(CStr(sql.Attribute("Name")),
                    New DevExpress.DataAccess.ConnectionParameters.CustomStringConnectionParameters(CStr(sql.Attribute("ConnectionString"))))
                report.ComponentStorage.Add(ds)
                report.DataSource = ds
            End If
            Return report
        End Function
    End Class

    ''' <summary>Shows a report's preview window.</summary>
    Public Class ReportPrintTool
        Implements IDisposable

        Private ReadOnly _report As XtraReport

        Public Sub New(report As XtraReport)
            _report = report
        End Sub

        Public Sub ShowPreviewDialog()
            Using f As New Form()
                ReportView.Fill(f, _report, False)
                f.ShowDialog()
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The plain window of the stand-in: the report's name, its paper and the bound data.</summary>
    Friend Module ReportView

        Friend Sub Fill(host As Form, report As XtraReport, designer As Boolean)
            host.Text = If(designer, ReportLocalizer.GetString(ReportStringId.Designer_Caption) & " - ", "") & report.DisplayName
            host.Size = New Size(900, 650)
            host.StartPosition = FormStartPosition.CenterParent
            Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                                               .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
            Dim header As New Label With {.Dock = DockStyle.Top, .Height = 48, .Font = New Font(host.Font.FontFamily, 12, FontStyle.Bold),
                                          .Text = report.DisplayName & "  (" & report.PaperKind.ToString() & ")"}
            Dim sql = TryCast(report.DataSource, DevExpress.DataAccess.Sql.SqlDataSource)
            ' The SQL source is never queried here, so only its connection name is shown, while a
            ' real preview runs the query and prints its rows.
            If sql IsNot Nothing Then
                header.Text &= Environment.NewLine & sql.ConnectionName
            ElseIf report.DataSource IsNot Nothing Then
                grid.DataSource = report.DataSource
                grid.DataMember = report.DataMember
            End If
            host.Controls.Add(grid)
            host.Controls.Add(header)
            If designer Then
                Dim tools As New ToolStrip With {.Dock = DockStyle.Top}
                Dim save As New ToolStripButton(ReportLocalizer.GetString(ReportStringId.Toolbar_SaveFile))
                AddHandler save.Click, Sub()
                                           Using dlg As New SaveFileDialog With {.Filter = "Report (*.repx)|*.repx", .InitialDirectory = Environment.CurrentDirectory,
                                                                                 .FileName = report.DisplayName & ".repx"}
                                               If dlg.ShowDialog(host) = DialogResult.OK Then report.SaveLayoutToXml(dlg.FileName)
                                           End Using
                                       End Sub
                tools.Items.Add(save)
                host.Controls.Add(tools)
            End If
        End Sub

    End Module
End Namespace

Namespace DevExpress.XtraReports.UserDesigner
    Public Class XRDesignFormEx
        Inherits Form

        Public Property SaveState As Boolean = True

        ''' <summary>
        ''' The lookAndFeel argument is ignored and no design surface is built, only the plain
        ''' window with a save button, unlike the real end-user designer.
        ''' </summary>
        Public Sub OpenReport(report As XtraReport, lookAndFeel As DevExpress.LookAndFeel.UserLookAndFeel)
            ReportView.Fill(Me, report, True)
        End Sub
    End Class
End Namespace
