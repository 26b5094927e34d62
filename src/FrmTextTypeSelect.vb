' Builds a small DPI-scaled dialog that lists the given text note types in a read-only drop-down.
' On OK it exposes the chosen type's ElementId through SelectedTypeId. Captions come from the
' GarveDex.Strings resources, located through the shared Assembly field.
Imports System.Resources
Imports System.Windows.Forms
Imports Autodesk.Revit.DB

Public Class FrmTextTypeSelect

    Public Property SelectedTypeId As ElementId = Nothing

    Public Sub New(noteTypes As List(Of TextNoteType))
        Dim rm As New ResourceManager("GarveDex.Strings", Assembly)

        Me.AutoScaleMode = AutoScaleMode.Dpi
        ' Every pixel position and size below is multiplied by this factor, so at 1.5 the 320-wide
        ' form becomes 480 wide.
        Dim scale = DpiUtil.GetDpiScale(Me)

        Me.Text = rm.GetString("FrmTextTypeSelect_Title")
        Me.Width = 320 * scale
        Me.Height = 150 * scale
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.TopMost = True

        Dim lbl = New Label() With {
            .Text = rm.GetString("FrmTextTypeSelect_Label"),
            .Left = 16 * scale,
            .Top = 16 * scale,
            .Width = 280 * scale
        }

        cmbType = New ComboBox() With {
            .Left = 16 * scale,
            .Top = 44 * scale,
            .Width = 270 * scale,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }

        btnOK = New Button() With {
            .Text = rm.GetString("FrmTextTypeSelect_OK"),
            .Left = 210 * scale,
            .Top = 80 * scale,
            .Width = 75 * scale,
            .Height = 38 * scale,
            .DialogResult = DialogResult.OK
        }

        ' Binding makes each item a TextNoteType displayed by its Name property. An empty list
        ' leaves nothing selectable.
        cmbType.DataSource = noteTypes
        cmbType.DisplayMember = "Name"

        Me.Controls.Add(lbl)
        Me.Controls.Add(cmbType)
        Me.Controls.Add(btnOK)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' TryCast yields Nothing when no item is selected, so SelectedTypeId then keeps its
        ' Nothing default.
        Dim selected = TryCast(cmbType.SelectedItem, TextNoteType)
        If Not selected Is Nothing Then
            SelectedTypeId = selected.Id
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub
End Class
