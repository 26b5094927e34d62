Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing

Module DpiUtil
<DllImport("gdi32.dll")>
Private Function GetDeviceCaps(hdc As IntPtr, nIndex As Integer) As Integer
End Function

''' <summary>
''' Returns horizontal DPI relative to the 96 dpi baseline, so 144 dpi gives 1.5. The device context
''' is released before the Graphics object is disposed.
''' </summary>
Friend Function GetDpiScale(form As Form) As Single
    Dim g = form.CreateGraphics
    Dim hdc As IntPtr = g.GetHdc()
    ' Index for horizontal logical pixels per inch.
    Const LOGPIXELSX As Integer = 88
    Dim dpi As Integer = GetDeviceCaps(hdc, LOGPIXELSX)
    g.ReleaseHdc(hdc)
    g.Dispose()
    Return dpi / 96.0!
End Function

Friend Sub ScaleFormAll(form As Form, scale As Single)
    ' At a scale of 1.0 nothing would change, so it exits early.
    If scale = 1.0 Then Exit Sub

    form.Scale(New SizeF(scale, scale))
    For Each ctrl As Control In form.Controls
        ScaleControlAll(ctrl, scale)
    Next
End Sub

''' <summary>
''' Recurses into nested controls, rounding each value with CInt at every level.
''' </summary>
Friend Sub ScaleControlAll(ctrl As Control, scale As Single)
    If scale = 1.0 Then Exit Sub
    ' 基本位置大小
    ctrl.Left = CInt(ctrl.Left * scale)
    ctrl.Top = CInt(ctrl.Top * scale)
    ctrl.Width = CInt(ctrl.Width * scale)
    ctrl.Height = CInt(ctrl.Height * scale)

    ' Font
    If ctrl.Font IsNot Nothing Then
        ' Font size is multiplied too, so 11 pt at 1.5 becomes 16.5 pt.
        ctrl.Font = New Font(ctrl.Font.FontFamily, ctrl.Font.Size * scale, ctrl.Font.Style)
    End If

    ' Padding/Margin
    ctrl.Margin = New Padding(CInt(ctrl.Margin.Left * scale), CInt(ctrl.Margin.Top * scale),
                              CInt(ctrl.Margin.Right * scale), CInt(ctrl.Margin.Bottom * scale))
    ctrl.Padding = New Padding(CInt(ctrl.Padding.Left * scale), CInt(ctrl.Padding.Top * scale),
                               CInt(ctrl.Padding.Right * scale), CInt(ctrl.Padding.Bottom * scale))

    ' 子控件遞迴
    For Each child As Control In ctrl.Controls
        ScaleControlAll(child, scale)
    Next
End Sub

End Module
