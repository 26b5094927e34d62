Imports System.IO
Imports System.Reflection

''' <summary>What a command run returned and printed.</summary>
Public Class CommandRun
    Public Result As Result
    Public Message As String
    Public Output As String
End Class

''' <summary>Runs commands the way the host does, and drives the add-in's windows on screen.</summary>
Public Module Host
    Private ReadOnly Steps As New List(Of (Matches As Func(Of Form, Boolean), Act As Action(Of Form)))
    ' While a step acts, the steps it adds come before the ones expected earlier.
    Private nestedAt As Integer = -1
    Private WithEvents Ticker As New Timer With {.Interval = 40}
    Private Failure As Exception
    Private strayTicks As Integer

    Public Function NewApp(doc As Document) As UIApplication
        Return New UIApplication(New Autodesk.Revit.ApplicationServices.Application(), New UIDocument(doc))
    End Function

    ''' <summary>Calls Execute with the console answering the picks, then checks every expected window showed.</summary>
    Public Function Run(command As IExternalCommand, app As UIApplication, Optional picks As String = "") As CommandRun
        Dim message As String = ""
        Dim result As Result
        Dim output = Answering(picks, Sub() result = command.Execute(New ExternalCommandData(app), message, New ElementSet()))
        Return New CommandRun With {.Result = result, .Message = message, .Output = output}
    End Function

    ''' <summary>Runs an action on an open window with the console answering its picks; returns what it printed.</summary>
    Public Function Answering(picks As String, action As Action) As String
        Dim out As New StringWriter()
        Dim oldOut = Console.Out, oldIn = Console.In
        Console.SetOut(out)
        Console.SetIn(New StringReader(picks))
        Try
            Ticker.Start()
            action()
            Finish()
        Finally
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
        End Try
        Return out.ToString()
    End Function

    ''' <summary>Runs the raised external events as the host does when idle, returning what they printed.</summary>
    Public Function RunEvents(app As UIApplication) As String
        Return Answering("", Sub() ExternalEvent.RunPending(app))
    End Function

    ''' <summary>The next window of type T that shows is handed to the action.</summary>
    Public Sub OnForm(Of T As Form)(action As Action(Of T))
        Expect(Function(f) TypeOf f Is T, Sub(f) action(DirectCast(f, T)))
    End Sub

    ''' <summary>The next common dialog of type T (a file or colour dialog) is handed to the action with its window.</summary>
    Public Sub OnDialog(Of T As CommonDialog)(action As Action(Of T, Form))
        Dim owner = Function(f As Form) TryCast(f.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f), T)
        Expect(Function(f) owner(f) IsNot Nothing, Sub(f) action(owner(f), f))
    End Sub

    ''' <summary>The next message box is handed its text, then closed.</summary>
    Public Sub OnMessageBox(action As Action(Of String))
        Dim text = Function(f As Form) f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Expect(Function(f) text(f) IsNot Nothing,
               Sub(f)
                   action(CStr(text(f).GetValue(f)))
                   ' Mono leaves the closed box to the finalizer, which must not touch its owner.
                   f.Owner = Nothing
                   f.DialogResult = DialogResult.OK
               End Sub)
    End Sub

    Private Sub Expect(matches As Func(Of Form, Boolean), act As Action(Of Form))
        If nestedAt >= 0 Then
            Steps.Insert(nestedAt, (matches, act))
            nestedAt += 1
        Else
            Steps.Add((matches, act))
        End If
        Ticker.Start()
    End Sub

    Private Sub Ticker_Tick(sender As Object, e As EventArgs) Handles Ticker.Tick
        If Steps.Count = 0 Then
            ' A modal window that no step expects would block the run: after 3 s it fails the test.
            Dim stray = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso x.Modal)
            strayTicks = If(stray Is Nothing, 0, strayTicks + 1)
            If strayTicks > 75 Then
                Failure = New Exception($"An unexpected window showed: {stray.Text}")
                stray.DialogResult = DialogResult.Cancel
                strayTicks = 0
            End If
            Return
        End If
        ' The step is taken off before it acts, and acts after this tick returns: its action may
        ' open a modal window, whose message loop must tick again.
        Dim nextStep = Steps(0)
        Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso nextStep.Matches(x))
        If f Is Nothing Then Return
        Steps.RemoveAt(0)
        f.BeginInvoke(New MethodInvoker(
            Sub()
                Try
                    nestedAt = 0
                    nextStep.Act(f)
                Catch ex As Exception
                    Failure = ex
                    Steps.Clear()
                    For Each open In Application.OpenForms.Cast(Of Form)().ToList()
                        open.Close()
                    Next
                Finally
                    nestedAt = -1
                End Try
            End Sub))
    End Sub

    Public Sub Finish()
        Ticker.Stop()
        Dim missed = Steps.Count
        Steps.Clear()
        Dim err = Failure
        Failure = Nothing
        If err IsNot Nothing Then Throw New Exception(err.Message, err)
        If missed > 0 Then Throw New Exception($"{missed} expected window(s) did not show.")
    End Sub

    ''' <summary>A private field of a window (its controls).</summary>
    Public Function Field(Of T)(owner As Object, name As String) As T
        ' A WithEvents field is stored as _name behind a property.
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim f = If(owner.GetType().GetField(name, flags), owner.GetType().GetField("_" & name, flags))
        Return DirectCast(f.GetValue(owner), T)
    End Function

    ''' <summary>The first control of type T inside the window whose text is the given one.</summary>
    Public Function Find(Of T As Control)(parent As Control, Optional text As String = Nothing) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso (text Is Nothing OrElse c.Text = text) Then Return DirectCast(c, T)
            Dim inner = Find(Of T)(c, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Public Function Strings(key As String) As String
        Return New Resources.ResourceManager("GarveDex.Strings", GetType(GarveDex.App).Assembly).GetString(key)
    End Function
End Module
