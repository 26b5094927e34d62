' Stand-in for Revit, the host program: opens the sample project and runs the given commands in
' turn on it, as ribbon buttons clicked one after another. For each it creates GarveDex.<Command>
' from GarveDex.dll by assembly path and class name, calls its Execute, keeps a WinForms message
' loop while the add-in's modeless windows are open (running raised external events when idle) and
' prints the result. At the end it prints the application's state and the document's elements.
Imports System.IO
Imports System.Reflection
Imports WinForms = System.Windows.Forms

Module Program

    Function Main(args As String()) As Integer
        Dim assemblyPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GarveDex.dll")
        Dim addin = Assembly.LoadFrom(assemblyPath)
        Dim commandTypes = addin.GetTypes().Where(Function(x) GetType(IExternalCommand).IsAssignableFrom(x)).ToDictionary(Function(x) x.FullName)
        If args.Length = 0 Then
            Console.WriteLine("Usage: RevitHost <CommandClass> [selected element ids...] [<CommandClass> [ids...] ...]")
            For Each t In commandTypes.Values.OrderBy(Function(x) x.Name)
                Console.WriteLine("  " & t.Name)
            Next
            Return 0
        End If

        ' Each command name, with the ids that follow it as the selection it runs on; without ids it
        ' runs on the selection that the previous command left.
        Dim steps As New List(Of (type As Type, ids As List(Of ElementId)))
        For Each a In args
            Dim id As Integer
            If Integer.TryParse(a, id) AndAlso steps.Count > 0 Then
                steps.Last().ids.Add(New ElementId(id))
            ElseIf Not commandTypes.ContainsKey("GarveDex." & a) Then
                Console.Error.WriteLine($"No command class GarveDex.{a} in {assemblyPath}.")
                Return 2
            Else
                steps.Add((commandTypes("GarveDex." & a), New List(Of ElementId)))
            End If
        Next

        Dim uidoc = SampleProject.Build()
        Dim doc = uidoc.Document
        Dim uiapp As New UIApplication(New Autodesk.Revit.ApplicationServices.Application(), uidoc)
        Dim loopContext As WinForms.ApplicationContext = Nothing
        AddHandler WinForms.Application.Idle, Sub()
                                             ReleaseClosedMessageBoxes()
                                             If loopContext Is Nothing Then Return
                                             ExternalEvent.RunPending(uiapp)
                                             If WinForms.Application.OpenForms.Count = 0 Then loopContext.ExitThread()
                                         End Sub

        For Each s In steps
            If s.ids.Count > 0 Then uidoc.Selection.SetElementIds(s.ids)
            Dim command = DirectCast(Activator.CreateInstance(s.type), IExternalCommand)
            Dim message As String = ""
            Dim result = command.Execute(New ExternalCommandData(uiapp), message, New ElementSet())
            If WinForms.Application.OpenForms.Count > 0 Then
                loopContext = New WinForms.ApplicationContext()
                WinForms.Application.Run(loopContext)
                loopContext = Nothing
            End If
            ExternalEvent.RunPending(uiapp)
            ReleaseClosedMessageBoxes()
            Console.WriteLine($"Result: {result}")
            If Not String.IsNullOrEmpty(message) Then Console.WriteLine($"Message: {message}")
        Next

        Dim bg = uiapp.Application.BackgroundColor
        Console.WriteLine($"Background: {bg}")
        Console.WriteLine($"Active view: {doc.ActiveView.Id} {doc.ActiveView.Name}")
        Console.WriteLine($"Selection: {String.Join(",", uidoc.Selection.GetElementIds())}")
        For Each e In doc.Elements
            Console.WriteLine(Describe(e))
        Next
        For Each v In uidoc.GetOpenUIViews().Where(Function(x) x.GetZoomCorners() IsNot Nothing)
            Console.WriteLine($"Zoomed view {v.ViewId}: {String.Join(" ", v.GetZoomCorners())}")
        Next
        Return 0
    End Function

    ''' <summary>The message boxes seen open and not yet released.</summary>
    Private ReadOnly messageBoxes As New List(Of WinForms.Form)

    ''' <summary>
    ''' Mono leaves a closed message box to its finalizer, which detaches it from its owner form and
    ''' lays that form out again; at exit the owner's font may already be finalized, and the run ends
    ''' with a GDI+ exception. So each message box is detached and disposed once it has closed.
    ''' </summary>
    Private Sub ReleaseClosedMessageBoxes()
        Dim open = WinForms.Application.OpenForms.Cast(Of WinForms.Form)().ToList()
        messageBoxes.AddRange(open.Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso Not messageBoxes.Contains(f)))
        For Each box In messageBoxes.Where(Function(f) Not open.Contains(f)).ToList()
            box.Owner = Nothing
            box.Dispose()
            messageBoxes.Remove(box)
        Next
    End Sub

    Private Function Describe(e As Element) As String
        Dim parts As New List(Of String) From {$"{e.Id} {e.GetType().Name} ""{e.Name}"""}
        If TypeOf e.Location Is LocationPoint Then
            Dim lp = DirectCast(e.Location, LocationPoint)
            parts.Add($"at {lp.Point}" & If(lp.Rotation <> 0, $" rotated {lp.Rotation:0.####}", ""))
        ElseIf TypeOf e.Location Is LocationCurve Then
            Dim c = DirectCast(e.Location, LocationCurve).Curve
            parts.Add($"from {c.GetEndPoint(0)} to {c.GetEndPoint(1)}")
        End If
        If e.OwnerViewId <> ElementId.InvalidElementId Then parts.Add($"in view {e.OwnerViewId}")
        Select Case True
            Case TypeOf e Is TextNote
                parts.Add($"text ""{DirectCast(e, TextNote).Text}"" at {DirectCast(e, TextNote).Coord}")
            Case TypeOf e Is CurveElement
                Dim ce = DirectCast(e, CurveElement)
                If TypeOf ce.GeometryCurve Is Arc Then parts.Add($"arc centre {DirectCast(ce.GeometryCurve, Arc).Center} radius {DirectCast(ce.GeometryCurve, Arc).Radius:0.####}")
                If ce.LineStyle IsNot Nothing Then parts.Add($"style ""{ce.LineStyle.Name}""")
            Case TypeOf e Is View3D AndAlso DirectCast(e, View3D).GetSectionBox() IsNot Nothing
                Dim box = DirectCast(e, View3D).GetSectionBox()
                parts.Add($"section box {box.Min} - {box.Max} active {DirectCast(e, View3D).IsSectionBoxActive}")
            Case TypeOf e Is ViewSection
                Dim box = DirectCast(e, ViewSection).CropBox
                parts.Add($"box {box.Min} - {box.Max} origin {box.Transform.Origin} view direction {box.Transform.BasisZ}")
            Case TypeOf e Is FamilySymbol
                parts.Add($"active {DirectCast(e, FamilySymbol).IsActive}")
        End Select
        If TypeOf e Is View Then
            Dim v = DirectCast(e, View)
            For Each f In v.GetFilters()
                Dim o = v.GetFilterOverrides(f)
                parts.Add($"filter {f} visible {v.GetFilterVisibility(f)} line {o.ProjectionLineColor} fill {o.SurfaceForegroundPatternColor} halftone {o.Halftone}")
            Next
            For Each other In e.Document.Elements
                Dim o = v.GetElementOverrides(other.Id)
                If o.SurfaceForegroundPatternColor IsNot Nothing Then parts.Add($"element {other.Id} colour {o.SurfaceForegroundPatternColor} transparency {o.Transparency}")
            Next
            For Each c In e.Document.Elements.Where(Function(x) x.Category IsNot Nothing).Select(Function(x) x.Category.Id).Distinct()
                Dim o = v.GetCategoryOverrides(c)
                If o.SurfaceForegroundPatternColor IsNot Nothing Then parts.Add($"category {c} colour {o.SurfaceForegroundPatternColor} transparency {o.Transparency}")
            Next
        End If
        For Each p In e.Parameters
            parts.Add($"{p.Definition.Name}={If(p.AsValueString(), p.AsString())}")
        Next
        Return String.Join("; ", parts)
    End Function

End Module
