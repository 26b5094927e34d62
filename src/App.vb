' Registers the add-in's ribbon when Revit starts. OnStartup reads localized labels from the
' GarveDex.Strings resources, creates a main tab and an MEP tab, and fills their panels through
' AddPushButton and AddGridIntersectionSplitButton. Each button binds a command by its full type
' name in the add-in assembly. Before finishing, CheckHasNewVersion compares the running assembly
' version with a version string downloaded over the web, and AddUpdateButton appends an update
' button to the About panel only when the online version is higher. OnShutdown returns success
' without teardown.
Imports Autodesk.Revit.UI
Imports System.Reflection
Imports System.Windows.Media.Imaging
Imports System.IO

Public Class App
    Implements IExternalApplication

    Dim updateButtonPanel As RibbonPanel = Nothing ' 更新按鈕所在 Panel

    Public Function OnStartup(ByVal controlledApp As UIControlledApplication) As Result Implements IExternalApplication.OnStartup
        ' All main-tab labels come from this one manager, so they follow the current UI culture; a
        ' key missing from the resources yields Nothing rather than an exception.
        Dim rm As New System.Resources.ResourceManager("GarveDex.Strings", GetType(GarveDex.App).Assembly)
        DpiUtil.EnableDpiAwareness() ' 確保高 DPI 支援

        ' 建立主要工具標籤（Tab）
        Dim tabName As String = rm.GetString("Tab_Main")
        Try
            ' CreateRibbonTab throws when a tab with this name already exists, so the exception is
            ' swallowed and the panels below are added to the existing tab.
            controlledApp.CreateRibbonTab(tabName)
        Catch ex As Exception
            ' Tab 已存在則略過
        End Try

        ' --- 視圖檢視 Panel ---
        Dim panelView As RibbonPanel = controlledApp.CreateRibbonPanel(tabName, rm.GetString("Panel_View"))
        ' The command name becomes "GarveDex." plus this text and must match a command class in
        ' Globals.AssemblyPath. The icon name is expanded to _32.png and _16.png files.
        AddPushButton(panelView, rm.GetString("Btn_ToggleBg"), "CmdToggleBg", "bg_toggle") ' 底圖切換
        AddPushButton(panelView, rm.GetString("Btn_Isolate3D"), "CmdIsolate3D", "isolate3d") ' 3D 抽離視圖
        AddPushButton(panelView, rm.GetString("Btn_SectionByBox"), "CmdSectionByBox", "section") ' 剖面框剖面
        ' The grid intersection entry is a split button holding the mark and clear commands, not a
        ' single push button.
        AddGridIntersectionSplitButton(panelView, rm) ' 軸線交點標記（含清除）

        ' --- 參數與編輯 Panel ---
        Dim panelParameter As RibbonPanel = controlledApp.CreateRibbonPanel(tabName, rm.GetString("Panel_Parameter"))
        AddPushButton(panelParameter, rm.GetString("Btn_WriteSleeveParameter"), "CmdWriteSleeveParameter", "edit_pencil") ' 穿樓板參數寫入

        ' --- 元素定位與篩選 Panel ---
        Dim panelElement As RibbonPanel = controlledApp.CreateRibbonPanel(tabName, rm.GetString("Panel_Element"))
        AddPushButton(panelElement, rm.GetString("Btn_ElementFilter"), "CmdElementFilter", "filter") ' 元素選取篩選器
        AddPushButton(panelElement, rm.GetString("Btn_ElementCenter"), "CmdElementCenter", "center") ' 將選取元素置中
        AddPushButton(panelElement, rm.GetString("Btn_ElementColor"), "CmdElementColor", "color") ' 元素顏色分類

        ' --- 資料作業 Panel ---
        Dim panelData As RibbonPanel = controlledApp.CreateRibbonPanel(tabName, rm.GetString("Panel_Data"))
        AddPushButton(panelData, rm.GetString("Btn_ExportSchedule"), "CmdExportSchedule", "export") ' 明細表匯出工具
        AddPushButton(panelData, rm.GetString("Btn_FilterSync"), "CmdFilterSync", "filtersyn") ' 篩選器同步工具

        ' --- 關於 Panel ---
        Dim panelAbout As RibbonPanel = controlledApp.CreateRibbonPanel(tabName, rm.GetString("Panel_About"))
        AddPushButton(panelAbout, rm.GetString("Btn_About"), "CmdAbout", "about") ' 關於插件

        ' DownloadString is synchronous, so startup waits for the version check; on any failure or
        ' no newer version the About panel keeps only the About button.
        If CheckHasNewVersion() Then
            AddUpdateButton(panelAbout, rm) ' 檢查是否有新版本，有的話會自動加一個更新按鈕
        End If


        '-----------------------------------------------------------------


        ' --- 建立機電工具Tab ---
        Dim mepTabName As String = rm.GetString("Tab_MEP")
        ' Same duplicate-tab guard as for the main tab.
        Try
            controlledApp.CreateRibbonTab(mepTabName)
        Catch ex As Exception
            ' Tab 已存在則略過
        End Try

        ' --- 建立模型工具Panel ---
        Dim panelMain As RibbonPanel = controlledApp.CreateRibbonPanel(mepTabName, "建模工具")
        ' These MEP captions are literal strings, not resource keys, so they stay the same in
        ' every UI culture.
        AddPushButton(panelMain, "圖塊族群", "CmdMepFamilyInsert", "auto_family") ' 汎用圖塊清冊匯入
        AddPushButton(panelMain, "管路翻彎", "CmdPipeBend", "bend")  ' 管路翻彎

        '-----------------------------------------------------------------

        Return Result.Succeeded
    End Function

    ''' <summary>
    ''' Returns Succeeded with no teardown.
    ''' </summary>
    Public Function OnShutdown(ByVal controlledApp As UIControlledApplication) As Result Implements IExternalApplication.OnShutdown
        Return Result.Succeeded
    End Function

    ' 高 DPI 的「無形視窗宿主」，跳出 WinForm 自訂視窗時可做為 owner
    Private Shared dummyForm As New Form()

    '--------------設定按鈕--------------
    ' 小工具：新增一顆按鈕
    Private Sub AddPushButton(panel As RibbonPanel, btnName As String, commandClass As String, iconBaseName As String)
        ' The internal name and caption are both btnName, and Revit requires unique item names
        ' within a panel, so two buttons on one panel need different captions.
        Dim btnData As New PushButtonData(btnName, btnName, Globals.AssemblyPath, $"GarveDex.{commandClass}")

        ' 設定圖示（Icon）
        Dim largeIcon As New Uri($"{Globals.ImageBasePath}{iconBaseName}_32.png") ' 32×32 大圖示路徑
        ' Paths are built by plain concatenation, so ImageBasePath must end with a separator; for
        ' example, "filter" gives filter_32.png and filter_16.png under that folder.
        Dim smallIcon As New Uri($"{Globals.ImageBasePath}{iconBaseName}_16.png") ' 16×16 小圖示路徑

        ' 若找不到 32×32 的大圖示，改用預設 icon
        If largeIcon Is Nothing Then largeIcon = New Uri(Path.Combine(Globals.ImageBasePath, "default_icon.png"))

        If largeIcon IsNot Nothing Then
            btnData.LargeImage = New BitmapImage(largeIcon)
            btnData.Image = New BitmapImage(smallIcon)
        End If

        ' 新增連結 Help 按鈕
        btnData.SetContextualHelp(New ContextualHelp(ContextualHelpType.Url,
        "https://videos.example/playlist"))

        ' 建立按鈕項目
        Dim btn As PushButton = panel.AddItem(btnData)
        ' The tooltip repeats the caption, and every button made here gets the same contextual
        ' help link.
        btn.ToolTip = btnName ' 滑鼠停留時顯示提示文字
    End Sub

    ' 軸線交點分割按鈕
    Private Sub AddGridIntersectionSplitButton(panel As RibbonPanel, rm As System.Resources.ResourceManager)
        ' The split button has a fixed internal name, so this method can be called only once per
        ' panel.
        Dim splitBtnData As New SplitButtonData("GridIntersectionSplit", rm.GetString("Btn_GridIntersection"))
        Dim splitBtn As SplitButton = panel.AddItem(splitBtnData)

        ' --- 主要功能按鈕：標記交點 ---
        Dim markBtnData As New PushButtonData("MarkGridIntersection", rm.GetString("Btn_GridIntersection"), Globals.AssemblyPath, "GarveDex.CmdGridIntersection")
        ' Only a 32 px image is set for each member, unlike AddPushButton, which also sets a 16 px
        ' image.
        Dim markIcon As New Uri($"{Globals.ImageBasePath}grid_32.png")
        If markIcon IsNot Nothing Then markBtnData.LargeImage = New BitmapImage(markIcon)
        markBtnData.ToolTip = rm.GetString("Tip_GridIntersection")
        ' Members are added in order, so the mark command comes first and the clear command
        ' second.
        splitBtn.AddPushButton(markBtnData)

        ' --- 第二項功能按鈕：清除標記 ---
        Dim clearBtnData As New PushButtonData("ClearGridIntersection", rm.GetString("Btn_ClearMark"), Globals.AssemblyPath, "GarveDex.CmdClearGridIntersection")
        Dim clearIcon As New Uri($"{Globals.ImageBasePath}clear_32.png")
        If clearIcon IsNot Nothing Then clearBtnData.LargeImage = New BitmapImage(clearIcon)
        clearBtnData.ToolTip = rm.GetString("Tip_ClearMark")
        splitBtn.AddPushButton(clearBtnData)
    End Sub

    '--------------更新--------------
    Private Function CheckHasNewVersion() As Boolean
        ' Any failure (no network, bad response, unparsable text) is swallowed and treated as no
        ' update.
        Try
            Dim localVer As Version = Assembly.GetExecutingAssembly().GetName().Version

            Using client As New Net.WebClient()
                ' Trim removes surrounding whitespace, such as a trailing newline, before the text
                ' is parsed as a Version.
                Dim onlineVerStr As String = client.DownloadString("https://addin.example/version.txt").Trim()
                If Not String.IsNullOrEmpty(onlineVerStr) Then
                    Dim onlineVer As New Version(onlineVerStr)
                    Return onlineVer > localVer
                End If
            End Using
        Catch ex As Exception
        End Try

        ' Reached on empty text or after any exception.
        Return False
    End Function

    Private Sub AddUpdateButton(panel As RibbonPanel, rm As System.Resources.ResourceManager)
        ' Unlike the other buttons, this one takes its assembly path from the executing assembly's
        ' Location rather than Globals.AssemblyPath.
        Dim updateBtnData As New PushButtonData(
        "btnUpdate",
        rm.GetString("Btn_Update"),
        Assembly.GetExecutingAssembly().Location,
        "GarveDex.CmdOpenUpdateUrl"
    )
        Dim iconUri As New Uri($"{Globals.ImageBasePath}update_32.png")
        If iconUri IsNot Nothing Then updateBtnData.LargeImage = New BitmapImage(iconUri)
        updateBtnData.ToolTip = rm.GetString("Tip_Update")

        ' Added last, so it follows the About button on the panel.
        panel.AddItem(updateBtnData)
    End Sub

End Class
