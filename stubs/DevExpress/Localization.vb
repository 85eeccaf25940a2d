' Stand-in for the DevExpress localizer classes (DevExpress.Utils.Localization, XtraReports,
' XtraBars and XtraPrinting localizers): only the members MiniCAD calls. Not DevExpress code.
Namespace DevExpress.Utils.Localization
    ''' <summary>Base of the localizers: an id's default text is its name; derived classes override it.</summary>
    Public MustInherit Class XtraLocalizer(Of T As Structure)
        Public Overridable Function GetLocalizedString(id As T) As String
            ' Turns the enum name into the text by replacing underscores with spaces, so
            ' Menu_File_Exit reads "Menu File Exit". DevExpress localizers instead return the
            ' caption held in their string tables.
            Return id.ToString().Replace("_", " ")
        End Function
    End Class
End Namespace

Namespace DevExpress.XtraReports.Localization
    Public Class ReportLocalizer
        Inherits DevExpress.Utils.Localization.XtraLocalizer(Of ReportStringId)
        Public Shared Property Active As ReportLocalizer = New ReportResLocalizer()
        Public Shared Function GetString(id As ReportStringId) As String
            Return Active.GetLocalizedString(id)
        End Function
    End Class

    ''' <summary>
    ''' Overrides nothing here, so the default Active report localizer gives the name-based text of
    ''' the base class rather than DevExpress's resource captions. BarResLocalizer below is empty in
    ''' the same way.
    ''' </summary>
    Public Class ReportResLocalizer
        Inherits ReportLocalizer
    End Class

    Public Enum ReportStringId
        Caption_Components
        Caption_DataSources
        Caption_DesignerRules
        Caption_FormattingRules
        Caption_ProjectItems
        Caption_Report
        Caption_SolutionExplorer
        Caption_Styles
        Description_AddNewDataSource
        Description_AlignBottomSmart
        Description_AlignCenterHorizontallySmart
        Description_AlignCenterMenu
        Description_AlignCenterVerticallySmart
        Description_AlignLeftMenu
        Description_AlignLeftSmart
        Description_AlignRightMenu
        Description_AlignRightSmart
        Description_AlignToGridSmart
        Description_AlignTopSmart
        Description_BackColorMenu
        Description_BoldMenu
        Description_BringToFrontSmart
        Description_CascadeMenu
        Description_CenterHorizontally
        Description_CenterVertically
        Description_CloseReportMenu
        Description_CopyMenu
        Description_CreateNewReportMenu
        Description_CreateNewWithWizardMenu
        Description_CutMenu
        Description_DeleteMenu
        Description_ExitMenu
        Description_FileTabItem_WithHint_WithShortcut
        Description_ForeColorMenu
        Description_ItalicMenu
        Description_JustifyMenu
        Description_MakeFitToGridSmart
        Description_MakeSameHeightSmart
        Description_MakeSameSizeSmart
        Description_MakeSameWidthSmart
        Description_OpenReportMenu
        Description_PasteMenu
        Description_RedoMenu
        Description_SaveAllMenu
        Description_SaveReportAsMenu
        Description_SaveReportMenu
        Description_SelectAllMenu
        Description_SendToBackSmart
        Description_SpaceDecrease_Horizontal
        Description_SpaceEqually_Horizontal
        Description_SpaceIncrease_Horizontal
        Description_SpaceRemove_Horizontal
        Description_StandardViewMenu
        Description_TileHorizontalMenu
        Description_TileVerticalMenu
        Description_ToolWindowVisibility
        Description_ToolWindowVisibility_WithShortcut
        Description_UnderlineMenu
        Description_UndoMenu
        Description_Zoom
        Description_ZoomIn
        Description_ZoomOut
        Designer_Caption
        Designer_Category_Appearance
        Designer_Category_Behavior
        Designer_Category_Data
        Designer_Category_DataSources
        Designer_Category_Misc
        Designer_Category_PageSettings
        Designer_Category_Reference
        Designer_Category_Styles
        Designer_ConfirmSaving
        Designer_ConfirmSaving_SomeFiles
        Designer_ConvertBindingsToExpressions
        Designer_ConvertBindingsToExpressions_Convert
        Designer_ConvertBindingsToExpressions_LinkText
        Designer_ConvertBindingsToExpressions_RememberChoice
        Designer_ExpressionEditor_Caption
        Designer_FavoriteCategory
        Designer_FavoriteHint
        Designer_NoReportFoundAtUrl
        Designer_Null
        Designer_UI_ReportDockPanel_FileFilter
        Editor_Zoom
        ExplorerTree_Category_Bands
        ExplorerTree_Category_Controls
        ExplorerTree_Category_Report
        FieldList_Caption
        Menu_Align
        Menu_Align_Bottoms
        Menu_Align_Bottoms_Name
        Menu_Align_HCenters
        Menu_Align_HCenters_Name
        Menu_Align_Left
        Menu_Align_Left_Name
        Menu_Align_Right
        Menu_Align_Right_Name
        Menu_Align_ToGrid
        Menu_Align_ToGrid_Name
        Menu_Align_Tops
        Menu_Align_Tops_Name
        Menu_Align_VCenters
        Menu_Align_VCenters_Name
        Menu_BringToFront
        Menu_BringToFront_Name
        Menu_CenterHorizontally
        Menu_CenterHorizontally_Name
        Menu_CenterInForm
        Menu_CenterVertically
        Menu_CenterVertically_Name
        Menu_Copy
        Menu_Cut
        Menu_Edit
        Menu_Edit_Copy
        Menu_Edit_Cut
        Menu_Edit_Delete
        Menu_Edit_Paste
        Menu_Edit_Redo
        Menu_Edit_SelectAll
        Menu_Edit_Undo
        Menu_File
        Menu_File_Exit
        Menu_File_NewReport
        Menu_File_NewWithWizardReport
        Menu_File_OpenReport
        Menu_File_SaveAll
        Menu_File_SaveReport
        Menu_File_SaveReportAs
        Menu_Font
        Menu_Format
        Menu_Format_AlignCenter
        Menu_Format_AlignCenter_Name
        Menu_Format_AlignLeft
        Menu_Format_AlignLeft_Name
        Menu_Format_AlignRight
        Menu_Format_AlignRight_Name
        Menu_Format_BackColor
        Menu_Format_BackColor_Name
        Menu_Format_Bold
        Menu_Format_Bold_Name
        Menu_Format_FontName
        Menu_Format_FontSize
        Menu_Format_ForeColor
        Menu_Format_ForeColor_Name
        Menu_Format_Italic
        Menu_Format_Italic_Name
        Menu_Format_Justify
        Menu_Format_Justify_Name
        Menu_Format_Underline
        Menu_Format_Underline_Name
        Menu_Justify
        Menu_MakeSameSize
        Menu_MakeSameSize_Both
        Menu_MakeSameSize_Both_Name
        Menu_MakeSameSize_FitToGrid
        Menu_MakeSameSize_FitToGrid_Name
        Menu_MakeSameSize_Height
        Menu_MakeSameSize_Height_Name
        Menu_MakeSameSize_Width
        Menu_MakeSameSize_Width_Name
        Menu_Order
        Menu_Paste
        Menu_Redo
        Menu_SendToBack
        Menu_SendToBack_Name
        Menu_SpaceDecrease_Horizontal
        Menu_SpaceDecrease_Horizontal_Name
        Menu_SpaceDecrease_Vertical
        Menu_SpaceEqually
        Menu_SpaceEqually_Horizontal
        Menu_SpaceEqually_Horizontal_Name
        Menu_SpaceEqually_Vertical
        Menu_SpaceIncrease_Horizontal
        Menu_SpaceIncrease_Horizontal_Name
        Menu_SpaceIncrease_Vertical
        Menu_SpaceMakeVerticalEqually
        Menu_SpaceRemove_Horizontal
        Menu_SpaceRemove_Horizontal_Name
        Menu_SpaceRemove_Vertical
        Menu_TabbedGroups_Name
        Menu_Toolbars
        Menu_Undo
        Menu_View
        Menu_View_Properties
        Menu_View_Toolbox
        Menu_Window
        Menu_Windows
        Menu_Windows_Cascade
        Menu_Windows_MDIWindows_Close
        Menu_Windows_StandardView
        Menu_Windows_TileHorizontal
        Menu_Windows_TileVertical
        Misc_NoFavoritePropertiesSelected
        Misc_None
        ReportToolbar_Zoom
        ReportToolbar_ZoomIn
        ReportToolbar_ZoomOut
        ToolBox_Section_Pointer
        ToolBox_Section_StandardControls
        ToolBox_Title
        Toolbar_FormattingToolbar
        Toolbar_LayoutToolbar
        Toolbar_MainMenu
        Toolbar_OpenFile
        Toolbar_SaveFile
        Toolbar_StandardToolbar
        Toolbar_StatusBar
        Toolbar_ZoomBar
        UI_GroupAndSort_Caption
        UI_None
    End Enum
