' Reports plugin usage and errors as JSON posted to a webhook. TrackFeature and TrackError forward
' to TrackEventAsync, which interpolates the fields into a JSON string and swallows any failure.
Imports System.Net.Http

''' <summary>
''' Usage Tracker 日誌記錄器
''' 用於追蹤 Revit 外掛的使用情況，包括流程執行次數和錯誤記錄
''' </summary>
Public Class UsageTracker

    Public Shared Sub TrackFeature(feature As String, Optional user As String = "")
        ' TrackEventAsync is an Async Sub, so this returns at its first Await and send errors
        ' never reach the caller.
        TrackEventAsync("feature", feature, userName:=user)
    End Sub

    Public Shared Sub TrackError(feature As String, ex As Exception, Optional user As String = "")
        ' A Nothing StackTrace becomes an empty string, so EscapeJson always receives a string.
        TrackEventAsync("error", feature, ex.Message, If(ex.StackTrace, ""), user)
    End Sub

    Public Shared Async Sub TrackEventAsync(eventType As String, feature As String,
                                        Optional message As String = "",
                                        Optional stack As String = "",
                                        Optional userName As String = "",
                                        Optional extraData As String = "")
        Try
            Using client As New HttpClient()
                Dim url As String = "https://usage.example/webhook/YOUR_WEBHOOK_ID"
                ' Only message, stack and extra pass through EscapeJson; time is UTC in round-trip
                ' format.
                Dim json As String = $"{{""eventType"":""{eventType}"",""feature"":""{feature}"",""user"":""{userName}"",""message"":""{EscapeJson(message)}"",""stack"":""{EscapeJson(stack)}"",""extra"":""{EscapeJson(extraData)}"",""time"":""{DateTime.UtcNow:o}""}}"

                Dim content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")
                Await client.PostAsync(url, content)
            End Using
        Catch
            ' 錯誤不阻斷主流程
        End Try
    End Sub

    Private Shared Function EscapeJson(value As String) As String
        ' Backslashes are replaced first so the escapes added later are not doubled: a quote
        ' becomes \" rather than \\".
        Return value.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")
    End Function
End Class
