Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Strings
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New()
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GarveDex.Strings", GetType(Strings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property Btn_About() As String
            Get
                Return ResourceManager.GetString("Btn_About", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_ClearMark() As String
            Get
                Return ResourceManager.GetString("Btn_ClearMark", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_ElementCenter() As String
            Get
                Return ResourceManager.GetString("Btn_ElementCenter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_ElementColor() As String
            Get
                Return ResourceManager.GetString("Btn_ElementColor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_ElementFilter() As String
            Get
                Return ResourceManager.GetString("Btn_ElementFilter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_Execute() As String
            Get
                Return ResourceManager.GetString("Btn_Execute", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_ExportSchedule() As String
            Get
                Return ResourceManager.GetString("Btn_ExportSchedule", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_FilterSync() As String
            Get
                Return ResourceManager.GetString("Btn_FilterSync", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_FlipFamily() As String
            Get
                Return ResourceManager.GetString("Btn_FlipFamily", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_GridIntersection() As String
            Get
                Return ResourceManager.GetString("Btn_GridIntersection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_Isolate3D() As String
            Get
                Return ResourceManager.GetString("Btn_Isolate3D", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_SectionByBox() As String
            Get
                Return ResourceManager.GetString("Btn_SectionByBox", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_ToggleBg() As String
            Get
                Return ResourceManager.GetString("Btn_ToggleBg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_Update() As String
            Get
                Return ResourceManager.GetString("Btn_Update", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Btn_WriteSleeveParameter() As String
            Get
                Return ResourceManager.GetString("Btn_WriteSleeveParameter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdElementCenter_BBoxMessage() As String
            Get
                Return ResourceManager.GetString("CmdElementCenter_BBoxMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdElementCenter_BBoxTitle() As String
            Get
                Return ResourceManager.GetString("CmdElementCenter_BBoxTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdElementCenter_CancelMessage() As String
            Get
                Return ResourceManager.GetString("CmdElementCenter_CancelMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdElementCenter_CancelTitle() As String
            Get
                Return ResourceManager.GetString("CmdElementCenter_CancelTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdElementCenter_PromptPick() As String
            Get
                Return ResourceManager.GetString("CmdElementCenter_PromptPick", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdElementFilter_NoCategory() As String
            Get
                Return ResourceManager.GetString("CmdElementFilter_NoCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdElementFilter_ResultNotFound() As String
            Get
                Return ResourceManager.GetString("CmdElementFilter_ResultNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdElementFilter_ResultTitle() As String
            Get
                Return ResourceManager.GetString("CmdElementFilter_ResultTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdElementFilter_Title() As String
            Get
                Return ResourceManager.GetString("CmdElementFilter_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdExportSchedule_ErrorMessage() As String
            Get
                Return ResourceManager.GetString("CmdExportSchedule_ErrorMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdExportSchedule_ErrorTitle() As String
            Get
                Return ResourceManager.GetString("CmdExportSchedule_ErrorTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdExportSchedule_FeatureLog() As String
            Get
                Return ResourceManager.GetString("CmdExportSchedule_FeatureLog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdExportSchedule_FileFilter() As String
            Get
                Return ResourceManager.GetString("CmdExportSchedule_FileFilter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdIsolate3D_Create3DView() As String
            Get
                Return ResourceManager.GetString("CmdIsolate3D_Create3DView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdIsolate3D_Error_NoLevel() As String
            Get
                Return ResourceManager.GetString("CmdIsolate3D_Error_NoLevel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdIsolate3D_FeatureLog() As String
            Get
                Return ResourceManager.GetString("CmdIsolate3D_FeatureLog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdIsolate3D_Toggle3DView() As String
            Get
                Return ResourceManager.GetString("CmdIsolate3D_Toggle3DView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdSectionByBox_Error_NoLevel() As String
            Get
                Return ResourceManager.GetString("CmdSectionByBox_Error_NoLevel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdSectionByBox_ErrorTitle() As String
            Get
                Return ResourceManager.GetString("CmdSectionByBox_ErrorTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdSectionByBox_FeatureLog() As String
            Get
                Return ResourceManager.GetString("CmdSectionByBox_FeatureLog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdSectionByBox_PickBoxErrorMsg() As String
            Get
                Return ResourceManager.GetString("CmdSectionByBox_PickBoxErrorMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdSectionByBox_PickBoxErrorTitle() As String
            Get
                Return ResourceManager.GetString("CmdSectionByBox_PickBoxErrorTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdSectionByBox_PickBoxPrompt() As String
            Get
                Return ResourceManager.GetString("CmdSectionByBox_PickBoxPrompt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdSectionByBox_PlanPromptMsg() As String
            Get
                Return ResourceManager.GetString("CmdSectionByBox_PlanPromptMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdSectionByBox_PlanPromptTitle() As String
            Get
                Return ResourceManager.GetString("CmdSectionByBox_PlanPromptTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdSectionByBox_SectionDirError() As String
            Get
                Return ResourceManager.GetString("CmdSectionByBox_SectionDirError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CmdSectionByBox_TransactionTitle() As String
            Get
                Return ResourceManager.GetString("CmdSectionByBox_TransactionTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Dlg_MepInsert_Title() As String
            Get
                Return ResourceManager.GetString("Dlg_MepInsert_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementColor_Apply() As String
            Get
                Return ResourceManager.GetString("FrmElementColor_Apply", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementColor_ApplyAllViews() As String
            Get
                Return ResourceManager.GetString("FrmElementColor_ApplyAllViews", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementColor_ByCategory() As String
            Get
                Return ResourceManager.GetString("FrmElementColor_ByCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementColor_ByElement() As String
            Get
                Return ResourceManager.GetString("FrmElementColor_ByElement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementColor_ColorPicker() As String
            Get
                Return ResourceManager.GetString("FrmElementColor_ColorPicker", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementColor_Mode() As String
            Get
                Return ResourceManager.GetString("FrmElementColor_Mode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementColor_Opacity() As String
            Get
                Return ResourceManager.GetString("FrmElementColor_Opacity", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementColor_Reset() As String
            Get
                Return ResourceManager.GetString("FrmElementColor_Reset", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementColor_Setting() As String
            Get
                Return ResourceManager.GetString("FrmElementColor_Setting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementColor_Title() As String
            Get
                Return ResourceManager.GetString("FrmElementColor_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementFilter_Cancel() As String
            Get
                Return ResourceManager.GetString("FrmElementFilter_Cancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementFilter_CompCol() As String
            Get
                Return ResourceManager.GetString("FrmElementFilter_CompCol", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementFilter_Ok() As String
            Get
                Return ResourceManager.GetString("FrmElementFilter_Ok", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementFilter_ParamCol() As String
            Get
                Return ResourceManager.GetString("FrmElementFilter_ParamCol", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementFilter_Title() As String
            Get
                Return ResourceManager.GetString("FrmElementFilter_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmElementFilter_ValueCol() As String
            Get
                Return ResourceManager.GetString("FrmElementFilter_ValueCol", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_Apply() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_Apply", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_ApplyDone() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_ApplyDone", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_ApplyDone_Title() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_ApplyDone_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_Cancel() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_Cancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_DeleteTemplate() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_DeleteTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_DGV_Enable() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_DGV_Enable", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_DGV_FillColor() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_DGV_FillColor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_DGV_Halftone() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_DGV_Halftone", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_DGV_LineColor() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_DGV_LineColor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_DGV_Name() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_DGV_Name", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_DGV_Visible() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_DGV_Visible", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_FilterLabel() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_FilterLabel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_Hint_All() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_Hint_All", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_Hint_Duplicate() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_Hint_Duplicate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_Hint_None() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_Hint_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_LoadTemplate() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_LoadTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_OnlyOneTemplate() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_OnlyOneTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_Overwrite_All() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_Overwrite_All", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_Overwrite_Duplicate() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_Overwrite_Duplicate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_Overwrite_None() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_Overwrite_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_OverwriteLabel() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_OverwriteLabel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_SearchFilter() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_SearchFilter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_SearchTemplate() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_SearchTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_Title() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_ViewTemplateLabel() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_ViewTemplateLabel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmFilterSync_Warning_SelectTarget() As String
            Get
                Return ResourceManager.GetString("FrmFilterSync_Warning_SelectTarget", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmIsolate3D_TipBody() As String
            Get
                Return ResourceManager.GetString("FrmIsolate3D_TipBody", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmIsolate3D_TipTitle() As String
            Get
                Return ResourceManager.GetString("FrmIsolate3D_TipTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmIsolate3D_Title() As String
            Get
                Return ResourceManager.GetString("FrmIsolate3D_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_Activate() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_Activate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_Activated() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_Activated", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_ActivateFailed() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_ActivateFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_Contact() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_Contact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_MachineCode() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_MachineCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_RegCode() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_RegCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_RegCode_Invalid() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_RegCode_Invalid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_RegCode_Required() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_RegCode_Required", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_Title() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_TrialExpired() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_TrialExpired", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_TrialInfo() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_TrialInfo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmLicenseForm_Version() As String
            Get
                Return ResourceManager.GetString("FrmLicenseForm_Version", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmSectionDirection_Down() As String
            Get
                Return ResourceManager.GetString("FrmSectionDirection_Down", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmSectionDirection_Label() As String
            Get
                Return ResourceManager.GetString("FrmSectionDirection_Label", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmSectionDirection_Left() As String
            Get
                Return ResourceManager.GetString("FrmSectionDirection_Left", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmSectionDirection_Right() As String
            Get
                Return ResourceManager.GetString("FrmSectionDirection_Right", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmSectionDirection_Title() As String
            Get
                Return ResourceManager.GetString("FrmSectionDirection_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmSectionDirection_Up() As String
            Get
                Return ResourceManager.GetString("FrmSectionDirection_Up", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmTextTypeSelect_Label() As String
            Get
                Return ResourceManager.GetString("FrmTextTypeSelect_Label", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmTextTypeSelect_OK() As String
            Get
                Return ResourceManager.GetString("FrmTextTypeSelect_OK", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrmTextTypeSelect_Title() As String
            Get
                Return ResourceManager.GetString("FrmTextTypeSelect_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lbl_BlockCad() As String
            Get
                Return ResourceManager.GetString("Lbl_BlockCad", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lbl_CadFile() As String
            Get
                Return ResourceManager.GetString("Lbl_CadFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lbl_CadSetting() As String
            Get
                Return ResourceManager.GetString("Lbl_CadSetting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lbl_Catalog() As String
            Get
                Return ResourceManager.GetString("Lbl_Catalog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lbl_Category() As String
            Get
                Return ResourceManager.GetString("Lbl_Category", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lbl_Elevation() As String
            Get
                Return ResourceManager.GetString("Lbl_Elevation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lbl_FamilyName() As String
            Get
                Return ResourceManager.GetString("Lbl_FamilyName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lbl_FamilySetting() As String
            Get
                Return ResourceManager.GetString("Lbl_FamilySetting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lbl_FamilyType() As String
            Get
                Return ResourceManager.GetString("Lbl_FamilyType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lbl_Image() As String
            Get
                Return ResourceManager.GetString("Lbl_Image", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lbl_Setting() As String
            Get
                Return ResourceManager.GetString("Lbl_Setting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Msg_ClearMark_ErrorLog() As String
            Get
                Return ResourceManager.GetString("Msg_ClearMark_ErrorLog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Msg_ClearMark_NotFound() As String
            Get
                Return ResourceManager.GetString("Msg_ClearMark_NotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Msg_ClearMark_Title() As String
            Get
                Return ResourceManager.GetString("Msg_ClearMark_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Msg_GridMark_Log() As String
            Get
                Return ResourceManager.GetString("Msg_GridMark_Log", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Msg_GridMark_NoIntersection() As String
            Get
                Return ResourceManager.GetString("Msg_GridMark_NoIntersection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Msg_GridMark_NoTextType() As String
            Get
                Return ResourceManager.GetString("Msg_GridMark_NoTextType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Msg_GridMark_RequirePlan() As String
            Get
                Return ResourceManager.GetString("Msg_GridMark_RequirePlan", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Msg_GridMark_Title() As String
            Get
                Return ResourceManager.GetString("Msg_GridMark_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Msg_GridMark_TooFewGrids() As String
            Get
                Return ResourceManager.GetString("Msg_GridMark_TooFewGrids", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Msg_TrialExpired_Body() As String
            Get
                Return ResourceManager.GetString("Msg_TrialExpired_Body", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Msg_TrialExpired_Title() As String
            Get
                Return ResourceManager.GetString("Msg_TrialExpired_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Operator_Contains() As String
            Get
                Return ResourceManager.GetString("Operator_Contains", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Operator_EndsWith() As String
            Get
                Return ResourceManager.GetString("Operator_EndsWith", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Operator_Equals() As String
            Get
                Return ResourceManager.GetString("Operator_Equals", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Operator_Greater() As String
            Get
                Return ResourceManager.GetString("Operator_Greater", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Operator_GreaterOrEqual() As String
            Get
                Return ResourceManager.GetString("Operator_GreaterOrEqual", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Operator_Less() As String
            Get
                Return ResourceManager.GetString("Operator_Less", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Operator_LessOrEqual() As String
            Get
                Return ResourceManager.GetString("Operator_LessOrEqual", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Operator_NotEquals() As String
            Get
                Return ResourceManager.GetString("Operator_NotEquals", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Operator_StartsWith() As String
            Get
                Return ResourceManager.GetString("Operator_StartsWith", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Opt_HostFace() As String
            Get
                Return ResourceManager.GetString("Opt_HostFace", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Opt_HostLevel() As String
            Get
                Return ResourceManager.GetString("Opt_HostLevel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Opt_HostRef() As String
            Get
                Return ResourceManager.GetString("Opt_HostRef", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Opt_NonHost() As String
            Get
                Return ResourceManager.GetString("Opt_NonHost", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Panel_About() As String
            Get
                Return ResourceManager.GetString("Panel_About", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Panel_Data() As String
            Get
                Return ResourceManager.GetString("Panel_Data", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Panel_Element() As String
            Get
                Return ResourceManager.GetString("Panel_Element", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Panel_Parameter() As String
            Get
                Return ResourceManager.GetString("Panel_Parameter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Panel_View() As String
            Get
                Return ResourceManager.GetString("Panel_View", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Tab_Main() As String
            Get
                Return ResourceManager.GetString("Tab_Main", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Tab_MEP() As String
            Get
                Return ResourceManager.GetString("Tab_MEP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Tip_ClearMark() As String
            Get
                Return ResourceManager.GetString("Tip_ClearMark", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Tip_GridIntersection() As String
            Get
                Return ResourceManager.GetString("Tip_GridIntersection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Tip_Update() As String
            Get
                Return ResourceManager.GetString("Tip_Update", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Val_AirTerminals() As String
            Get
                Return ResourceManager.GetString("Val_AirTerminals", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