End Namespace

Namespace DevExpress.XtraBars.Localization
    Public Class BarLocalizer
        Inherits DevExpress.Utils.Localization.XtraLocalizer(Of BarString)
        Public Shared Property Active As BarLocalizer = New BarResLocalizer()
        Public Shared Function GetString(id As BarString) As String
            Return Active.GetLocalizedString(id)
        End Function
    End Class

    Public Class BarResLocalizer
        Inherits BarLocalizer
    End Class

    Public Enum BarString
        AddRemoveButtons
        Close
        Customization1
        Customize
        Formname
        MDIChildSystemMenuCloseItem
        MDIChildSystemMenuHelpItem
        MDIChildSystemMenuMaximizeItem
        MDIChildSystemMenuMinimizeItem
        MDIChildSystemMenuRestoreItem
        NewToolbar
        PopupMenuEditer
        Rename
        ResetToolbar
        ShowShortcutKeysInScreenTips
        ShowToolbarScreenTips
        ToolbarName
        Visible
    End Enum
End Namespace

Namespace DevExpress.XtraBars
    ' MiniCAD imports this namespace; the localizers above live in its Localization part.
    Friend Module XtraBarsNamespace
    End Module
End Namespace

Namespace DevExpress.XtraPrinting.Localization
    Public Class PreviewLocalizer
        Inherits DevExpress.Utils.Localization.XtraLocalizer(Of PreviewStringId)
        Public Shared Property Active As PreviewLocalizer = New PreviewLocalizer()
        Public Shared Function GetString(id As PreviewStringId) As String
            Return Active.GetLocalizedString(id)
        End Function
    End Class

    Public Enum PreviewStringId
        DefaultFormSettingsCaption
        ParametersPanelAppearance_Settings
        Toolbar_ItemCaption_Refresh
    End Enum
End Namespace
