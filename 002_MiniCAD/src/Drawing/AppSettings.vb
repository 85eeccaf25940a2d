' Keeps the application's settings in module-level fields and fills them lazily in three layers:
' the field defaults, then an administrator XML file beside the executable (root MiniCADSettings),
' then a per-user XML file in the application-data folder (root MiniCADUserSettings), so a value
' found in a later layer wins. Every public getter except UseAsOfferte first calls EnsureLoaded,
' which loads once per process, while the property setters only change the in-memory field. Values
' reach disk through the Save methods, each of which hands SaveUserXml a callback that edits only
' its own element of the user file. Database and AsOfferte connections are kept as named profile
' lists with one active profile, whose values are mirrored into separate fields.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml

Namespace MiniCAD.Drawing

    ''' <summary>
    ''' Shared helper that reads application settings from a
    ''' <c>MiniCAD.settings.xml</c> file placed next to the executable.
    ''' </summary>
    Public Module AppSettings

        ''' <summary>
        ''' Default layer name used for planimetric walls (2D view).
        ''' </summary>
        Private _wallLayer2D As String = "WALL-2D"

        ''' <summary>
        ''' Default layer name used for axonometric/3D walls (3D view).
        ''' </summary>
        Private _wallLayer3D As String = "WALL-3D"

        ''' <summary>
        ''' Stays Nothing until EnsureLoaded fills it with the built-in layer list, which a
        ''' DefaultLayers section in the administrator file may then replace; the user file never
        ''' changes it.
        ''' </summary>
        Private _defaultLayers As List(Of DefaultLayerDef) = Nothing
        ''' <summary>
        ''' Connection string of the active Database profile, mirrored out of _dbConnections so
        ''' readers need no list search; the Save, Activate and Delete methods and both loaders keep
        ''' it in step with _dbActiveName.
        ''' </summary>
        Private _dbConnectionString As String = String.Empty
        ''' <summary>
        ''' Active AsOfferte profile values; when that profile is in API mode the connection string
        ''' is empty and the base URL holds the address, otherwise the reverse.
        ''' </summary>
        Private _asOfferteConnectionString As String = String.Empty
        Private _asOfferteIsApiMode As Boolean = False
        Private _asOfferteApiBaseUrl As String = String.Empty
        ''' <summary>
        ''' Named Database profiles; names act as keys, and UpsertProfile updates the first profile
        ''' whose name matches rather than adding a duplicate.
        ''' </summary>
        Private _dbConnections As New List(Of ConnectionProfile)
        Private _dbActiveName As String = ""
        ''' <summary>
        ''' Named AsOfferte profiles, handled like _dbConnections but also carrying the API-mode
        ''' flag and base URL of each profile.
        ''' </summary>
        Private _asOfferteConnections As New List(Of ConnectionProfile)
        Private _asOfferteActiveName As String = ""
        ''' <summary>
        ''' Only the administrator file (AsOfferte/AliRootName) can replace this default; the user
        ''' file has no matching element.
        ''' </summary>
        Private _asOfferteRootName As String = "ALI"
        ''' <summary>
        ''' Base folders below are seeded from the administrator file and then overridden by the
        ''' user file; a blank or missing element keeps the earlier value.
        ''' </summary>
        Private _blocksBasePath As String = String.Empty
        Private _blocks3DBasePath As String = String.Empty
        Private _imagesBasePath As String = String.Empty
        Private _cartigliBasePath As String = String.Empty
        Private _schedeTecnicheBasePath As String = String.Empty
        Private _simboliEsecutiviBasePath As String = String.Empty
        Private _reportBannersBasePath As String = String.Empty
        ''' <summary>
        ''' Report banner selection is read only from the user file and written together by
        ''' SaveReportBannerSelection.
        ''' </summary>
        Private _reportBannerTopBanner As String = String.Empty
        Private _reportBannerBottomBanner As String = String.Empty
        Private _reportBannerBannerPgIni As String = String.Empty
        Private _reportBannerFirma As String = String.Empty
        Private _offertaReportFileName As String = String.Empty
        ''' <summary>
        ''' Read only from the user file's OpenAI/ApiKey element; a blank element leaves this empty.
        ''' </summary>
        Private _openAiApiKey As String = String.Empty
        Private _suppressNoOpenAiKeyWarning As Boolean = False
        Private _layerPresetsJson As String = String.Empty
        Private _updateBaseUrl As String = String.Empty
        Private _openAiBaseUrl As String = String.Empty
        ''' <summary>
        ''' Default prompt, used unless the administrator file has a non-blank AIPhotoReal/Prompt,
        ''' which replaces it whole.
        ''' </summary>
        Private _aiPhotoRealPrompt As String =
            "Trasforma questa vista 3D in un rendering fotorealistico. " &
            "Rispetta fedelmente la disposizione, le proporzioni e le distanze reciproche " &
            "di tutti gli oggetti presenti nell'immagine di riferimento — non aggiungere " &
            "né rimuovere elementi. " &
            "Il materiale di tutti i blocchi deve essere acciaio inox spazzolato, tipico " &
            "delle attrezzature da cucina industriale. " &
            "Illuminazione con faretti/luci spot dall'alto, ambiente professionale. " &
            "Aggiungi un muro di riferimento su cui i blocchi risultano appoggiati/allineati. " &
            "Includi una persona all'interno della scena per dare la scala dell'ambiente. " &
            "Stile fotorealistico, alta qualità, rendering architettonico professionale."
        ''' <summary>
        ''' Last selected node IDs, seeded from the administrator UI section, overridden by the user
        ''' UI section, and changed only through the two Save methods.
        ''' </summary>
        Private _catalogoLastNodeID As String = String.Empty
        Private _asOfferteLastNodeID As String = String.Empty
        ''' <summary>
        ''' Set by EnsureLoaded before it reads any file, so the load runs at most once even when it
        ''' fails part way.
        ''' </summary>
        Private _loaded As Boolean = False
        ''' <summary>
        ''' Nothing until UseAsOfferte first runs; it then caches the command-line result for the
        ''' rest of the process.
        ''' </summary>
        Private _useAsOfferte As Boolean? = Nothing

        ' --- UI Language ---
        Private _uiLanguage As String = String.Empty

        ''' <summary>
        ''' Loaders store the language trimmed and lower-cased, for example " IT " becomes "it"; the
        ''' setter stores the value as given and writes nothing to disk.
        ''' </summary>
        Public Property UILanguage As String
            Get
                EnsureLoaded()
                Return _uiLanguage
            End Get
            Set(value As String)
                _uiLanguage = value
            End Set
        End Property

        ''' <summary>Persists only the ''language'' user setting to the XML file.</summary>
        Public Sub SaveUILanguage(value As String)
            ' The new value goes into the shared UI element of the user file, next to the
            ' last-node IDs, which stay untouched.
            _uiLanguage = value
            SaveUserXml(Sub(xdoc, root)
                            Dim uiEl As XmlElement = TryCast(root.SelectSingleNode("UI"), XmlElement)
                            If uiEl Is Nothing Then uiEl = xdoc.CreateElement("UI") : root.AppendChild(uiEl)
                            SetXmlChild(xdoc, uiEl, "Language", value)
                        End Sub)
        End Sub


        ' --- Print settings ---
        Private _printDefaultScale As String = "1:50"
        ''' <summary>
        ''' Print defaults: scale text "1:50", fit to page on, no printer name, large-format filter
        ''' off, until a settings file overrides them.
        ''' </summary>
        Private _printDefaultFitToPage As Boolean = True
        Private _printDefaultPrinter As String = ""
        Private _printFilterLargeFormat As Boolean = False

        ''' <summary>
        ''' The four print properties load on read and change only memory on write;
        ''' SavePrintSettings stores them.
        ''' </summary>
        Public Property PrintDefaultScale As String
            Get
                EnsureLoaded()
                Return _printDefaultScale
            End Get
            Set(value As String)
                _printDefaultScale = value
            End Set
        End Property

        Public Property PrintDefaultFitToPage As Boolean
            Get
                EnsureLoaded()
                Return _printDefaultFitToPage
            End Get
            Set(value As Boolean)
                _printDefaultFitToPage = value
            End Set
        End Property

        Public Property PrintDefaultPrinter As String
            Get
                EnsureLoaded()
                Return _printDefaultPrinter
            End Get
            Set(value As String)
                _printDefaultPrinter = value
            End Set
        End Property

        Public Property PrintFilterLargeFormat As Boolean
            Get
                EnsureLoaded()
                Return _printFilterLargeFormat
            End Get
            Set(value As Boolean)
                _printFilterLargeFormat = value
            End Set
        End Property

        ''' <summary>
        ''' Writes all four current print fields at once, so callers set the properties first and
        ''' then call this. Booleans are written as "True" or "False", which Boolean.TryParse reads
        ''' back.
        ''' </summary>
        Public Sub SavePrintSettings()
            SaveUserXml(Sub(xdoc, root)
                            Dim printEl As XmlElement = TryCast(root.SelectSingleNode("Print"), XmlElement)
                            If printEl Is Nothing Then printEl = xdoc.CreateElement("Print") : root.AppendChild(printEl)
                            SetXmlChild(xdoc, printEl, "DefaultScale", _printDefaultScale)
                            SetXmlChild(xdoc, printEl, "DefaultFitToPage", _printDefaultFitToPage.ToString())
                            SetXmlChild(xdoc, printEl, "DefaultPrinter", _printDefaultPrinter)
                            SetXmlChild(xdoc, printEl, "FilterLargeFormat", _printFilterLargeFormat.ToString())
                        End Sub)
        End Sub

        ' --- Blocchi numerazione ---
        Private _nbPrefix As String = ""
        Private _nbSuffix As String = ""
        ''' <summary>
        ''' Colour is kept as a signed ARGB integer; an opaque colour has alpha 255 in the top byte,
        ''' so yellow is stored as -256.
        ''' </summary>
        Private _nbLabelColorArgb As Integer = System.Drawing.Color.Yellow.ToArgb()
        Private _nbFontName As String = "Arial"
        Private _nbBold As Boolean = False
        Private _nbItalic As Boolean = False
        ''' <summary>
        ''' Loaders accept only a text height above zero, so "0" or "-5" in a file leaves 200.0 in
        ''' place.
        ''' </summary>
        Private _nbTextHeight As Double = 200.0
        ''' <summary>
        ''' Loaders accept only a pad width from 1 to 5; a file value of 7 is ignored and the
        ''' earlier width stays.
        ''' </summary>
        Private _nbPadWidth As Integer = 1

        ''' <summary>
        ''' The number-block properties below load on first read and change only memory on write;
        ''' SaveNumberBlockSettings stores them.
        ''' </summary>
        Public Property NumberBlockPrefix As String
            Get
                EnsureLoaded() : Return _nbPrefix
            End Get
            Set(value As String)
                _nbPrefix = value
            End Set
        End Property

        Public Property NumberBlockSuffix As String
            Get
                EnsureLoaded() : Return _nbSuffix
            End Get
            Set(value As String)
                _nbSuffix = value
            End Set
        End Property

        Public Property NumberBlockLabelColorArgb As Integer
            Get
                EnsureLoaded() : Return _nbLabelColorArgb
            End Get
            Set(value As Integer)
                _nbLabelColorArgb = value
            End Set
        End Property

        Public Property NumberBlockFontName As String
            Get
                EnsureLoaded() : Return _nbFontName
            End Get
            Set(value As String)
                _nbFontName = value
            End Set
        End Property

        Public Property NumberBlockBold As Boolean
            Get
                EnsureLoaded() : Return _nbBold
            End Get
            Set(value As Boolean)
                _nbBold = value
            End Set
        End Property

        Public Property NumberBlockItalic As Boolean
            Get
                EnsureLoaded() : Return _nbItalic
            End Get
            Set(value As Boolean)
                _nbItalic = value
            End Set
        End Property

        Public Property NumberBlockTextHeight As Double
            Get
                EnsureLoaded() : Return _nbTextHeight
            End Get
            Set(value As Double)
                _nbTextHeight = value
            End Set
        End Property

        Public Property NumberBlockPadWidth As Integer
            Get
                EnsureLoaded() : Return _nbPadWidth
            End Get
            Set(value As Integer)
                _nbPadWidth = value
            End Set
        End Property

        ''' <summary>
        ''' Numbers are written with the invariant culture, so a height of 250.5 is stored as
        ''' "250.5" even where the current culture writes "250,5", which keeps it readable by the
        ''' invariant parse in both loaders.
        ''' </summary>
        Public Sub SaveNumberBlockSettings()
            SaveUserXml(Sub(xdoc, root)
                            Dim nbEl As XmlElement = TryCast(root.SelectSingleNode("NumberBlock"), XmlElement)
                            If nbEl Is Nothing Then nbEl = xdoc.CreateElement("NumberBlock") : root.AppendChild(nbEl)
                            SetXmlChild(xdoc, nbEl, "Prefix", _nbPrefix)
                            SetXmlChild(xdoc, nbEl, "Suffix", _nbSuffix)
                            SetXmlChild(xdoc, nbEl, "LabelColorArgb", _nbLabelColorArgb.ToString())
                            SetXmlChild(xdoc, nbEl, "FontName", _nbFontName)
                            SetXmlChild(xdoc, nbEl, "Bold", _nbBold.ToString())
                            SetXmlChild(xdoc, nbEl, "Italic", _nbItalic.ToString())
                            SetXmlChild(xdoc, nbEl, "TextHeight", _nbTextHeight.ToString(System.Globalization.CultureInfo.InvariantCulture))
                            SetXmlChild(xdoc, nbEl, "PadWidth", _nbPadWidth.ToString(System.Globalization.CultureInfo.InvariantCulture))
                        End Sub)
        End Sub

        ''' <summary>
        ''' Finds the first child element with the given name under parent, creating and appending
        ''' one when none exists, then replaces its whole content with value as text; every Save
        ''' method builds its element through this.
        ''' </summary>
        Private Sub SetXmlChild(xdoc As XmlDocument, parent As XmlElement, tag As String, value As String)
            Dim el As XmlElement = TryCast(parent.SelectSingleNode(tag), XmlElement)
            If el Is Nothing Then el = xdoc.CreateElement(tag) : parent.AppendChild(el)
            el.InnerText = value
        End Sub

        ''' <summary>
        ''' Base-path properties below share one pattern: the getter loads first, the setter only
        ''' changes memory, and a matching Save method writes the user file.
        ''' </summary>
        Public Property BlocksBasePath As String
            Get
                EnsureLoaded()
                Return _blocksBasePath
            End Get
            Set(value As String)
                _blocksBasePath = value
            End Set
        End Property

        Public Property Blocks3DBasePath As String
            Get
                EnsureLoaded()
                Return _blocks3DBasePath
            End Get
            Set(value As String)
                _blocks3DBasePath = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the 3D block folder as Blocks3D/BasePath in the user file, the element
        ''' LoadUserOverrides reads back.
        ''' </summary>
        Public Sub SaveBlocks3DBasePath(value As String)
            _blocks3DBasePath = value
            SaveUserXml(Sub(xdoc, root)
                            Dim b3dEl As XmlElement = TryCast(root.SelectSingleNode("Blocks3D"), XmlElement)
                            If b3dEl Is Nothing Then b3dEl = xdoc.CreateElement("Blocks3D") : root.AppendChild(b3dEl)
                            SetXmlChild(xdoc, b3dEl, "BasePath", value)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Saved as Images/ImagesPath, not BasePath, matching the element name both loaders look
        ''' for.
        ''' </summary>
        Public Property ImagesBasePath As String
            Get
                EnsureLoaded()
                Return _imagesBasePath
            End Get
            Set(value As String)
                _imagesBasePath = value
            End Set
        End Property

        ''' <summary>
        ''' Same pattern as BlocksBasePath; saved under Cartigli/BasePath.
        ''' </summary>
        Public Property CartigliBasePath As String
            Get
                EnsureLoaded()
                Return _cartigliBasePath
            End Get
            Set(value As String)
                _cartigliBasePath = value
            End Set
        End Property

        ''' <summary>
        ''' Same pattern; saved under SchedeTecniche/BasePath.
        ''' </summary>
        Public Property SchedeTecnicheBasePath As String
            Get
                EnsureLoaded()
                Return _schedeTecnicheBasePath
            End Get
            Set(value As String)
                _schedeTecnicheBasePath = value
            End Set
        End Property

        ''' <summary>
        ''' Same pattern; saved under SimboliEsecutivi/BasePath.
        ''' </summary>
        Public Property SimboliEsecutiviBasePath As String
            Get
                EnsureLoaded()
                Return _simboliEsecutiviBasePath
            End Get
            Set(value As String)
                _simboliEsecutiviBasePath = value
            End Set
        End Property

        ''' <summary>
        ''' Shares the ReportBanners element of the user file with the four banner selections below
        ''' it.
        ''' </summary>
        Public Property ReportBannersBasePath As String
            Get
                EnsureLoaded()
                Return _reportBannersBasePath
            End Get
            Set(value As String)
                _reportBannersBasePath = value
            End Set
        End Property

        ''' <summary>
        ''' The four banner selections are written together by SaveReportBannerSelection; unlike the
        ''' base paths, an empty stored value does replace the earlier one on load.
        ''' </summary>
        Public Property ReportBannerTopBanner As String
            Get
                EnsureLoaded()
                Return _reportBannerTopBanner
            End Get
            Set(value As String)
                _reportBannerTopBanner = value
            End Set
        End Property

        Public Property ReportBannerBottomBanner As String
            Get
                EnsureLoaded()
                Return _reportBannerBottomBanner
            End Get
            Set(value As String)
                _reportBannerBottomBanner = value
            End Set
        End Property

        Public Property ReportBannerBannerPgIni As String
            Get
                EnsureLoaded()
                Return _reportBannerBannerPgIni
            End Get
            Set(value As String)
                _reportBannerBannerPgIni = value
            End Set
        End Property

        Public Property ReportBannerFirma As String
            Get
                EnsureLoaded()
                Return _reportBannerFirma
            End Get
            Set(value As String)
                _reportBannerFirma = value
            End Set
        End Property

        ''' <summary>
        ''' Saved under OffertaReport/FileName; a blank stored value leaves this empty on load.
        ''' </summary>
        Public Property OffertaReportFileName As String
            Get
                EnsureLoaded()
                Return _offertaReportFileName
            End Get
            Set(value As String)
                _offertaReportFileName = value
            End Set
        End Property

        ''' <summary>
        ''' The setter changes only memory; SaveOpenAiApiKey is the way to keep a key across
        ''' restarts.
        ''' </summary>
        Public Property OpenAiApiKey As String
            Get
                EnsureLoaded()
                Return _openAiApiKey
            End Get
            Set(value As String)
                _openAiApiKey = value
            End Set
        End Property

        ''' <summary>
        ''' Update server address (Updates/BaseUrl in the user file); empty means the built-in
        ''' address of UpdateChecker.
        ''' </summary>
        Public ReadOnly Property UpdateBaseUrl As String
            Get
                ' Read from the user file only and never written by this module, so the value is
                ' whatever the user file holds, trimmed.
                EnsureLoaded()
                Return _updateBaseUrl
            End Get
        End Property

        ''' <summary>
        ''' OpenAI API address (OpenAI/BaseUrl in the user file); empty means the built-in address
        ''' of OpenAIImage.
        ''' </summary>
        Public ReadOnly Property OpenAiBaseUrl As String
            Get
                ' Read from OpenAI/BaseUrl in the user file and never written here; an empty
                ' element gives an empty string.
                EnsureLoaded()
                Return _openAiBaseUrl
            End Get
        End Property

        ''' <summary>
        ''' Stored by SaveSuppressNoOpenAiKeyWarning under OpenAI/SuppressNoKeyWarning; only a value
        ''' Boolean.TryParse accepts changes it on load.
        ''' </summary>
        Public Property SuppressNoOpenAiKeyWarning As Boolean
            Get
                EnsureLoaded()
                Return _suppressNoOpenAiKeyWarning
            End Get
            Set(value As Boolean)
                _suppressNoOpenAiKeyWarning = value
            End Set
        End Property

        ''' <summary>
        ''' The layer presets as JSON (see LayerPresets); empty until saved. Changed only through
        ''' SaveLayerPresetsJson.
        ''' </summary>
        Public ReadOnly Property LayerPresetsJson As String
            Get
                ' Kept exactly as stored, without trimming, so the JSON text round-trips
                ' unchanged.
                EnsureLoaded()
                Return _layerPresetsJson
            End Get
        End Property

        ''' <summary>
        ''' Changed only through SaveCatalogoLastNodeID, which also writes the user file.
        ''' </summary>
        Public ReadOnly Property CatalogoLastNodeID As String
            Get
                EnsureLoaded()
                Return _catalogoLastNodeID
            End Get
        End Property

        ''' <summary>
        ''' Changed only through SaveAsOfferteLastNodeID, which also writes the user file.
        ''' </summary>
        Public ReadOnly Property AsOfferteLastNodeID As String
            Get
                EnsureLoaded()
                Return _asOfferteLastNodeID
            End Get
        End Property

        ''' <summary>
        ''' The active Database profile's connection string, or an administrator legacy string when
        ''' no user profiles exist.
        ''' </summary>
        Public ReadOnly Property DatabaseConnectionString As String
            Get
                EnsureLoaded()
                Return _dbConnectionString
            End Get
        End Property

        ''' <summary>
        ''' Returns the live list typed as read-only; the Save, Activate and Delete methods are the
        ''' ones that change it.
        ''' </summary>
        Public ReadOnly Property DatabaseConnections As IReadOnlyList(Of ConnectionProfile)
            Get
                EnsureLoaded()
                Return _dbConnections
            End Get
        End Property

        ''' <summary>
        ''' Name of the active Database profile; "Predefinita" when it came from a single connection
        ''' string in either settings file.
        ''' </summary>
        Public ReadOnly Property DatabaseActiveConnectionName As String
            Get
                EnsureLoaded()
                Return _dbActiveName
            End Get
        End Property

        ''' <summary>
        ''' Adds the profile, or overwrites one with the same name, makes it active and rewrites the
        ''' user file; for example saving "Office" with a new string replaces the old Office entry
        ''' instead of adding a second one.
        ''' </summary>
        Public Sub SaveDatabaseConnectionProfile(name As String, connectionString As String)
            EnsureLoaded()
            UpsertProfile(_dbConnections, name, connectionString)
            _dbConnectionString = connectionString
            _dbActiveName = name
            PersistConnectionProfiles()
        End Sub

        ''' <summary>
        ''' An unknown name returns before anything changes, so neither memory nor the file is
        ''' touched.
        ''' </summary>
        Public Sub ActivateDatabaseConnection(name As String)
            EnsureLoaded()
            Dim p = _dbConnections.FirstOrDefault(Function(x) x.Name = name)
            If p Is Nothing Then Return
            _dbConnectionString = p.ConnectionString
            _dbActiveName = name
            PersistConnectionProfiles()
        End Sub

        ''' <summary>
        ''' Deleting the active profile makes the first remaining one active; with profiles A, B, C
        ''' and B active, deleting B leaves A active. With none left, name and string become empty.
        ''' Deleting an inactive name changes no active field.
        ''' </summary>
        Public Sub DeleteDatabaseConnectionProfile(name As String)
            EnsureLoaded()
            _dbConnections.RemoveAll(Function(x) x.Name = name)
            If _dbActiveName = name Then
                _dbActiveName = If(_dbConnections.Count > 0, _dbConnections(0).Name, "")
                _dbConnectionString = If(_dbConnections.Count > 0, _dbConnections(0).ConnectionString, "")
            End If
            PersistConnectionProfiles()
        End Sub


        ''' <summary>
        ''' Empty while the active AsOfferte profile is in API mode, since that mode stores no
        ''' connection string.
        ''' </summary>
        Public ReadOnly Property AsOfferteConnectionString As String
            Get
                EnsureLoaded()
                Return _asOfferteConnectionString
            End Get
        End Property

        ''' <summary>True se il profilo attivo usa API REST.</summary>
        Public ReadOnly Property AsOfferteUsesApi As Boolean
            Get
                ' Mirrors the IsApiMode flag of the active AsOfferte profile.
                EnsureLoaded()
                Return _asOfferteIsApiMode
            End Get
        End Property

        ''' <summary>
        ''' Holds a value only while the active AsOfferte profile is in API mode.
        ''' </summary>
        Public ReadOnly Property AsOfferteApiBaseUrl As String
            Get
                EnsureLoaded()
                Return _asOfferteApiBaseUrl
            End Get
        End Property

        ''' <summary>
        ''' Live list of AsOfferte profiles typed as read-only, changed through the Save, Activate
        ''' and Delete methods.
        ''' </summary>
        Public ReadOnly Property AsOfferteConnections As IReadOnlyList(Of ConnectionProfile)
            Get
                EnsureLoaded()
                Return _asOfferteConnections
            End Get
        End Property

        Public ReadOnly Property AsOfferteActiveConnectionName As String
            Get
                EnsureLoaded()
                Return _asOfferteActiveName
            End Get
        End Property


        ''' <summary>
        ''' Always stores a plain connection profile: a same-named profile that was in API mode is
        ''' turned back into one, because UpsertProfile resets its API fields to their defaults.
        ''' </summary>
        Public Sub SaveAsOfferteConnectionProfile(name As String, connectionString As String)
            EnsureLoaded()
            UpsertProfile(_asOfferteConnections, name, connectionString)
            _asOfferteConnectionString = connectionString
            _asOfferteIsApiMode = False
            _asOfferteApiBaseUrl = ""
            _asOfferteActiveName = name
            PersistConnectionProfiles()
        End Sub

        ''' <summary>Salva un profilo API REST e lo attiva.</summary>
        Public Sub SaveAsOfferteConnectionProfileApi(name As String, apiBaseUrl As String)
            ' Stores an API profile with an empty connection string and makes it active, switching
            ' the mirrored fields to API mode.
            EnsureLoaded()
            UpsertProfile(_asOfferteConnections, name, "", True, apiBaseUrl)
            _asOfferteConnectionString = ""
            _asOfferteIsApiMode = True
            _asOfferteApiBaseUrl = apiBaseUrl
            _asOfferteActiveName = name
            PersistConnectionProfiles()
        End Sub

        ''' <summary>
        ''' Copies all three values of the named profile into the active fields, so switching from
        ''' an API profile to a plain one clears the base URL; an unknown name does nothing.
        ''' </summary>
        Public Sub ActivateAsOfferteConnection(name As String)
            EnsureLoaded()
            Dim p = _asOfferteConnections.FirstOrDefault(Function(x) x.Name = name)
            If p Is Nothing Then Return
            _asOfferteConnectionString = p.ConnectionString
            _asOfferteIsApiMode = p.IsApiMode
            _asOfferteApiBaseUrl = p.ApiBaseUrl
            _asOfferteActiveName = name
            PersistConnectionProfiles()
        End Sub

        ''' <summary>
        ''' Like the Database delete, except the first remaining profile also hands over its API
        ''' flag and base URL; with none left, API mode turns off.
        ''' </summary>
        Public Sub DeleteAsOfferteConnectionProfile(name As String)
            EnsureLoaded()
            _asOfferteConnections.RemoveAll(Function(x) x.Name = name)
            If _asOfferteActiveName = name Then
                Dim first = If(_asOfferteConnections.Count > 0, _asOfferteConnections(0), Nothing)
                _asOfferteActiveName = If(first IsNot Nothing, first.Name, "")
                _asOfferteConnectionString = If(first IsNot Nothing, first.ConnectionString, "")
                _asOfferteIsApiMode = (first IsNot Nothing AndAlso first.IsApiMode)
                _asOfferteApiBaseUrl = If(first IsNot Nothing, first.ApiBaseUrl, "")
            End If
            PersistConnectionProfiles()
        End Sub

        ''' <summary>
        ''' Fills a profile list from one section of the user file. When the section has Connection
        ''' elements they replace the list; otherwise a non-blank legacy ConnectionString element
        ''' becomes a "Predefinita" profile. setActive receives the chosen profile's name,
        ''' connection string, API flag and base URL.
        ''' </summary>
        Private Sub LoadConnectionsSection(xdoc As XmlDocument,
                                           sectionTag As String,
                                           list As List(Of ConnectionProfile),
                                           setActive As Action(Of String, String, Boolean, String))
            Dim nodes = xdoc.SelectNodes($"/MiniCADUserSettings/{sectionTag}/Connections/Connection")
            ' Clearing here discards any "Predefinita" profile the administrator file added, so a
            ' user list always wins over the administrator string.
            If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
                list.Clear()
                For Each nd As XmlNode In nodes
                    Dim nameAttr = nd.Attributes("name")
                    ' A Connection without a usable name attribute is skipped; if every one is
                    ' skipped the list stays empty, setActive is not called, and the active fields
                    ' keep what the administrator file gave them.
                    If nameAttr Is Nothing OrElse String.IsNullOrWhiteSpace(nameAttr.Value) Then Continue For
                    Dim apiModeAttr = nd.Attributes("apiMode")
                    ' API mode is on only for the text "true", the form WriteConnectionsSection
                    ' writes; a missing attribute means a plain connection.
                    Dim isApi As Boolean = (apiModeAttr IsNot Nothing AndAlso apiModeAttr.Value = "true")
                    Dim baseUrlAttr = nd.Attributes("apiBaseUrl")
                    Dim baseUrl As String = If(baseUrlAttr IsNot Nothing, baseUrlAttr.Value, "")
                    list.Add(New ConnectionProfile() With {.Name = nameAttr.Value.Trim(),
                                                           .ConnectionString = nd.InnerText,
                                                           .IsApiMode = isApi,
                                                           .ApiBaseUrl = baseUrl})
                Next
                ' The stored ActiveName selects the active profile; when it names no listed
                ' profile, for example "Office" after that profile vanished, the first listed
                ' profile is used.
                Dim activeNameNode = xdoc.SelectSingleNode($"/MiniCADUserSettings/{sectionTag}/ActiveName")
                Dim activeName As String = If(activeNameNode IsNot Nothing, activeNameNode.InnerText.Trim(), "")
                Dim active As ConnectionProfile = list.FirstOrDefault(Function(p) p.Name = activeName)
                If active Is Nothing AndAlso list.Count > 0 Then active = list(0)
                If active IsNot Nothing Then setActive(active.Name, active.ConnectionString, active.IsApiMode, active.ApiBaseUrl)
            Else
                ' Legacy layout: a single ConnectionString under the section. It is upserted so a
                ' same-named administrator profile is updated rather than duplicated.
                Dim legacyNode = xdoc.SelectSingleNode($"/MiniCADUserSettings/{sectionTag}/ConnectionString")
                If legacyNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(legacyNode.InnerText) Then
                    Dim raw = legacyNode.InnerText.Trim()
                    UpsertProfile(list, "Predefinita", raw)
                    setActive("Predefinita", raw, False, "")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Matches on the exact name; the optional parameters mean a call without them resets the
        ''' API flag and base URL of an existing profile, as SaveAsOfferteConnectionProfile relies
        ''' on.
        ''' </summary>
        Private Sub UpsertProfile(list As List(Of ConnectionProfile),
                                  name As String, connStr As String,
                                  Optional isApiMode As Boolean = False,
                                  Optional apiBaseUrl As String = "")
            Dim existing = list.FirstOrDefault(Function(x) x.Name = name)
            If existing IsNot Nothing Then
                existing.ConnectionString = connStr
                existing.IsApiMode = isApiMode
                existing.ApiBaseUrl = apiBaseUrl
            Else
                list.Add(New ConnectionProfile() With {.Name = name,
                                                       .ConnectionString = connStr,
                                                       .IsApiMode = isApiMode,
                                                       .ApiBaseUrl = apiBaseUrl})
            End If
        End Sub

        ''' <summary>
        ''' Both sections are rewritten on every profile change, so a Database edit also stores the
        ''' current AsOfferte list and the other way round.
        ''' </summary>
        Private Sub PersistConnectionProfiles()
            SaveUserXml(Sub(xdoc, root)
                            WriteConnectionsSection(xdoc, root, "Database", _dbConnections, _dbActiveName)
                            WriteConnectionsSection(xdoc, root, "AsOfferteDatabase", _asOfferteConnections, _asOfferteActiveName)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Rebuilds the section from memory instead of patching it: the old element is removed, so
        ''' a legacy ConnectionString child disappears after the first save and the file holds only
        ''' ActiveName and Connections.
        ''' </summary>
        Private Sub WriteConnectionsSection(xdoc As XmlDocument, root As XmlElement,
                                            sectionTag As String,
                                            list As List(Of ConnectionProfile),
                                            activeName As String)
            Dim existing = root.SelectSingleNode(sectionTag)
            If existing IsNot Nothing Then root.RemoveChild(existing)
            Dim sectionEl = xdoc.CreateElement(sectionTag)
            root.AppendChild(sectionEl)
            SetXmlChild(xdoc, sectionEl, "ActiveName", activeName)
            Dim connsEl = xdoc.CreateElement("Connections")
            sectionEl.AppendChild(connsEl)
            For Each p In list
                Dim ce = xdoc.CreateElement("Connection")
                ce.SetAttribute("name", p.Name)
                ' API attributes are written only for API profiles, and the loader reads a missing
                ' apiMode attribute as a plain connection.
                If p.IsApiMode Then
                    ce.SetAttribute("apiMode", "true")
                    ce.SetAttribute("apiBaseUrl", p.ApiBaseUrl)
                End If
                ' The connection string is the element text, empty for API profiles; the loader
                ' reads it back untrimmed.
                ce.InnerText = p.ConnectionString
                connsEl.AppendChild(ce)
            Next
        End Sub

        ''' <summary>
        ''' Taken from the administrator file only; "ALI" when that file does not set it.
        ''' </summary>
        Public ReadOnly Property AsOfferteRootName As String
            Get
                EnsureLoaded()
                Return _asOfferteRootName
            End Get
        End Property


        ''' <summary>
        ''' Comes from the command line, not from either settings file, so it needs no EnsureLoaded.
        ''' The /ASOFFERTE switch matches in any letter case, and the answer is cached after the
        ''' first read.
        ''' </summary>
        Public ReadOnly Property UseAsOfferte As Boolean
            Get
                If Not _useAsOfferte.HasValue Then
                    Dim args = Environment.GetCommandLineArgs()
                    _useAsOfferte = args.Any(Function(a) a.Equals("/ASOFFERTE", StringComparison.OrdinalIgnoreCase))
                End If
                Return _useAsOfferte.Value
            End Get
        End Property

        ''' <summary>
        ''' True only when the Database connection string and the block, 3D block and image folders
        ''' are all non-blank; the other paths and the AsOfferte connection are not checked.
        ''' </summary>
        Public ReadOnly Property IsConfigured As Boolean
            Get
                EnsureLoaded()
                Return Not String.IsNullOrWhiteSpace(_dbConnectionString) AndAlso
                       Not String.IsNullOrWhiteSpace(_blocksBasePath) AndAlso
                       Not String.IsNullOrWhiteSpace(_blocks3DBasePath) AndAlso
                       Not String.IsNullOrWhiteSpace(_imagesBasePath)
            End Get
        End Property

        ''' <summary>
        ''' Either the built-in prompt or the non-blank administrator replacement.
        ''' </summary>
        Public ReadOnly Property AIPhotoRealPrompt As String
            Get
                EnsureLoaded()
                Return _aiPhotoRealPrompt
            End Get
        End Property

        ''' <summary>
        ''' Name of the layer to apply to 2D/planimetric walls.
        ''' </summary>
        Public ReadOnly Property WallLayer2D As String
            Get
                EnsureLoaded()
                Return _wallLayer2D
            End Get
        End Property

        ''' <summary>
        ''' Name of the layer to apply to axonometric/3D walls.
        ''' </summary>
        Public ReadOnly Property WallLayer3D As String
            Get
                EnsureLoaded()
                Return _wallLayer3D
            End Get
        End Property

        ''' <summary>
        ''' Never Nothing once loaded; it may be empty when the administrator file lists layers that
        ''' all lack a name.
        ''' </summary>
        Public ReadOnly Property DefaultLayers As IReadOnlyList(Of DefaultLayerDef)
            Get
                EnsureLoaded()
                Return _defaultLayers
            End Get
        End Property

        ''' <summary>
        ''' Writes into the shared UI element, leaving Language and the catalogue node ID in place.
        ''' </summary>
        Public Sub SaveAsOfferteLastNodeID(value As String)
            _asOfferteLastNodeID = value
            SaveUserXml(Sub(xdoc, root)
                            Dim uiEl As XmlElement = TryCast(root.SelectSingleNode("UI"), XmlElement)
                            If uiEl Is Nothing Then uiEl = xdoc.CreateElement("UI") : root.AppendChild(uiEl)
                            SetXmlChild(xdoc, uiEl, "AsOfferteLastNodeID", value)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Same UI element as the other last-node ID, under the CatalogoLastNodeID child.
        ''' </summary>
        Public Sub SaveCatalogoLastNodeID(value As String)
            _catalogoLastNodeID = value
            SaveUserXml(Sub(xdoc, root)
                            Dim uiEl As XmlElement = TryCast(root.SelectSingleNode("UI"), XmlElement)
                            If uiEl Is Nothing Then uiEl = xdoc.CreateElement("UI") : root.AppendChild(uiEl)
                            SetXmlChild(xdoc, uiEl, "CatalogoLastNodeID", value)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Saved as Blocks/BasePath in the user file, which LoadUserOverrides prefers over the
        ''' administrator path when non-blank.
        ''' </summary>
        Public Sub SaveBlocksBasePath(value As String)
            _blocksBasePath = value
            SaveUserXml(Sub(xdoc, root)
                            Dim blocksEl As XmlElement = TryCast(root.SelectSingleNode("Blocks"), XmlElement)
                            If blocksEl Is Nothing Then blocksEl = xdoc.CreateElement("Blocks") : root.AppendChild(blocksEl)
                            SetXmlChild(xdoc, blocksEl, "BasePath", value)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Uses the ImagesPath child under Images, the same name both loaders read.
        ''' </summary>
        Public Sub SaveImagesBasePath(value As String)
            _imagesBasePath = value
            SaveUserXml(Sub(xdoc, root)
                            Dim imagesEl As XmlElement = TryCast(root.SelectSingleNode("Images"), XmlElement)
                            If imagesEl Is Nothing Then imagesEl = xdoc.CreateElement("Images") : root.AppendChild(imagesEl)
                            SetXmlChild(xdoc, imagesEl, "ImagesPath", value)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Saved as Cartigli/BasePath.
        ''' </summary>
        Public Sub SaveCartigliBasePath(value As String)
            _cartigliBasePath = value
            SaveUserXml(Sub(xdoc, root)
                            Dim cartEl As XmlElement = TryCast(root.SelectSingleNode("Cartigli"), XmlElement)
                            If cartEl Is Nothing Then cartEl = xdoc.CreateElement("Cartigli") : root.AppendChild(cartEl)
                            SetXmlChild(xdoc, cartEl, "BasePath", value)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Saved as SchedeTecniche/BasePath.
        ''' </summary>
        Public Sub SaveSchedeTecnicheBasePath(value As String)
            _schedeTecnicheBasePath = value
            SaveUserXml(Sub(xdoc, root)
                            Dim stEl As XmlElement = TryCast(root.SelectSingleNode("SchedeTecniche"), XmlElement)
                            If stEl Is Nothing Then stEl = xdoc.CreateElement("SchedeTecniche") : root.AppendChild(stEl)
                            SetXmlChild(xdoc, stEl, "BasePath", value)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Saved as SimboliEsecutivi/BasePath.
        ''' </summary>
        Public Sub SaveSimboliEsecutiviBasePath(value As String)
            _simboliEsecutiviBasePath = value
            SaveUserXml(Sub(xdoc, root)
                            Dim seEl As XmlElement = TryCast(root.SelectSingleNode("SimboliEsecutivi"), XmlElement)
                            If seEl Is Nothing Then seEl = xdoc.CreateElement("SimboliEsecutivi") : root.AppendChild(seEl)
                            SetXmlChild(xdoc, seEl, "BasePath", value)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Writes only the BasePath child, so a banner selection already stored in the same element
        ''' survives.
        ''' </summary>
        Public Sub SaveReportBannersBasePath(value As String)
            _reportBannersBasePath = value
            SaveUserXml(Sub(xdoc, root)
                            Dim reportBannersEl As XmlElement = TryCast(root.SelectSingleNode("ReportBanners"), XmlElement)
                            If reportBannersEl Is Nothing Then reportBannersEl = xdoc.CreateElement("ReportBanners") : root.AppendChild(reportBannersEl)
                            SetXmlChild(xdoc, reportBannersEl, "BasePath", value)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Sets all four fields first, then writes them into the ReportBanners element beside
        ''' BasePath; empty strings are written as empty elements and load back as empty.
        ''' </summary>
        Public Sub SaveReportBannerSelection(topBanner As String, bottomBanner As String, bannerPgIni As String, firma As String)
            _reportBannerTopBanner = topBanner
            _reportBannerBottomBanner = bottomBanner
            _reportBannerBannerPgIni = bannerPgIni
            _reportBannerFirma = firma
            SaveUserXml(Sub(xdoc, root)
                            Dim reportBannersEl As XmlElement = TryCast(root.SelectSingleNode("ReportBanners"), XmlElement)
                            If reportBannersEl Is Nothing Then reportBannersEl = xdoc.CreateElement("ReportBanners") : root.AppendChild(reportBannersEl)
                            SetXmlChild(xdoc, reportBannersEl, "TopBanner", topBanner)
                            SetXmlChild(xdoc, reportBannersEl, "BottomBanner", bottomBanner)
                            SetXmlChild(xdoc, reportBannersEl, "BannerPgIni", bannerPgIni)
                            SetXmlChild(xdoc, reportBannersEl, "Firma", firma)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Saved as OffertaReport/FileName; an empty name is written but on load leaves the field
        ''' empty anyway.
        ''' </summary>
        Public Sub SaveOffertaReportFileName(value As String)
            _offertaReportFileName = value
            SaveUserXml(Sub(xdoc, root)
                            Dim offertaEl As XmlElement = TryCast(root.SelectSingleNode("OffertaReport"), XmlElement)
                            If offertaEl Is Nothing Then offertaEl = xdoc.CreateElement("OffertaReport") : root.AppendChild(offertaEl)
                            SetXmlChild(xdoc, offertaEl, "FileName", value)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Shares the OpenAI element with SuppressNoKeyWarning and BaseUrl, which stay untouched.
        ''' </summary>
        Public Sub SaveOpenAiApiKey(value As String)
            _openAiApiKey = value
            SaveUserXml(Sub(xdoc, root)
                            Dim el As XmlElement = TryCast(root.SelectSingleNode("OpenAI"), XmlElement)
                            If el Is Nothing Then el = xdoc.CreateElement("OpenAI") : root.AppendChild(el)
                            SetXmlChild(xdoc, el, "ApiKey", value)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Written as "True" or "False" in the OpenAI element, the form Boolean.TryParse reads
        ''' back.
        ''' </summary>
        Public Sub SaveSuppressNoOpenAiKeyWarning(value As Boolean)
            _suppressNoOpenAiKeyWarning = value
            SaveUserXml(Sub(xdoc, root)
                            Dim el As XmlElement = TryCast(root.SelectSingleNode("OpenAI"), XmlElement)
                            If el Is Nothing Then el = xdoc.CreateElement("OpenAI") : root.AppendChild(el)
                            SetXmlChild(xdoc, el, "SuppressNoKeyWarning", value.ToString())
                        End Sub)
        End Sub


        ''' <summary>
        ''' LayerPresets is a direct child of the root; the JSON is stored as element text, so XML
        ''' escaping keeps quotes and brackets intact.
        ''' </summary>
        Public Sub SaveLayerPresetsJson(value As String)
            _layerPresetsJson = value
            SaveUserXml(Sub(xdoc, root) SetXmlChild(xdoc, root, "LayerPresets", value))
        End Sub

        ''' <summary>
        ''' The user file lives in a MiniCAD folder under the roaming application-data folder, apart
        ''' from the administrator file beside the executable.
        ''' </summary>
        Private Function UserSettingsPath() As String
            Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MiniCAD")
            Return Path.Combine(dir, "appsettings.xml")
        End Function

        ''' <summary>
        ''' Reloads the existing user file and lets populate edit only its own section, so values
        ''' written by other Save methods are kept. Without a file, a new MiniCADUserSettings root
        ''' is created. Any I/O or XML error is shown to the user. The field the caller set beforehand
        ''' still holds for this session but may be absent after restart.
        ''' </summary>
        Private Sub SaveUserXml(populate As Action(Of XmlDocument, XmlElement))
            Try
                Dim settingsFile = UserSettingsPath()
                Dim dir = Path.GetDirectoryName(settingsFile)
                ' The folder may not exist on a first save, so it is created before any load or
                ' write.
                If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
                Dim xdoc As New XmlDocument()
                ' Loading the existing file first lets populate change one section while keeping
                ' the rest; a file that fails to parse ends in the catch and is left unwritten.
                If File.Exists(settingsFile) Then
                    xdoc.Load(settingsFile)
                Else
                    xdoc.AppendChild(xdoc.CreateElement("MiniCADUserSettings"))
                End If
                Dim root = xdoc.DocumentElement
                ' Callbacks rely on root being the document element, whether it was loaded or just
                ' created.
                populate(xdoc, root)
                xdoc.Save(settingsFile)
            Catch ex As Exception
                ' Report write errors so the user knows the setting was not stored
                MessageBox.Show(Localization.Loc.T("MainForm_Msg_SaveError", ex.Message),
                                "MiniCAD", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        ''' <summary>
        ''' Runs the whole load once: built-in layer list, then the administrator file, then the
        ''' user file, each later step overriding the earlier one.
        ''' </summary>
        Private Sub EnsureLoaded()
            If _loaded Then Return
            ' The flag is set before any file is read, so a failure cannot trigger another load;
            ' the layer list built next holds the two wall layer names matching the wall-layer
            ' field defaults.
            _loaded = True

            ' Defaults
            _defaultLayers = New List(Of DefaultLayerDef) From {
                New DefaultLayerDef("Layout", True),
                New DefaultLayerDef("WALL-2D", True),
                New DefaultLayerDef("WALL-3D", True),
                New DefaultLayerDef("Locali", False),
                New DefaultLayerDef("Elettrico", False),
                New DefaultLayerDef("Idraulico", False),
                New DefaultLayerDef("Gas", False),
                New DefaultLayerDef("Scarico", False),
                New DefaultLayerDef("2D-WIRE", True),
                New DefaultLayerDef("Quote", True),
                New DefaultLayerDef("3D-WIRE", False)
            }

            ' The administrator file is read first so the user file can override its values; it
            ' handles its own errors, so a bad administrator file does not stop the user file from
            ' loading.
            LoadAdminConfig()

            ' A broken user file is ignored, but values LoadUserOverrides had already applied
            ' before the failure stay in effect.
            Try
                Dim userPath = UserSettingsPath()
                If File.Exists(userPath) Then
                    Dim xdoc As New XmlDocument()
                    xdoc.Load(userPath)
                    LoadUserOverrides(xdoc)
                End If
            Catch
                ' Ignore errors; defaults will be used
            End Try
        End Sub

        ''' <summary>
        ''' Reads the administrator file beside the executable. Each value replaces the current
        ''' field only when its element exists and, for most values, is non-blank; any exception
        ''' stops the reading, keeping what was already applied.
        ''' </summary>
        Private Sub LoadAdminConfig()
            Try
                ' Application.ExecutablePath points to the running program, so the file is looked
                ' up in the install folder.
                Dim settingsPath = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "MiniCAD.settings.xml")
                If Not File.Exists(settingsPath) Then
                    Return
                End If

                Dim xdoc As New XmlDocument()
                xdoc.Load(settingsPath)

                ' For each base path, a missing or whitespace-only element keeps the empty
                ' default, and the value is trimmed before use.
                Dim blocksPathNode = xdoc.SelectSingleNode("/MiniCADSettings/Blocks/BasePath")
                If blocksPathNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(blocksPathNode.InnerText) Then
                    _blocksBasePath = blocksPathNode.InnerText.Trim()
                End If

                Dim blocks3DPathNode = xdoc.SelectSingleNode("/MiniCADSettings/Blocks3D/BasePath")
                If blocks3DPathNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(blocks3DPathNode.InnerText) Then
                    _blocks3DBasePath = blocks3DPathNode.InnerText.Trim()
                End If

                Dim imagesPathNode = xdoc.SelectSingleNode("/MiniCADSettings/Images/ImagesPath")
                If imagesPathNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(imagesPathNode.InnerText) Then
                    _imagesBasePath = imagesPathNode.InnerText.Trim()
                End If

                Dim cartigliPathNode = xdoc.SelectSingleNode("/MiniCADSettings/Cartigli/BasePath")
                If cartigliPathNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cartigliPathNode.InnerText) Then
                    _cartigliBasePath = cartigliPathNode.InnerText.Trim()
                End If

                Dim schedeTechPathNode = xdoc.SelectSingleNode("/MiniCADSettings/SchedeTecniche/BasePath")
                If schedeTechPathNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(schedeTechPathNode.InnerText) Then
                    _schedeTecnicheBasePath = schedeTechPathNode.InnerText.Trim()
                End If

                Dim simboliEsecutiviPathNode = xdoc.SelectSingleNode("/MiniCADSettings/SimboliEsecutivi/BasePath")
                If simboliEsecutiviPathNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(simboliEsecutiviPathNode.InnerText) Then
                    _simboliEsecutiviBasePath = simboliEsecutiviPathNode.InnerText.Trim()
                End If

                Dim reportBannersPathNode = xdoc.SelectSingleNode("/MiniCADSettings/ReportBanners/BasePath")
                If reportBannersPathNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(reportBannersPathNode.InnerText) Then
                    _reportBannersBasePath = reportBannersPathNode.InnerText.Trim()
                End If

                ' A single administrator connection string becomes the active "Predefinita"
                ' profile, which a user Connections list later replaces completely.
                Dim dbConnNode = xdoc.SelectSingleNode("/MiniCADSettings/Database/ConnectionString")
                If dbConnNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(dbConnNode.InnerText) Then
                    _dbConnectionString = dbConnNode.InnerText.Trim()
                    _dbActiveName = "Predefinita"
                    UpsertProfile(_dbConnections, _dbActiveName, _dbConnectionString)
                End If

                ' Same for AsOfferte; the profile created here is a plain connection, never API
                ' mode.
                Dim asOfferteConnNode = xdoc.SelectSingleNode("/MiniCADSettings/AsOfferteDatabase/ConnectionString")
                If asOfferteConnNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(asOfferteConnNode.InnerText) Then
                    _asOfferteConnectionString = asOfferteConnNode.InnerText.Trim()
                    _asOfferteActiveName = "Predefinita"
                    UpsertProfile(_asOfferteConnections, _asOfferteActiveName, _asOfferteConnectionString)
                End If

                ' The only place the AsOfferte root name can be changed.
                Dim rootNameNode = xdoc.SelectSingleNode("/MiniCADSettings/AsOfferte/AliRootName")
                If rootNameNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(rootNameNode.InnerText) Then
                    _asOfferteRootName = rootNameNode.InnerText.Trim()
                End If

                ' The prompt is trimmed and replaces the built-in text whole.
                Dim promptNode = xdoc.SelectSingleNode("/MiniCADSettings/AIPhotoReal/Prompt")
                If promptNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(promptNode.InnerText) Then
                    _aiPhotoRealPrompt = promptNode.InnerText.Trim()
                End If

                ' WallSettings
                Dim wallLayer2DNode = xdoc.SelectSingleNode("/MiniCADSettings/WallSettings/Layer2D")
                Dim wallLayer3DNode = xdoc.SelectSingleNode("/MiniCADSettings/WallSettings/Layer3D")
                ' Wall layer names can be set only here; a blank element keeps the default name.
                If wallLayer2DNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(wallLayer2DNode.InnerText) Then
                    _wallLayer2D = wallLayer2DNode.InnerText.Trim()
                End If
                If wallLayer3DNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(wallLayer3DNode.InnerText) Then
                    _wallLayer3D = wallLayer3DNode.InnerText.Trim()
                End If

                ' Lower-casing here and in the user loader makes "IT" and "it" the same language.
                Dim langNode = xdoc.SelectSingleNode("/MiniCADSettings/UI/Language")
                If langNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(langNode.InnerText) Then
                    _uiLanguage = langNode.InnerText.Trim().ToLowerInvariant()
                End If

                ' The administrator file may seed the last-node IDs, which the user file then
                ' overrides.
                Dim lastNodeIdNode = xdoc.SelectSingleNode("/MiniCADSettings/UI/CatalogoLastNodeID")
                If lastNodeIdNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(lastNodeIdNode.InnerText) Then
                    _catalogoLastNodeID = lastNodeIdNode.InnerText.Trim()
                End If

                Dim asOffertelastNodeIdNode = xdoc.SelectSingleNode("/MiniCADSettings/UI/AsOfferteLastNodeID")
                If asOffertelastNodeIdNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(asOffertelastNodeIdNode.InnerText) Then
                    _asOfferteLastNodeID = asOffertelastNodeIdNode.InnerText.Trim()
                End If

                ' The print defaults read here are read again from the user section with the same
                ' rules.
                Dim printNode = xdoc.SelectSingleNode("/MiniCADSettings/Print")
                If printNode IsNot Nothing Then
                    Dim n = printNode.SelectSingleNode("DefaultScale")
                    If n IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(n.InnerText) Then _printDefaultScale = n.InnerText.Trim()
                    n = printNode.SelectSingleNode("DefaultFitToPage")
                    ' Boolean.TryParse writes its result straight into the field and sets it to
                    ' False when parsing fails, so text such as "yes" turns fit-to-page off rather
                    ' than keeping True.
                    If n IsNot Nothing Then Boolean.TryParse(n.InnerText.Trim(), _printDefaultFitToPage)
                    n = printNode.SelectSingleNode("DefaultPrinter")
                    ' Unlike the scale, an empty printer element is accepted and clears the
                    ' printer name.
                    If n IsNot Nothing Then _printDefaultPrinter = n.InnerText.Trim()
                    n = printNode.SelectSingleNode("FilterLargeFormat")
                    If n IsNot Nothing Then Boolean.TryParse(n.InnerText.Trim(), _printFilterLargeFormat)
                End If

                ' Blocchi numerazione - stili testo
                Dim nbNode = xdoc.SelectSingleNode("/MiniCADSettings/NumberBlock")
                ' Number-block styles follow the same rules here and in the user loader.
                If nbNode IsNot Nothing Then
                    ' Prefix and suffix are neither trimmed nor checked for blanks, so "N. " keeps
                    ' its trailing space and an empty element clears the value.
                    Dim nbN = nbNode.SelectSingleNode("Prefix") : If nbN IsNot Nothing Then _nbPrefix = nbN.InnerText
                    nbN = nbNode.SelectSingleNode("Suffix") : If nbN IsNot Nothing Then _nbSuffix = nbN.InnerText
                    nbN = nbNode.SelectSingleNode("FontName") : If nbN IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nbN.InnerText) Then _nbFontName = nbN.InnerText.Trim()
                    nbN = nbNode.SelectSingleNode("Bold") : If nbN IsNot Nothing Then Boolean.TryParse(nbN.InnerText.Trim(), _nbBold)
                    nbN = nbNode.SelectSingleNode("Italic") : If nbN IsNot Nothing Then Boolean.TryParse(nbN.InnerText.Trim(), _nbItalic)
                    ' The colour is parsed into a local first, so non-numeric text leaves the
                    ' earlier colour in place.
                    nbN = nbNode.SelectSingleNode("LabelColorArgb") : If nbN IsNot Nothing Then Dim v As Integer : If Integer.TryParse(nbN.InnerText.Trim(), v) Then _nbLabelColorArgb = v
                    ' Parsed with the invariant culture to match how SaveNumberBlockSettings
                    ' writes it; "250,5" fails and the earlier height stays.
                    nbN = nbNode.SelectSingleNode("TextHeight") : If nbN IsNot Nothing Then Dim v As Double : If Double.TryParse(nbN.InnerText.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) AndAlso v > 0 Then _nbTextHeight = v
                    ' The range check rejects 0 and 6, keeping the pad width between 1 and 5.
                    nbN = nbNode.SelectSingleNode("PadWidth") : If nbN IsNot Nothing Then Dim v As Integer : If Integer.TryParse(nbN.InnerText.Trim(), v) AndAlso v >= 1 AndAlso v <= 5 Then _nbPadWidth = v
                End If

                ' Default layers from admin config
                Dim layerNodes = xdoc.SelectNodes("/MiniCADSettings/DefaultLayers/Layer")
                ' Any Layer element replaces the whole built-in list, so an administrator list of
                ' two layers leaves exactly those two.
                If layerNodes IsNot Nothing AndAlso layerNodes.Count > 0 Then
                    _defaultLayers = New List(Of DefaultLayerDef)()
                    For Each ln As XmlNode In layerNodes
                        Dim nameAttr = ln.Attributes("name")
                        Dim visibleAttr = ln.Attributes("visible")
                        ' Layers without a non-blank name are skipped, so a list of only nameless
                        ' entries ends empty.
                        If nameAttr IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nameAttr.Value) Then
                            Dim visible As Boolean = True
                            ' A missing visible attribute means visible; one that fails to parse
                            ' sets it to False, because Boolean.TryParse writes False on failure.
                            If visibleAttr IsNot Nothing Then Boolean.TryParse(visibleAttr.Value.Trim(), visible)
                            _defaultLayers.Add(New DefaultLayerDef(nameAttr.Value.Trim(), visible))
                        End If
                    Next
                End If

            Catch
                ' Silently ignore; EnsureLoaded will use hardcoded defaults
            End Try
        End Sub

        ''' <summary>
        ''' Applies the user file on top of the administrator values. Paths keep their earlier value
        ''' when blank, while banner selections, printer name, prefix, suffix, layer presets and
        ''' both base URLs accept empty values.
        ''' </summary>
        Private Sub LoadUserOverrides(xdoc As XmlDocument)
            ' Blocks: override base path if set by user
            Dim blocksNode = xdoc.SelectSingleNode("/MiniCADUserSettings/Blocks/BasePath")
            If blocksNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(blocksNode.InnerText) Then
                _blocksBasePath = blocksNode.InnerText.Trim()
            End If

            Dim blocks3DNode = xdoc.SelectSingleNode("/MiniCADUserSettings/Blocks3D/BasePath")
            If blocks3DNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(blocks3DNode.InnerText) Then
                _blocks3DBasePath = blocks3DNode.InnerText.Trim()
            End If

            Dim imagesNode = xdoc.SelectSingleNode("/MiniCADUserSettings/Images/ImagesPath")
            If imagesNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(imagesNode.InnerText) Then
                _imagesBasePath = imagesNode.InnerText.Trim()
            End If

            Dim cartigliNode = xdoc.SelectSingleNode("/MiniCADUserSettings/Cartigli/BasePath")
            If cartigliNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cartigliNode.InnerText) Then
                _cartigliBasePath = cartigliNode.InnerText.Trim()
            End If

            Dim schedeTechNode = xdoc.SelectSingleNode("/MiniCADUserSettings/SchedeTecniche/BasePath")
            If schedeTechNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(schedeTechNode.InnerText) Then
                _schedeTecnicheBasePath = schedeTechNode.InnerText.Trim()
            End If

            Dim simboliEsecutiviNode = xdoc.SelectSingleNode("/MiniCADUserSettings/SimboliEsecutivi/BasePath")
            If simboliEsecutiviNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(simboliEsecutiviNode.InnerText) Then
                _simboliEsecutiviBasePath = simboliEsecutiviNode.InnerText.Trim()
            End If

            ' Banner selections are read only inside an existing ReportBanners element; BasePath
            ' still needs a non-blank value.
            Dim reportBannersNode = xdoc.SelectSingleNode("/MiniCADUserSettings/ReportBanners")
            If reportBannersNode IsNot Nothing Then
                Dim n = reportBannersNode.SelectSingleNode("BasePath")
                If n IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(n.InnerText) Then _reportBannersBasePath = n.InnerText.Trim()

                n = reportBannersNode.SelectSingleNode("TopBanner")
                ' An empty TopBanner element is accepted and clears the selection, matching how
                ' SaveReportBannerSelection writes empty choices.
                If n IsNot Nothing Then _reportBannerTopBanner = n.InnerText.Trim()

                n = reportBannersNode.SelectSingleNode("BottomBanner")
                If n IsNot Nothing Then _reportBannerBottomBanner = n.InnerText.Trim()

                n = reportBannersNode.SelectSingleNode("BannerPgIni")
                If n IsNot Nothing Then _reportBannerBannerPgIni = n.InnerText.Trim()

                n = reportBannersNode.SelectSingleNode("Firma")
                If n IsNot Nothing Then _reportBannerFirma = n.InnerText.Trim()
            End If

            ' A blank file name leaves the field empty.
            Dim reportOffertaNode = xdoc.SelectSingleNode("/MiniCADUserSettings/OffertaReport/FileName")
            If reportOffertaNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(reportOffertaNode.InnerText) Then
                _offertaReportFileName = reportOffertaNode.InnerText.Trim()
            End If

            ' The key is trimmed on load, so stray spaces around it in the file are dropped.
            Dim openAiNode = xdoc.SelectSingleNode("/MiniCADUserSettings/OpenAI/ApiKey")
            If openAiNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(openAiNode.InnerText) Then
                _openAiApiKey = openAiNode.InnerText.Trim()
            End If

            ' Kept untrimmed because it is JSON text saved as a whole by SaveLayerPresetsJson.
            Dim layerPresetsNode = xdoc.SelectSingleNode("/MiniCADUserSettings/LayerPresets")
            If layerPresetsNode IsNot Nothing Then _layerPresetsJson = layerPresetsNode.InnerText

            ' Both base URLs are read even when empty, and nothing in this module writes them back
            ' to the file.
            Dim updateUrlNode = xdoc.SelectSingleNode("/MiniCADUserSettings/Updates/BaseUrl")
            If updateUrlNode IsNot Nothing Then _updateBaseUrl = updateUrlNode.InnerText.Trim()
            Dim openAiUrlNode = xdoc.SelectSingleNode("/MiniCADUserSettings/OpenAI/BaseUrl")
            If openAiUrlNode IsNot Nothing Then _openAiBaseUrl = openAiUrlNode.InnerText.Trim()

            ' Parsed into a local, so unreadable text keeps the earlier setting instead of forcing
            ' False.
            Dim openAiSuppressNode = xdoc.SelectSingleNode("/MiniCADUserSettings/OpenAI/SuppressNoKeyWarning")
            If openAiSuppressNode IsNot Nothing Then
                Dim suppress As Boolean = False
                If Boolean.TryParse(openAiSuppressNode.InnerText.Trim(), suppress) Then
                    _suppressNoOpenAiKeyWarning = suppress
                End If
            End If

            ' The Database callback ignores the API values, since Database profiles are never
            ' switched to API mode by this module.
            LoadConnectionsSection(xdoc, "Database", _dbConnections,
                Sub(name, cs, isApi, apiUrl)
                    _dbActiveName = name
                    _dbConnectionString = cs
                End Sub)

            ' The AsOfferte callback copies all four values, so an active API profile restores API
            ' mode on start.
            LoadConnectionsSection(xdoc, "AsOfferteDatabase", _asOfferteConnections,
                Sub(name, cs, isApi, apiUrl)
                    _asOfferteActiveName = name
                    _asOfferteConnectionString = cs
                    _asOfferteIsApiMode = isApi
                    _asOfferteApiBaseUrl = apiUrl
                End Sub)

            ' Overrides the administrator language with the same trim and lower-case.
            Dim langNode = xdoc.SelectSingleNode("/MiniCADUserSettings/UI/Language")
            If langNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(langNode.InnerText) Then
                _uiLanguage = langNode.InnerText.Trim().ToLowerInvariant()
            End If

            ' User last-node IDs override administrator values only when non-blank.
            Dim lastNodeIdNode = xdoc.SelectSingleNode("/MiniCADUserSettings/UI/CatalogoLastNodeID")
            If lastNodeIdNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(lastNodeIdNode.InnerText) Then
                _catalogoLastNodeID = lastNodeIdNode.InnerText.Trim()
            End If

            Dim asOffertelastNodeIdNode = xdoc.SelectSingleNode("/MiniCADUserSettings/UI/AsOfferteLastNodeID")
            If asOffertelastNodeIdNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(asOffertelastNodeIdNode.InnerText) Then
                _asOfferteLastNodeID = asOffertelastNodeIdNode.InnerText.Trim()
            End If

            ' Same rules as the administrator print section, so a failed Boolean parse also sets
            ' the flag to False here.
            Dim userPrintNode = xdoc.SelectSingleNode("/MiniCADUserSettings/Print")
            If userPrintNode IsNot Nothing Then
                Dim n = userPrintNode.SelectSingleNode("DefaultScale")
                If n IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(n.InnerText) Then _printDefaultScale = n.InnerText.Trim()
                n = userPrintNode.SelectSingleNode("DefaultFitToPage")
                If n IsNot Nothing Then Boolean.TryParse(n.InnerText.Trim(), _printDefaultFitToPage)
                n = userPrintNode.SelectSingleNode("DefaultPrinter")
                If n IsNot Nothing Then _printDefaultPrinter = n.InnerText.Trim()
                n = userPrintNode.SelectSingleNode("FilterLargeFormat")
                If n IsNot Nothing Then Boolean.TryParse(n.InnerText.Trim(), _printFilterLargeFormat)
            End If

            ' Blocchi numerazione - user override
            Dim nbUserNode = xdoc.SelectSingleNode("/MiniCADUserSettings/NumberBlock")
            ' User number-block values override the administrator ones with the same parsing and
            ' range rules.
            If nbUserNode IsNot Nothing Then
                Dim nbN = nbUserNode.SelectSingleNode("Prefix") : If nbN IsNot Nothing Then _nbPrefix = nbN.InnerText
                nbN = nbUserNode.SelectSingleNode("Suffix") : If nbN IsNot Nothing Then _nbSuffix = nbN.InnerText
                nbN = nbUserNode.SelectSingleNode("FontName") : If nbN IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nbN.InnerText) Then _nbFontName = nbN.InnerText.Trim()
                nbN = nbUserNode.SelectSingleNode("Bold") : If nbN IsNot Nothing Then Boolean.TryParse(nbN.InnerText.Trim(), _nbBold)
                nbN = nbUserNode.SelectSingleNode("Italic") : If nbN IsNot Nothing Then Boolean.TryParse(nbN.InnerText.Trim(), _nbItalic)
                nbN = nbUserNode.SelectSingleNode("LabelColorArgb") : If nbN IsNot Nothing Then Dim v As Integer : If Integer.TryParse(nbN.InnerText.Trim(), v) Then _nbLabelColorArgb = v
                nbN = nbUserNode.SelectSingleNode("TextHeight") : If nbN IsNot Nothing Then Dim v As Double : If Double.TryParse(nbN.InnerText.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) AndAlso v > 0 Then _nbTextHeight = v
                nbN = nbUserNode.SelectSingleNode("PadWidth") : If nbN IsNot Nothing Then Dim v As Integer : If Integer.TryParse(nbN.InnerText.Trim(), v) AndAlso v >= 1 AndAlso v <= 5 Then _nbPadWidth = v
            End If

        End Sub

    End Module

End Namespace
