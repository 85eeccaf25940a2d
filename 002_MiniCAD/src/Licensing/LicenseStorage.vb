Imports System.IO
Imports System.Xml.Linq

Namespace MiniCAD.Licensing
    ''' <summary>
    ''' The activated licence, kept in %APPDATA%\MiniCAD\license.xml (left out of configuration
    ''' packages, see ConfigurationPackage).
    ''' </summary>
    Public Module LicenseStorage

        ''' <summary>
        ''' The path is under the per-user roaming application data folder, so each Windows user has
        ''' a separate licence file, in the same MiniCAD folder as DemoManager's demo.xml.
        ''' </summary>
        Friend ReadOnly Property LicenseFilePath As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MiniCAD", "license.xml")
            End Get
        End Property

        ''' <summary>
        ''' Writes the whole file and replaces any earlier licence. Only LicenseString is read back
        ''' by this module; the other elements record the licence details as they stood at
        ''' activation.
        ''' </summary>
        Public Sub SaveLicense(licenseString As String, activatedOn As DateTime, ragioneSociale As String, dataFineLicenza As Date,
                               numeroLicenze As Integer, moduloOfferteMenu As Boolean, moduloGraficoASOfferte As Boolean,
                               moduloStampaOfferta As Boolean, moduloASofferteStandalone As Boolean)
            ' CreateDirectory does nothing when the folder already exists, so later saves pass
            ' through here without harm.
            Directory.CreateDirectory(Path.GetDirectoryName(LicenseFilePath))
            ' ActivatedOn uses the round-trip "o" format, which keeps time and offset.
            ' DataFineLicenza keeps only the day, in yyyy-MM-dd. The Boolean modules are written
            ' by XElement as true or false.
            Dim doc As New XElement("License",
                New XElement("LicenseString", licenseString),
                New XElement("ActivatedOn", activatedOn.ToString("o")),
                New XElement("RagioneSociale", ragioneSociale),
                New XElement("DataFineLicenza", dataFineLicenza.ToString("yyyy-MM-dd")),
                New XElement("NumeroLicenze", numeroLicenze),
                New XElement("ModuloOfferteMenu", moduloOfferteMenu),
                New XElement("ModuloGraficoASOfferte", moduloGraficoASOfferte),
                New XElement("ModuloStampaOfferta", moduloStampaOfferta),
                New XElement("ModuloASofferteStandalone", moduloASofferteStandalone))
            doc.Save(LicenseFilePath)
        End Sub

        ''' <summary>The stored licence string, or Nothing when none is stored or the file is unreadable.</summary>
        Public Function LoadLicenseString() As String
            ' The existence check sits inside the Try, so an access error while checking also ends
            ' in Nothing.
            Try
                If Not File.Exists(LicenseFilePath) Then Return Nothing
                ' A file without a LicenseString element gives Nothing through the
                ' XElement-to-String conversion. An empty element gives an empty string, which
                ' LicenseGate treats the same as no licence.
                Return CStr(XElement.Load(LicenseFilePath).Element("LicenseString"))
            Catch
                ' Malformed XML lands here, so a damaged file acts like no stored licence and
                ' LicenseGate shows the activation form again.
                Return Nothing
            End Try
        End Function

    End Module
End Namespace
