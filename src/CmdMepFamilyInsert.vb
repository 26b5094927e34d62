' Places instances of a chosen family type at every copy of a named block in a CAD file, working
' in the active plan view. After the licence and trial gate and a plan-view check, a modal form
' supplies the CAD file, block name, category, family, type, elevation and X/Y offsets in
' millimetres. RevitAPIUtils supplies the block positions and rotations and looks up the family
' symbol by category, family and type name. All instances are created, shifted and rotated inside
' one transaction, and the outcome is reported to UsageTracker.
Imports System.Resources
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
Public Class CmdMepFamilyInsert
    Implements Autodesk.Revit.UI.IExternalCommand

    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim uidoc As UIDocument = commandData.Application.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        ' 獲取本地化資源管理器
        Dim rm As New ResourceManager("GarveDex.Strings", Globals.Assembly)

        ' --- 授權與試用期檢查 ---
        Dim machineCode As String = LicenseManager.GetMachineCode()

        ' Licensed machines skip the trial check entirely. An unlicensed one carries on only while
        ' the trial has not expired; otherwise the licence form is shown and the command cancels.
        If Not LicenseManager.IsLicensed(machineCode) Then
            If TrialManager.IsTrialExpired() Then
                MessageBox.Show(rm.GetString("Msg_TrialExpired_Body"), rm.GetString("Msg_TrialExpired_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Dim licenseForm As New FrmLicenseForm(machineCode)
                licenseForm.ShowDialog()
                Return Result.Cancelled
            End If
        End If
        ' --- 檢查結束 ---

        ' 檢查是否在平面視圖中
        Dim planView As ViewPlan = TryCast(doc.ActiveView, ViewPlan)
        ' A non-plan view ends with Succeeded rather than Cancelled, so it is not reported to
        ' Revit as a failure.
        If planView Is Nothing Then
            TaskDialog.Show(rm.GetString("CmdSectionByBox_PlanPromptTitle"), rm.GetString("CmdSectionByBox_PlanPromptMsg"))
            Return Result.Succeeded
        End If

        ' 彈出視窗讓使用者設定插入參數
        Dim insertForm As New FrmMepInsertFamily(doc)
        insertForm.ShowDialog()
        If insertForm.DialogResult = DialogResult.OK Then
            Dim cadFile As String = insertForm.CadFile
            Dim cadBlock As String = insertForm.CadBlock
            Dim category As BuiltInCategory = insertForm.Category
            Dim familyName As String = insertForm.FamilyName
            Dim typeName As String = insertForm.FamilyType
            Dim elevationValue As Double = insertForm.ElevationValue
            Dim offsetX As Double = insertForm.OffsetX
            Dim offsetY As Double = insertForm.OffsetY

            Try
                ' 讀取 CAD 中指定名稱的圖塊
                Dim blocks As List(Of RevitAPIUtils.BlockInfo) = RevitAPIUtils.GetCadBlocksByName(doc, cadFile, cadBlock)
                If blocks.Count = 0 Then
                    TaskDialog.Show("MEP族群自動插入", String.Format("找不到Block: {0}", cadBlock))
                    Return Result.Cancelled
                End If

                ' 尋找對應的族群類型
                Dim symbol As FamilySymbol = RevitAPIUtils.FindFamilySymbol(doc, category, familyName, typeName)
                If symbol Is Nothing Then
                    TaskDialog.Show("MEP族群自動插入", "找不到對應的族群類型。")
                    Return Result.Cancelled
                End If

                ' Disposing the transaction without Commit rolls it back, so an exception part way
                ' through the loop discards every instance already placed.
                Using trans As New Transaction(doc, "MEP族群自動插入")
                    trans.Start()
                    ' An inactive symbol must be activated before NewFamilyInstance can place it,
                    ' and activation changes the model, so it sits inside the transaction.
                    If Not symbol.IsActive Then symbol.Activate()
                    Dim insertedCount As Integer = 0

                    For Each block As RevitAPIUtils.BlockInfo In blocks
                        ' 高度由公釐換算為英尺
                        Dim insertPoint As XYZ = block.Origin
                        ' Only the block's plan X and Y are kept and Z is replaced by the form's
                        ' elevation; for example, 3000 mm / 304.8 gives about 9.84 ft.
                        insertPoint = New XYZ(insertPoint.X, insertPoint.Y, elevationValue / 304.8)
                        Dim instance As FamilyInstance = Nothing
                        ' If the active view has no associated level, no instance is created and
                        ' the block is skipped without notice, so insertedCount can end up lower
                        ' than blocks.Count.
                        Dim viewLevel As Level = doc.ActiveView.GenLevel
                        If viewLevel IsNot Nothing Then instance = doc.Create.NewFamilyInstance(insertPoint, symbol, viewLevel, StructuralType.NonStructural)
                        If instance IsNot Nothing Then
                            ' The offsets are applied as a separate move after placement; an
                            ' offsetX of 500 mm moves the instance about 1.64 ft along X.
                            ElementTransformUtils.MoveElement(doc, instance.Id, New XYZ(offsetX / 304.8, offsetY / 304.8, 0))
                            ' 依圖塊角度旋轉
                            If block.Rotation <> 0 Then
                                ' The axis is a vertical line through the block's unshifted
                                ' origin, and block.Rotation is passed through unchanged as the
                                ' angle.
                                Dim axis As Line = Line.CreateBound(block.Origin, New XYZ(block.Origin.X, block.Origin.Y, 10))
                                ElementTransformUtils.RotateElement(doc, instance.Id, axis, block.Rotation)
                            End If
                            insertedCount += 1
                        End If
                    Next

                    trans.Commit()
                    TaskDialog.Show("MEP族群自動插入", String.Format("成功插入 {0} 個族群。", insertedCount))
                End Using

                ' The early returns for a missing block or symbol skip tracking. An exception is
                ' shown and logged, but the command still returns Succeeded.
                UsageTracker.TrackFeature("插入族群", Environment.UserName)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "錯誤")
                UsageTracker.TrackError("插入族群", ex, Environment.UserName)
            End Try
        End If
        Return Result.Succeeded
    End Function
End Class
