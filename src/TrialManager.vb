Imports Microsoft.Win32

''' <summary>
''' The trial start is kept as a "yyyy-MM-dd" string under the current user's registry. Whichever
''' method runs first writes today's date.
''' </summary>
Public Class TrialManager
    Private Const RegistryPath As String = "Software\GarveDex"
    Private Const KeyName As String = "TrialStart"

    ' Returns True if trial has expired (7 days)
    Public Shared Function IsTrialExpired() As Boolean
        Dim valueStr As String = Nothing
        Dim startDate As Date

        ' CreateSubKey opens the key if it exists and creates it otherwise.
        Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegistryPath)
            valueStr = CStr(regKey.GetValue(KeyName))
            If String.IsNullOrEmpty(valueStr) Then
                ' First time, set the trial start date
                startDate = Date.Today
                regKey.SetValue(KeyName, startDate.ToString("yyyy-MM-dd"))
                Return False
            End If
            ' A stored value that cannot be parsed as a date throws to the caller.
            startDate = Date.Parse(valueStr)
        End Using
        ' Days 0 through 6 after the start are within the trial. Expiry begins once 7 days have
        ' passed.
        Return (Date.Today - startDate).TotalDays >= 7
    End Function

    ' Optionally, return how many days left (can show in UI)
    Public Shared Function GetTrialLeftDays() As Integer
        Dim valueStr As String = Nothing
        Dim startDate As Date

        Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegistryPath)
            valueStr = CStr(regKey.GetValue(KeyName))
            If String.IsNullOrEmpty(valueStr) Then
                startDate = Date.Today
                regKey.SetValue(KeyName, startDate.ToString("yyyy-MM-dd"))
                Return 7
            End If
            startDate = Date.Parse(valueStr)
        End Using
        ' For a start 3 days ago this gives 4. Any start more than 7 days ago is clamped to 0.
        Dim leftDays As Integer = 7 - CInt((Date.Today - startDate).TotalDays)
        Return If(leftDays < 0, 0, leftDays)
    End Function
End Class
