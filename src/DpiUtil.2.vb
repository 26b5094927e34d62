Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Static helpers only; the private constructor blocks instances.
''' </summary>
Public NotInheritable Class DpiUtil
    Private Sub New()
    End Sub

    <DllImport("user32.dll")>
    Private Shared Function SetProcessDPIAware() As Boolean
    End Function

    ''' <summary>
    ''' SetProcessDPIAware exists from Windows Vista (major version 6); any failure is swallowed
    ''' so startup continues.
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
    ''' 96 DPI is 100%, so 144 DPI returns 1.5. Without a control, the screen is measured.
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

    ''' <summary>
    ''' Single products are rounded to Integer, so 75 * 1.25 = 93.75 becomes 94.
    ''' </summary>
    Public Shared Function ScaleSize(orig As Size, scale As Single) As Size
        Return New Size(orig.Width * scale, orig.Height * scale)
    End Function

    Public Shared Function ScalePadding(orig As Padding, scale As Single) As Padding
        Return New Padding(orig.Left * scale, orig.Top * scale, orig.Right * scale, orig.Bottom * scale)
    End Function

    ''' <summary>
    ''' The new Font belongs to the caller, who must dispose it.
    ''' </summary>
    Public Shared Function ScaleFont(origFont As Font, scale As Single) As Font
        Return New Font(origFont.FontFamily, origFont.Size * scale, origFont.Style)
    End Function

End Class
