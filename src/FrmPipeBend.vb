' Collects a set of MEP curves picked in Revit, plus an offset and an angle, then passes them to a
' PipeBendHandler and raises its external event, so the model change runs later in Revit's API
' context. Picking goes the same indirect way: the select button raises _pickEvent, Revit then
' calls PickHandler.Execute, and that calls OnSelectPipes, which fills _pipes. OnApply reads
' _pipes and the two text boxes, so a pick must finish before Apply does anything; until then it
' only shows a prompt. lblStatus is the feedback line that both paths update.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports System.Windows.Forms
Imports System.Drawing

Public Class FrmPipeBend

    ''' <summary>
    ''' Read at pick time and at apply time for the active UI document, so each step uses whatever
    ''' document is active at that moment rather than one fixed when the form was built.
    ''' </summary>
    Private _uiApp As UIApplication
    ''' <summary>
    ''' OnApply fills the properties of _handler and only then raises this event; raising returns at
    ''' once, and the handler runs when Revit next gets to it.
    ''' </summary>
    Private _externalEvent As ExternalEvent
    Private _handler As PipeBendHandler
    ''' <summary>
    ''' Stays Nothing until a pick succeeds. A cancelled pick leaves it as it was, and any other
    ''' pick failure sets it back to Nothing. OnApply refuses to run while it is Nothing or empty.
    ''' </summary>
    Private _pipes As List(Of MEPCurve)
    Private _pickEvent As ExternalEvent

    Public Sub New(uiApp As UIApplication, extEvt As ExternalEvent, handler As PipeBendHandler)
        _uiApp = uiApp
        _externalEvent = extEvt
        _handler = handler

        ' 視窗整體設置
        Me.Text = "管路翻彎設定"
        Me.Size = New System.Drawing.Size(420, 310)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        ' Manual start position makes Location count in screen coordinates, so the dialog opens at
        ' 200,200 every time.
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New System.Drawing.Point(200, 200)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        ' TopMost keeps the form in front of the Revit window while the user picks elements in the
        ' model.
        Me.TopMost = True
        Me.BackColor = System.Drawing.Color.White
        Me.Font = New System.Drawing.Font("Segoe UI", 11)
        Me.DoubleBuffered = True

        ' 標題
        Dim title As New System.Windows.Forms.Label With {
            .Text = "管路翻彎 - 高程調整",
            .Font = New System.Drawing.Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = System.Drawing.Color.FromArgb(30, 90, 180),
            .AutoSize = False,
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .Location = New System.Drawing.Point(20, 12),
            .Size = New System.Drawing.Size(370, 34)
        }

        ' 步驟說明
        Dim lblStep As New System.Windows.Forms.Label With {
            .Text = "步驟說明：" & vbCrLf &
            "1. 請先用Revit的[切斷工具]（Split Element）指定斷點。" & vbCrLf &
            "2. 選取要調整高程的管路，設定Offset與角度後執行。",
            .Font = New System.Drawing.Font("Segoe UI", 10, FontStyle.Regular),
            .ForeColor = System.Drawing.Color.FromArgb(100, 100, 100),
            .Location = New System.Drawing.Point(22, 50),
            .AutoSize = False,
            .Size = New System.Drawing.Size(370, 52)
        }

        ' 參數區
        Dim grpParam As New System.Windows.Forms.Panel With {
            .Location = New System.Drawing.Point(20, 110),
            .Size = New System.Drawing.Size(370, 50),
            .BackColor = System.Drawing.Color.Transparent
        }
        Dim lblOffset As New System.Windows.Forms.Label With {
            .Text = "Offset (mm):",
            .AutoSize = True,
            .Location = New System.Drawing.Point(0, 8),
            .Font = New System.Drawing.Font("Segoe UI", 11)
        }
        ' Defaults to 300 mm; the text is parsed only when Apply is pressed, so nothing checks it
        ' while typing.
        txtOffset = New System.Windows.Forms.TextBox With {.Text = "300", .Location = New System.Drawing.Point(100, 5), .Width = 80, .Font = New System.Drawing.Font("Segoe UI", 11)}

        Dim lblAngle As New System.Windows.Forms.Label With {
            .Text = "Angle (度):",
            .AutoSize = True,
            .Location = New System.Drawing.Point(200, 8),
            .Font = New System.Drawing.Font("Segoe UI", 11)
        }
        txtAngle = New System.Windows.Forms.TextBox With {.Text = "45", .Location = New System.Drawing.Point(285, 5), .Width = 60, .Font = New System.Drawing.Font("Segoe UI", 11)}

        ' Locations inside the panel are relative to it: the panel sits at 20,110, so txtOffset at
        ' 100,5 lands at 120,115 on the form.
        grpParam.Controls.AddRange({lblOffset, txtOffset, lblAngle, txtAngle})

        ' 按鈕區
        btnSelectPipes = New System.Windows.Forms.Button With {
            .Text = "選取管路",
            .Location = New System.Drawing.Point(20, 175),
            .Size = New System.Drawing.Size(110, 40),
            .BackColor = System.Drawing.Color.FromArgb(240, 243, 250),
            .FlatStyle = FlatStyle.Flat,
            .Font = New System.Drawing.Font("Segoe UI Semibold", 11, FontStyle.Bold),
            .ForeColor = System.Drawing.Color.FromArgb(30, 90, 180)
        }
        btnSelectPipes.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(200, 200, 230)
        btnSelectPipes.FlatAppearance.BorderSize = 1
        btnSelectPipes.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(220, 230, 250)

        btnApply = New System.Windows.Forms.Button With {
            .Text = "套用",
            .Location = New System.Drawing.Point(150, 175),
            .Size = New System.Drawing.Size(110, 40),
            .BackColor = System.Drawing.Color.FromArgb(30, 90, 180),
            .FlatStyle = FlatStyle.Flat,
            .Font = New System.Drawing.Font("Segoe UI Semibold", 11, FontStyle.Bold),
            .ForeColor = System.Drawing.Color.White
        }
        btnApply.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(30, 90, 180)
        btnApply.FlatAppearance.BorderSize = 0
        btnApply.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(45, 130, 220)

        btnClose = New System.Windows.Forms.Button With {
            .Text = "關閉",
            .Location = New System.Drawing.Point(280, 175),
            .Size = New System.Drawing.Size(110, 40),
            .BackColor = System.Drawing.Color.FromArgb(240, 243, 250),
            .FlatStyle = FlatStyle.Flat,
            .Font = New System.Drawing.Font("Segoe UI", 11, FontStyle.Regular),
            .ForeColor = System.Drawing.Color.Gray
        }
        btnClose.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(200, 200, 230)
        btnClose.FlatAppearance.BorderSize = 1
        btnClose.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(230, 230, 230)

        ' 狀態提示
        lblStatus = New System.Windows.Forms.Label With {
            .Text = "請先切斷並選取管路，再調整高程",
            .Location = New System.Drawing.Point(22, 235),
            .Size = New System.Drawing.Size(370, 25),
            .Font = New System.Drawing.Font("Segoe UI", 10, FontStyle.Italic),
            .ForeColor = System.Drawing.Color.FromArgb(180, 90, 30)
        }

        ' 事件綁定
        ' Picking needs the host's API context, so the button raises an event whose handler picks.
        _pickEvent = ExternalEvent.Create(New PickHandler(Me))
        ' Raise only queues the request. The pick prompt appears once Revit runs PickHandler, and
        ' the status line changes only after the pick ends.
        AddHandler btnSelectPipes.Click, Sub(s, e) _pickEvent.Raise()
        AddHandler btnApply.Click, AddressOf OnApply
        AddHandler btnClose.Click, Sub(s, e)
                                       Me.Close()
                                   End Sub

        ' These handlers swap BackColor on hover, and MouseLeave puts back the base colour given
        ' in each button's initializer, so the two values must be kept in step if a base colour
        ' changes.
        AddHandler btnApply.MouseEnter, Sub()
                                            btnApply.BackColor = System.Drawing.Color.FromArgb(45, 130, 220)
                                        End Sub
        AddHandler btnApply.MouseLeave, Sub()
                                            btnApply.BackColor = System.Drawing.Color.FromArgb(30, 90, 180)
                                        End Sub
        AddHandler btnSelectPipes.MouseEnter, Sub()
                                                  btnSelectPipes.BackColor = System.Drawing.Color.FromArgb(220, 230, 250)
                                              End Sub
        AddHandler btnSelectPipes.MouseLeave, Sub()
                                                  btnSelectPipes.BackColor = System.Drawing.Color.FromArgb(240, 243, 250)
                                              End Sub
        AddHandler btnClose.MouseEnter, Sub()
                                            btnClose.BackColor = System.Drawing.Color.FromArgb(230, 230, 230)
                                        End Sub
        AddHandler btnClose.MouseLeave, Sub()
                                            btnClose.BackColor = System.Drawing.Color.FromArgb(240, 243, 250)
                                        End Sub

        ' 組合到視窗
        Me.Controls.Add(title)
        Me.Controls.Add(lblStep)
        Me.Controls.Add(grpParam)
        Me.Controls.Add(btnSelectPipes)
        Me.Controls.Add(btnApply)
        Me.Controls.Add(btnClose)
        Me.Controls.Add(lblStatus)
    End Sub

    ' 選取管路
    Private Sub OnSelectPipes(sender As Object, e As EventArgs)
        Try
            Dim uiDoc = _uiApp.ActiveUIDocument
            ' PickObjects throws OperationCanceledException when the user presses Esc; _pipes is
            ' then not reassigned, so the earlier selection stays in effect for Apply.
            Dim refs = uiDoc.Selection.PickObjects(ObjectType.Element,
                                                   New PipeSelectionFilter(),
                                                   "請多選要調整的管路")
            ' OfType drops any element that is not an MEPCurve, including a Nothing result from
            ' GetElement. Picking three pipes gives a list of three and the status reads 已選取 3
            ' 條管路. If the pick returns no references, the list is empty, which OnApply later
            ' rejects.
            _pipes = refs.Select(Function(r) uiDoc.Document.GetElement(r.ElementId)) _
                        .OfType(Of MEPCurve)().ToList()
            lblStatus.Text = $"已選取 {_pipes.Count} 條管路"
            lblStatus.ForeColor = System.Drawing.Color.FromArgb(30, 90, 180)
        Catch ex As Autodesk.Revit.Exceptions.OperationCanceledException
            lblStatus.Text = "選取取消"
            lblStatus.ForeColor = System.Drawing.Color.FromArgb(180, 90, 30)
        Catch ex As Exception
            ' Any other failure drops the earlier selection, so Apply cannot run on stale pipes.
            _pipes = Nothing
            lblStatus.Text = ex.Message
            lblStatus.ForeColor = System.Drawing.Color.FromArgb(180, 90, 30)
        End Try
    End Sub

    ' 執行
    Private Sub OnApply(sender As Object, e As EventArgs)
        ' Guards both never picked (Nothing) and picked nothing (empty list); the handler is not
        ' touched in either case.
        If _pipes Is Nothing OrElse _pipes.Count = 0 Then
            MessageBox.Show("請先選取管路", "操作提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim offset_mm As Double, angle As Double
        ' Unparsable input shows a prompt and queues nothing. TryParse uses the current culture,
        ' so the decimal separator depends on system settings.
        If Not Double.TryParse(txtOffset.Text, offset_mm) OrElse Not Double.TryParse(txtAngle.Text, angle) Then
            MessageBox.Show("請輸入有效的 Offset 與角度", "操作提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The document is read again at click time from the active UI document and set together
        ' with the pipes, offset and angle before the event is raised.
        _handler.Document = _uiApp.ActiveUIDocument.Document
        _handler.Pipes = _pipes
        ' Revit's internal length unit is the foot, and one foot is 304.8 mm, so the default 300
        ' mm becomes 300 / 304.8 ≈ 0.984 ft.
        _handler.Offset = offset_mm / 304.8 ' mm 轉 Revit 的 feet
        ' The angle goes through as typed, in degrees per the label; no conversion happens here.
        _handler.Angle = angle
        _externalEvent.Raise()

        ' This text is set right after queuing, without waiting for the handler to run.
        lblStatus.Text = $"已套用高程與彎頭：{Now:HH:mm:ss}"
        lblStatus.ForeColor = System.Drawing.Color.FromArgb(30, 90, 180)
    End Sub

    ' Runs the pick when the host raises the event, inside its API context.
    Private Class PickHandler
        Implements IExternalEventHandler

        ''' <summary>
        ''' Holds the form so that the pick result and status text land on that form's fields.
        ''' </summary>
        Private ReadOnly _form As FrmPipeBend

        Public Sub New(form As FrmPipeBend)
            _form = form
        End Sub

        ''' <summary>
        ''' Called by Revit in its API context. The app argument is not used; the form's own _uiApp
        ''' supplies the document. As a nested class, PickHandler can call the form's private
        ''' OnSelectPipes.
        ''' </summary>
        Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
            _form.OnSelectPipes(_form, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Name Revit reports for this external event.
        ''' </summary>
        Public Function GetName() As String Implements IExternalEventHandler.GetName
            Return "選取管路"
        End Function
    End Class

    ' Revit 管件篩選器
    Private Class PipeSelectionFilter
        Implements ISelectionFilter

        ''' <summary>
        ''' MEPCurve is the shared base of pipes, ducts and similar MEP curves, so those can be
        ''' picked and other elements are rejected by the pick.
        ''' </summary>
        Public Function AllowElement(elem As Element) As Boolean Implements ISelectionFilter.AllowElement
            Return TypeOf elem Is MEPCurve
        End Function

        ''' <summary>
        ''' With ObjectType.Element picking, AllowElement does the filtering, and every reference on
        ''' an allowed element is accepted.
        ''' </summary>
        Public Function AllowReference(reference As Reference, position As XYZ) As Boolean Implements ISelectionFilter.AllowReference
            Return True
        End Function
    End Class
End Class
