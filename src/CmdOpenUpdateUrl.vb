' Opens the add-in's update web page in the default browser; UseShellExecute lets the system
' choose the handler for the address.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Diagnostics

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
Public Class CmdOpenUpdateUrl
    Implements IExternalCommand

    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
        Try
            Dim psi As New ProcessStartInfo("https://addin.vendor.example/") With {.UseShellExecute = True}
            Process.Start(psi)
        Catch ex As Exception
            ' If launching fails, the address is shown in a dialog so the user can copy it. The
            ' command reports Succeeded in either case.
            Dim errorMessage As String = "Failed to open browser automatically." & vbCrLf & _
                                       "Please manually copy this URL to your browser:" & vbCrLf & _
                                       "https://addin.vendor.example/"
            Autodesk.Revit.UI.TaskDialog.Show("Error", errorMessage)
        End Try
        Return Result.Succeeded
    End Function
End Class
