' Opens the pipe-bend form as a modeless, topmost window and returns at once, leaving model edits
' to PipeBendHandler raised through an ExternalEvent.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)>
Public Class CmdPipeBend
    Implements Autodesk.Revit.UI.IExternalCommand

    ''' <summary>
    ''' Created once when the class is first used, so every form opened afterwards drives this same
    ''' handler.
    ''' </summary>
    Public Shared BendHandler As New PipeBendHandler()
    Public Shared BendExternalEvent As ExternalEvent = ExternalEvent.Create(BendHandler)

    Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
        Dim app As UIApplication = commandData.Application
        Dim frm As New FrmPipeBend(app, BendExternalEvent, BendHandler)
        frm.TopMost = True
        frm.Show()
        Return Result.Succeeded
    End Function
End Class
