' Supplies Italian text to the DevExpress report designer and to its bar and menu framework by
' overriding the two library localizer classes. Each class keeps one shared dictionary that maps a
' library string id to its Italian text, and its GetLocalizedString answers from that dictionary.
' Any id missing from the dictionary goes back to the base localizer, so strings with no
' translation still show the library's own text. The two classes share no state and their lookups
' do not depend on each other. The dictionaries are filled once when each type is first used and
' are only read after that.
Imports DevExpress.XtraBars.Localization
Imports DevExpress.XtraReports.Localization

Namespace MiniCAD.Localization
''' <summary>
''' This is the report-designer localizer: each ReportStringId the designer asks for passes through
''' GetLocalizedString below, so editing Map changes the captions only for the ids listed there. In
''' the texts, "&amp;" marks the letter that becomes the menu access key, and "{0}" is a
''' composite-format placeholder that must survive translation unchanged. The doubled quotes in
''' Designer_ConfirmSaving_SomeFiles produce literal quote marks around the {0} value.
''' </summary>
Class ItalianReportDesignerLocalizer
	Inherits ReportResLocalizer
	''' <summary>
	''' Built once per type by the collection initializer, which calls Add for each pair. Listing an
	''' id a second time makes Add throw, and because the field is Shared that failure shows up as a
	''' type-initialization error the first time the class is touched, not at the duplicate line.
	''' ReadOnly only stops the field from being reassigned; it does not freeze the dictionary. The
	''' file-filter entry must keep its description|pattern pairs separated by "|", and its two
	''' "{0}" spots both receive the same value.
	''' </summary>
	Private Shared ReadOnly Map As New Dictionary(Of ReportStringId, String)() From {
		{ReportStringId.Designer_Caption, "Progettazione report"},
		{ReportStringId.Designer_ConfirmSaving, "Il report è stato modificato. Salvare le modifiche?"},
		{ReportStringId.Designer_ConfirmSaving_SomeFiles, """{0}"" è stato modificato. Salvare le modifiche?"},
		{ReportStringId.Designer_ConvertBindingsToExpressions, "{0} contiene binding. Convertirli in espressioni?"},
		{ReportStringId.Designer_ConvertBindingsToExpressions_Convert, "Converti"},
		{ReportStringId.Designer_ConvertBindingsToExpressions_RememberChoice, "Ricorda la scelta e non chiedere più."},
		{ReportStringId.Designer_ConvertBindingsToExpressions_LinkText, "Maggiori informazioni sulle espressioni..."},
		{ReportStringId.Designer_NoReportFoundAtUrl, "Nessun report trovato all'URL specificato. Creare un nuovo report?"},
		{ReportStringId.Toolbar_OpenFile, "Apri file"},
		{ReportStringId.Toolbar_SaveFile, "Salva file"},
		{ReportStringId.Menu_Cut, "Taglia"},
		{ReportStringId.Menu_Copy, "Copia"},
		{ReportStringId.Menu_Paste, "Incolla"},
		{ReportStringId.Menu_Undo, "Annulla"},
		{ReportStringId.Menu_Redo, "Ripeti"},
		{ReportStringId.Menu_Align_ToGrid, "Allinea alla griglia"},
		{ReportStringId.Menu_Align_Left, "Allinea a sinistra"},
		{ReportStringId.Menu_Align_VCenters, "Allinea al centro (verticale)"},
		{ReportStringId.Menu_Align_Right, "Allinea a destra"},
		{ReportStringId.Menu_Align_Tops, "Allinea in alto"},
		{ReportStringId.Menu_Align_HCenters, "Allinea al centro (orizzontale)"},
		{ReportStringId.Menu_Align_Bottoms, "Allinea in basso"},
		{ReportStringId.Menu_MakeSameSize_Width, "Uguaglia larghezza"},
		{ReportStringId.Menu_MakeSameSize_FitToGrid, "Adatta alla griglia"},
		{ReportStringId.Menu_MakeSameSize_Height, "Uguaglia altezza"},
		{ReportStringId.Menu_MakeSameSize_Both, "Uguaglia dimensione"},
		{ReportStringId.Menu_SpaceEqually_Horizontal, "Uguaglia spaziatura orizzontale"},
		{ReportStringId.Menu_SpaceIncrease_Horizontal, "Aumenta spaziatura orizzontale"},
		{ReportStringId.Menu_SpaceDecrease_Horizontal, "Riduci spaziatura orizzontale"},
		{ReportStringId.Menu_SpaceRemove_Horizontal, "Rimuovi spaziatura orizzontale"},
		{ReportStringId.Menu_SpaceEqually_Vertical, "Uguaglia spaziatura verticale"},
		{ReportStringId.Menu_SpaceIncrease_Vertical, "Aumenta spaziatura verticale"},
		{ReportStringId.Menu_SpaceDecrease_Vertical, "Riduci spaziatura verticale"},
		{ReportStringId.Menu_SpaceRemove_Vertical, "Rimuovi spaziatura verticale"},
		{ReportStringId.Menu_CenterHorizontally, "Centra orizzontalmente"},
		{ReportStringId.Menu_CenterVertically, "Centra verticalmente"},
		{ReportStringId.Menu_BringToFront, "Porta in primo piano"},
		{ReportStringId.Menu_SendToBack, "Porta in secondo piano"},
		{ReportStringId.Menu_Format_Bold, "Grassetto"},
		{ReportStringId.Menu_Format_Italic, "Corsivo"},
		{ReportStringId.Menu_Format_Underline, "Sottolineato"},
		{ReportStringId.Menu_Format_AlignLeft, "Allinea a sinistra"},
		{ReportStringId.Menu_Format_AlignCenter, "Centra"},
		{ReportStringId.Menu_Format_AlignRight, "Allinea a destra"},
		{ReportStringId.Menu_Format_FontName, "Nome carattere"},
		{ReportStringId.Menu_Format_FontSize, "Dimensione carattere"},
		{ReportStringId.Menu_Format_ForeColor, "Colore testo"},
		{ReportStringId.Menu_Format_BackColor, "Colore sfondo"},
		{ReportStringId.Menu_Format_Justify, "Giustifica"},
		{ReportStringId.ToolBox_Title, "Progettazione report"},
		{ReportStringId.ToolBox_Section_StandardControls, "Controlli standard"},
		{ReportStringId.ToolBox_Section_Pointer, "Puntatore"},
		{ReportStringId.Menu_File, "&File"},
		{ReportStringId.Menu_Edit, "&Modifica"},
		{ReportStringId.Menu_View, "&Visualizza"},
		{ReportStringId.Menu_Format, "Fo&rmato"},
		{ReportStringId.Menu_Window, "Fi&nestra"},
		{ReportStringId.Menu_Font, "&Carattere"},
		{ReportStringId.Menu_Justify, "&Giustifica"},
		{ReportStringId.Menu_Align, "&Allinea"},
		{ReportStringId.Menu_MakeSameSize, "&Stessa dimensione"},
		{ReportStringId.Menu_SpaceEqually, "Spaziatura &orizzontale"},
		{ReportStringId.Menu_SpaceMakeVerticalEqually, "Spaziatura &verticale"},
		{ReportStringId.Menu_CenterInForm, "&Centra nel modulo"},
		{ReportStringId.Menu_Order, "&Ordina"},
		{ReportStringId.Menu_Toolbars, "&Barre degli strumenti"},
		{ReportStringId.Menu_Windows, "Fi&nestre"},
		{ReportStringId.Menu_TabbedGroups_Name, "Pulsanti scheda"},
		{ReportStringId.Toolbar_MainMenu, "Menu principale"},
		{ReportStringId.Toolbar_StandardToolbar, "Barra degli strumenti"},
		{ReportStringId.Toolbar_LayoutToolbar, "Barra layout"},
		{ReportStringId.Toolbar_FormattingToolbar, "Barra formattazione"},
		{ReportStringId.Toolbar_StatusBar, "Barra di stato"},
		{ReportStringId.Toolbar_ZoomBar, "Barra zoom"},
		{ReportStringId.Menu_File_NewReport, "&Nuovo"},
		{ReportStringId.Menu_File_NewWithWizardReport, "Nuovo con &procedura guidata..."},
		{ReportStringId.Menu_File_OpenReport, "&Apri..."},
		{ReportStringId.Menu_File_SaveReport, "&Salva"},
		{ReportStringId.Menu_File_SaveReportAs, "Salva con &nome..."},
		{ReportStringId.Menu_File_SaveAll, "Salva t&utto"},
		{ReportStringId.Menu_File_Exit, "&Esci"},
		{ReportStringId.Menu_Windows_StandardView, "Interfaccia a &schede"},
		{ReportStringId.Menu_Windows_Cascade, "&Cascata"},
		{ReportStringId.Menu_Windows_TileHorizontal, "Affianca &orizzontalmente"},
		{ReportStringId.Menu_Windows_TileVertical, "Affianca &verticalmente"},
		{ReportStringId.Menu_Windows_MDIWindows_Close, "&Chiudi"},
		{ReportStringId.Menu_Edit_Cut, "&Taglia"},
		{ReportStringId.Menu_Edit_Copy, "&Copia"},
		{ReportStringId.Menu_Edit_Paste, "&Incolla"},
		{ReportStringId.Menu_Edit_Delete, "&Elimina"},
		{ReportStringId.Menu_Edit_SelectAll, "Seleziona &tutto"},
		{ReportStringId.Menu_Edit_Undo, "&Annulla"},
		{ReportStringId.Menu_Edit_Redo, "&Ripeti"},
		{ReportStringId.Menu_Format_ForeColor_Name, "Colore &testo"},
		{ReportStringId.Menu_Format_BackColor_Name, "Colore &sfondo"},
		{ReportStringId.Menu_Format_Bold_Name, "&Grassetto"},
		{ReportStringId.Menu_Format_Italic_Name, "&Corsivo"},
		{ReportStringId.Menu_Format_Underline_Name, "&Sottolineato"},
		{ReportStringId.Menu_Format_AlignLeft_Name, "&Sinistra"},
		{ReportStringId.Menu_Format_AlignCenter_Name, "&Centro"},
		{ReportStringId.Menu_Format_AlignRight_Name, "&Destra"},
		{ReportStringId.Menu_Format_Justify_Name, "&Giustifica"},
		{ReportStringId.Menu_Align_Left_Name, "A &sinistra"},
		{ReportStringId.Menu_Align_VCenters_Name, "Al &centro"},
		{ReportStringId.Menu_Align_Right_Name, "A &destra"},
		{ReportStringId.Menu_Align_Tops_Name, "In &alto"},
		{ReportStringId.Menu_Align_HCenters_Name, "Nel &mezzo"},
		{ReportStringId.Menu_Align_Bottoms_Name, "In &basso"},
		{ReportStringId.Menu_Align_ToGrid_Name, "Alla &griglia"},
		{ReportStringId.Menu_MakeSameSize_Width_Name, "&Larghezza"},
		{ReportStringId.Menu_MakeSameSize_FitToGrid_Name, "A&datta alla griglia"},
		{ReportStringId.Menu_MakeSameSize_Height_Name, "&Altezza"},
		{ReportStringId.Menu_MakeSameSize_Both_Name, "&Entrambe"},
		{ReportStringId.Menu_SpaceEqually_Horizontal_Name, "Rendi &uguale"},
		{ReportStringId.Menu_SpaceIncrease_Horizontal_Name, "&Aumenta"},
		{ReportStringId.Menu_SpaceDecrease_Horizontal_Name, "&Riduci"},
		{ReportStringId.Menu_SpaceRemove_Horizontal_Name, "&Rimuovi"},
		{ReportStringId.Menu_CenterHorizontally_Name, "&Orizzontalmente"},
		{ReportStringId.Menu_CenterVertically_Name, "&Verticalmente"},
		{ReportStringId.Menu_BringToFront_Name, "&Porta in primo piano"},
		{ReportStringId.Menu_SendToBack_Name, "Porta in &secondo piano"},
		{ReportStringId.Editor_Zoom, "Zoom"},
		{ReportStringId.ReportToolbar_ZoomIn, "Aumenta zoom"},
		{ReportStringId.ReportToolbar_ZoomOut, "Riduci zoom"},
		{ReportStringId.ReportToolbar_Zoom, "Fattore di zoom: {0}%"},
		{ReportStringId.Description_CreateNewReportMenu, "Crea un nuovo report vuoto"},
		{ReportStringId.Description_CreateNewWithWizardMenu, "Crea un nuovo report con la procedura guidata"},
		{ReportStringId.Description_OpenReportMenu, "Apri un report"},
		{ReportStringId.Description_SaveReportMenu, "Salva il report"},
		{ReportStringId.Description_SaveReportAsMenu, "Salva il report con un nuovo nome"},
		{ReportStringId.Description_SaveAllMenu, "Salva tutti i report"},
		{ReportStringId.Description_ExitMenu, "Chiudi la progettazione report"},
		{ReportStringId.Description_CloseReportMenu, "Chiudi il report"},
		{ReportStringId.Description_StandardViewMenu, "Passa dalla modalità a schede a quella a finestre MDI"},
		{ReportStringId.Description_CascadeMenu, "Disponi tutti i documenti aperti a cascata, sovrapposti fra loro"},
		{ReportStringId.Description_TileVerticalMenu, "Disponi tutti i documenti aperti da sinistra a destra"},
		{ReportStringId.Description_TileHorizontalMenu, "Disponi tutti i documenti aperti dall'alto in basso"},
		{ReportStringId.Description_CutMenu, "Elimina il controllo e copialo negli appunti"},
		{ReportStringId.Description_CopyMenu, "Copia il controllo negli appunti"},
		{ReportStringId.Description_PasteMenu, "Aggiungi il controllo dagli appunti"},
		{ReportStringId.Description_DeleteMenu, "Elimina il controllo"},
		{ReportStringId.Description_SelectAllMenu, "Seleziona tutti i controlli del documento"},
		{ReportStringId.Description_UndoMenu, "Annulla l'ultima operazione"},
		{ReportStringId.Description_RedoMenu, "Ripeti l'ultima operazione"},
		{ReportStringId.Description_ForeColorMenu, "Imposta il colore del testo del controllo"},
		{ReportStringId.Description_BackColorMenu, "Imposta il colore di sfondo del controllo"},
		{ReportStringId.Description_BoldMenu, "Rendi grassetto il carattere"},
		{ReportStringId.Description_ItalicMenu, "Rendi corsivo il carattere"},
		{ReportStringId.Description_UnderlineMenu, "Sottolinea il carattere"},
		{ReportStringId.Description_AlignLeftMenu, "Allinea il testo del controllo a sinistra"},
		{ReportStringId.Description_AlignCenterMenu, "Allinea il testo del controllo al centro"},
		{ReportStringId.Description_AlignRightMenu, "Allinea il testo del controllo a destra"},
		{ReportStringId.Description_JustifyMenu, "Giustifica il testo del controllo"},
		{ReportStringId.Description_AlignLeftSmart, "Allinea a sinistra i controlli selezionati"},
		{ReportStringId.Description_AlignCenterHorizontallySmart, "Allinea verticalmente i centri dei controlli selezionati"},
		{ReportStringId.Description_AlignRightSmart, "Allinea a destra i controlli selezionati"},
		{ReportStringId.Description_AlignTopSmart, "Allinea in alto i controlli selezionati"},
		{ReportStringId.Description_AlignCenterVerticallySmart, "Allinea orizzontalmente i centri dei controlli selezionati"},
		{ReportStringId.Description_AlignBottomSmart, "Allinea in basso i controlli selezionati"},
		{ReportStringId.Description_AlignToGridSmart, "Allinea alla griglia la posizione dei controlli selezionati"},
		{ReportStringId.Description_MakeSameWidthSmart, "Rendi uguale la larghezza dei controlli selezionati"},
		{ReportStringId.Description_MakeFitToGridSmart, "Adatta alla griglia i controlli selezionati"},
		{ReportStringId.Description_MakeSameHeightSmart, "Rendi uguale l'altezza dei controlli selezionati"},
		{ReportStringId.Description_MakeSameSizeSmart, "Rendi uguale la dimensione dei controlli selezionati"},
		{ReportStringId.Description_SpaceEqually_Horizontal, "Uguaglia la spaziatura tra i controlli selezionati"},
		{ReportStringId.Description_SpaceIncrease_Horizontal, "Aumenta la spaziatura tra i controlli selezionati"},
		{ReportStringId.Description_SpaceDecrease_Horizontal, "Riduci la spaziatura tra i controlli selezionati"},
		{ReportStringId.Description_SpaceRemove_Horizontal, "Rimuovi la spaziatura tra i controlli selezionati"},
		{ReportStringId.Description_CenterHorizontally, "Centra orizzontalmente i controlli selezionati nella banda"},
		{ReportStringId.Description_CenterVertically, "Centra verticalmente i controlli selezionati nella banda"},
		{ReportStringId.Description_BringToFrontSmart, "Porta in primo piano i controlli selezionati"},
		{ReportStringId.Description_SendToBackSmart, "Porta in secondo piano i controlli selezionati"},
		{ReportStringId.Description_Zoom, "Seleziona o digita il fattore di zoom"},
		{ReportStringId.Description_ZoomIn, "Aumenta lo zoom dell'area di progettazione"},
		{ReportStringId.Description_ZoomOut, "Riduci lo zoom dell'area di progettazione"},
		{ReportStringId.Description_ToolWindowVisibility, "Mostra o nascondi {0}"},
		{ReportStringId.Description_ToolWindowVisibility_WithShortcut, "Mostra o nascondi la finestra {0}"},
		{ReportStringId.Description_FileTabItem_WithHint_WithShortcut, "Passa alla scheda {0}"},
		{ReportStringId.Designer_Null, "(non impostato)"},
		{ReportStringId.Designer_ExpressionEditor_Caption, "Espressione {0}"},
		{ReportStringId.Designer_Category_Appearance, "Aspetto"},
		{ReportStringId.Designer_Category_Behavior, "Comportamento"},
		{ReportStringId.Designer_Category_Data, "Dati"},
		{ReportStringId.Designer_Category_PageSettings, "Impostazioni pagina"},
		{ReportStringId.Designer_Category_Reference, "Proprietà"},
		{ReportStringId.Designer_Category_Misc, "Varie"},
		{ReportStringId.Designer_FavoriteCategory, "Preferite"},
		{ReportStringId.Designer_FavoriteHint, "Fai clic destro per modificare l'elenco delle proprietà preferite del controllo"},
		{ReportStringId.Misc_NoFavoritePropertiesSelected, "Nessuna proprietà preferita specificata per questo controllo report."},
		{ReportStringId.ExplorerTree_Category_Report, "Report"},
		{ReportStringId.ExplorerTree_Category_Bands, "Bande"},
		{ReportStringId.ExplorerTree_Category_Controls, "Controlli"},
		{ReportStringId.Designer_Category_Styles, "Stili"},
		{ReportStringId.Designer_Category_DataSources, "Sorgenti dati"},
		{ReportStringId.Designer_UI_ReportDockPanel_FileFilter, "File di report (*{0})|*{0}|Tutti i file (*.*)|*.*"},
		{ReportStringId.FieldList_Caption, "Elenco campi"},
		{ReportStringId.UI_None, "Nessuno"},
		{ReportStringId.Caption_ProjectItems, "Oggetti del progetto"},
		{ReportStringId.Description_AddNewDataSource, "Aggiungi nuova sorgente dati"},
		{ReportStringId.UI_GroupAndSort_Caption, "Raggruppa e ordina"},
		{ReportStringId.Caption_DesignerRules, "Analisi progettazione report"},
		{ReportStringId.Caption_Report, "Raccolta report"},
		{ReportStringId.Caption_SolutionExplorer, "Esplora report"},
		{ReportStringId.Caption_Components, "Componenti"},
		{ReportStringId.Caption_DataSources, "Sorgenti dati"},
		{ReportStringId.Caption_FormattingRules, "Regole di formattazione"},
		{ReportStringId.Caption_Styles, "Stili"},
		{ReportStringId.Misc_None, "Nessuno"},
		{ReportStringId.Menu_View_Properties, "Proprietà"},
		{ReportStringId.Menu_View_Toolbox, "Casella degli strumenti"}
	}

	''' <summary>
	''' Looks the id up in Map first, so a listed entry always takes priority over the library's
	''' default text. For example, Menu_Cut returns "Taglia", while an id not in the initializer
	''' returns whatever the base class supplies. Because of that fallback, a partial map is enough:
	''' the designer never loses a caption just because no translation exists for it.
	''' </summary>
	Public Overrides Function GetLocalizedString(ByVal id As ReportStringId) As String
		' res starts as Nothing and is only read after TryGetValue reports a hit, so this Nothing
		' never reaches the caller.
		Dim res As String = Nothing
		' TryGetValue does one hash lookup and fills res through its ByRef parameter. A missing id
		' just returns False, whereas indexing with Map(id) would throw KeyNotFoundException for
		' every untranslated string.
		If Map.TryGetValue(id, res) Then
			' Returns the stored text exactly as written, with its ampersands and placeholders, so
			' any formatting of "{0}" is done by whoever asked for the string.
			Return res
		End If
		' Reached only for ids absent from Map. Menu_View_Toolbox, for instance, is found above
		' and never gets here.
		Return MyBase.GetLocalizedString(id)
	End Function
End Class

''' <summary>
''' Uses the same lookup-then-fallback design for the bar and menu framework, keyed by BarString
''' instead of ReportStringId. Its entries cover the MDI child window system menu, the toolbar
''' customization dialog and that dialog's screen-tip options.
''' </summary>
Class ItalianBarLocalizer
	Inherits BarResLocalizer
	''' <summary>
	''' Follows the same build-once rules as the report map: a repeated BarString key throws during
	''' type initialization, and later code only reads the dictionary. The "&amp;" in entries such
	''' as AddRemoveButtons, ResetToolbar, Customization1 and ToolbarName marks each item's
	''' access-key letter.
	''' </summary>
	Private Shared ReadOnly Map As New Dictionary(Of BarString, String)() From {
		{BarString.MDIChildSystemMenuCloseItem, "Chiudi"},
		{BarString.MDIChildSystemMenuMinimizeItem, "Riduci a icona"},
		{BarString.MDIChildSystemMenuMaximizeItem, "Ingrandisci"},
		{BarString.MDIChildSystemMenuRestoreItem, "Ripristina"},
		{BarString.MDIChildSystemMenuHelpItem, "Guida"},
		{BarString.PopupMenuEditer, "Editor menu popup"},
		{BarString.AddRemoveButtons, "&Aggiungi o rimuovi pulsanti"},
		{BarString.Visible, "Visibile"},
		{BarString.Customize, "Personalizza"},
		{BarString.ResetToolbar, "&Ripristina barra"},
		{BarString.Customization1, "&Personalizza..."},
		{BarString.Close, "Annulla"},
		{BarString.ToolbarName, "&Nome barra strumenti:"},
		{BarString.NewToolbar, "Nuova barra strumenti"},
		{BarString.Rename, "Rinomina barra strumenti"},
		{BarString.Formname, "Personalizzazione"},
		{BarString.ShowToolbarScreenTips, "Mostra descrizioni comandi sulle barre strumenti"},
		{BarString.ShowShortcutKeysInScreenTips, "Mostra tasti di scelta rapida nelle descrizioni comandi"}
	}

	''' <summary>
	''' Returns the Map text when the BarString is listed; for example, MDIChildSystemMenuCloseItem
	''' yields "Chiudi". Otherwise it defers to BarResLocalizer, so bar strings outside these
	''' entries keep the library's text.
	''' </summary>
	Public Overrides Function GetLocalizedString(ByVal id As BarString) As String
		' Stays Nothing unless the lookup below finds the id. On a hit it is overwritten before
		' being returned.
		Dim res As String = Nothing
		' Same non-throwing lookup as in the report localizer; a miss returns False and leaves the
		' decision to the fallback line.
		If Map.TryGetValue(id, res) Then
			' Hands back the mapped Italian text unchanged, including its "&" access-key marker.
			Return res
		End If
		' Only untranslated BarString ids arrive here. The base class's answer is passed straight
		' through, so this localizer never turns a known string into an empty one.
		Return MyBase.GetLocalizedString(id)
	End Function
End Class
End Namespace
