' Helpers for high-DPI layout: a switch for process DPI awareness, a query for the current scale
' relative to 96 DPI, and functions that multiply sizes, paddings, fonts and whole control trees
' by a factor. Callers get a factor from GetDpiScale and pass it to the Scale functions.
' ScaleFormAll resizes the form's client area and hands each top-level child to ScaleControlAll,
' which recurses through the descendants. Each call multiplies the current values in place, so
' applying it twice to one form compounds the factor.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public NotInheritable Class DpiUtil
    Private Sub New()
    End Sub

    <DllImport("user32.dll")>
    Private Shared Function SetProcessDPIAware() As Boolean
    End Function

    ''' <summary>
    ''' The user32 SetProcessDPIAware call runs only when the OS major version is 6 or higher. Any
    ''' exception from the check or the call is swallowed, which leaves the process in its default
    ''' DPI mode.
    ''' </summary>
    Public Shared Sub EnableDpiAwareness()
        Try
            If Environment.OSVersion.Version.Major >= 6 Then
                SetProcessDPIAware()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the horizontal DPI from the control's graphics, or from the desktop when ctrl is
    ''' Nothing, and divides it by 96. At 144 DPI the result is 1.5. The Finally block disposes the
    ''' graphics object even when reading DpiX throws.
    ''' </summary>
    Public Shared Function GetDpiScale(Optional ctrl As Control = Nothing) As Single
        Dim gfx As Graphics = Nothing
        Try
            If ctrl IsNot Nothing Then
                gfx = ctrl.CreateGraphics()
            Else
                gfx = Graphics.FromHwnd(IntPtr.Zero)
            End If
            Return gfx.DpiX / 96.0F
        Finally
            If gfx IsNot Nothing Then gfx.Dispose()
        End Try
    End Function

    Public Shared Function ScaleSize(orig As Size, scale As Single) As Size
        Return New Size(orig.Width * scale, orig.Height * scale)
    End Function

    Public Shared Function ScalePadding(orig As Padding, scale As Single) As Padding
        Return New Padding(orig.Left * scale, orig.Top * scale, orig.Right * scale, orig.Bottom * scale)
    End Function

    Public Shared Function ScaleFont(origFont As Font, scale As Single) As Font
        Return New Font(origFont.FontFamily, origFont.Size * scale, origFont.Style)
    End Function

Friend Shared Sub ScaleFormAll(form As Form, scale As Single)
    If scale = 1.0 Then Exit Sub

    ' Only the form's own size is scaled here; the loop below scales every child once.
    form.ClientSize = ScaleSize(form.ClientSize, scale)
    For Each ctrl As Control In form.Controls
        ScaleControlAll(ctrl, scale)
    Next
End Sub

''' <summary>
''' Multiplies position, size, margin and padding in place, then recurses into the children. CInt
''' rounds a half to the even number, so at scale 1.5 a width of 75 becomes 112 (from 112.5) and a
''' width of 77 becomes 116 (from 115.5).
''' </summary>
Friend Shared Sub ScaleControlAll(ctrl As Control, scale As Single)
    If scale = 1.0 Then Exit Sub
    ' 基本位置大小
    ctrl.Left = CInt(ctrl.Left * scale)
    ctrl.Top = CInt(ctrl.Top * scale)
    ctrl.Width = CInt(ctrl.Width * scale)
    ctrl.Height = CInt(ctrl.Height * scale)

    ' Font
    ' A font inherited from a parent control, which is scaled first, is already scaled; the form's
    ' own font is not scaled, so its children scale theirs.
    If ctrl.Font IsNot Nothing AndAlso (ctrl.Parent Is Nothing OrElse TypeOf ctrl.Parent Is Form OrElse ctrl.Font IsNot ctrl.Parent.Font) Then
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

End Class
