' Stand-in for the Revit API (Autodesk.Revit.UI, UI.Selection, ApplicationServices, Attributes):
' the application, the open document's UI, the selection and the mouse picks (read from the
' console), task dialogs (printed to the console), external events and the ribbon (recorded).
' Written from the add-in's calls; it is not Autodesk's code.
Imports System.Collections
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.Attributes
    Public Enum TransactionMode
        Manual
        [ReadOnly]
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute
        Public ReadOnly Property Mode As TransactionMode
        Public Sub New(mode As TransactionMode)
            Me.Mode = mode
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.ApplicationServices
    Public Class Application
        ''' <summary>
        ''' The name comes from the operating system, not from the user name set in Revit.
        ''' </summary>
        Public Property Username As String = Environment.UserName
        Public Property BackgroundColor As New Color(255, 255, 255)
    End Class
End Namespace

Namespace Autodesk.Revit.UI

    Public Enum Result
        Failed = -1
        Succeeded = 0
        Cancelled = 1
    End Enum

    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
    End Interface

    Public Interface IExternalApplication
        Function OnStartup(application As UIControlledApplication) As Result
        Function OnShutdown(application As UIControlledApplication) As Result
    End Interface

    Public Interface IExternalEventHandler
        Sub Execute(app As UIApplication)
        Function GetName() As String
    End Interface

    Public Class ElementSet
        Inherits List(Of Element)
    End Class

    Public Class UIApplication
        Public ReadOnly Property Application As ApplicationServices.Application
        Public Property ActiveUIDocument As UIDocument
        Public Sub New(app As ApplicationServices.Application, uidoc As UIDocument)
            Application = app
            ActiveUIDocument = uidoc
        End Sub
    End Class

    Public Class ExternalCommandData
        Public ReadOnly Property Application As UIApplication
        Public Sub New(app As UIApplication)
            Application = app
        End Sub
    End Class

    Public Class UIView
        Private _corners As IList(Of XYZ)
        Public ReadOnly Property ViewId As ElementId
        Public Sub New(viewId As ElementId)
            Me.ViewId = viewId
        End Sub
        Public Sub ZoomAndCenterRectangle(corner1 As XYZ, corner2 As XYZ)
            _corners = New List(Of XYZ) From {corner1, corner2}
        End Sub
        ''' <summary>The last rectangle zoomed to, or Nothing when the view was never zoomed.</summary>
        Public Function GetZoomCorners() As IList(Of XYZ)
            ' Revit instead always gives the corners of the rectangle the view currently shows.
            Return _corners
        End Function
    End Class

    Public Class UIDocument
        Public ReadOnly Property Document As Document
        Public ReadOnly Property Selection As Selection.Selection
        ''' <summary>The views open in windows; the active view is always among them.</summary>
        Public ReadOnly Property OpenViews As New List(Of UIView)

        Public Sub New(doc As Document)
            Document = doc
            Selection = New Selection.Selection(doc)
        End Sub

        Public Property ActiveView As View
            Get
                Return Document.ActiveView
            End Get
            Set(value As View)
                If Document.IsModifiable Then Throw New Exceptions.InvalidOperationException("The active view cannot be changed while a transaction is open.")
                Document.ActiveView = value
                If Not OpenViews.Any(Function(v) v.ViewId = value.Id) Then OpenViews.Add(New UIView(value.Id))
            End Set
        End Property

        Public Function GetOpenUIViews() As IList(Of UIView)
            If Document.ActiveView IsNot Nothing AndAlso Not OpenViews.Any(Function(v) v.ViewId = Document.ActiveView.Id) Then
                OpenViews.Add(New UIView(Document.ActiveView.Id))
            End If
            Return OpenViews.ToList()
        End Function
    End Class

    ''' <summary>Raise queues the handler; the host runs it with its UIApplication when idle.</summary>
    Public Class ExternalEvent
        Private Shared ReadOnly Pending As New List(Of ExternalEvent)
        Private ReadOnly _handler As IExternalEventHandler

        Private Sub New(handler As IExternalEventHandler)
            _handler = handler
        End Sub
        Public Shared Function Create(handler As IExternalEventHandler) As ExternalEvent
            Return New ExternalEvent(handler)
        End Function
        Public Function Raise() As ExternalEventRequest
            SyncLock Pending
                If Pending.Contains(Me) Then Return ExternalEventRequest.Pending
                Pending.Add(Me)
            End SyncLock
            Return ExternalEventRequest.Accepted
        End Function

        ''' <summary>Runs every raised handler once, in the order raised (the host's idle work).</summary>
        Public Shared Function RunPending(app As UIApplication) As Integer
            ' Revit exposes no such method and runs raised handlers itself when idle, so under
            ' this stub a handler runs only when something calls this.
            Dim batch As List(Of ExternalEvent)
            SyncLock Pending
                batch = Pending.ToList()
                Pending.Clear()
            End SyncLock
            For Each ev In batch
                ev._handler.Execute(app)
            Next
            Return batch.Count
        End Function
    End Class

    Public Enum ExternalEventRequest
        Accepted
        Pending
        Denied
        TimedOut
    End Enum

    Public Enum TaskDialogResult
        None
        Ok
        Cancel
        Yes
        No
        Close
    End Enum

    Public Enum TaskDialogIcon
        TaskDialogIconNone
        TaskDialogIconWarning
        TaskDialogIconError
        TaskDialogIconInformation
        TaskDialogIconShield
    End Enum

    <Flags>
    Public Enum TaskDialogCommonButtons
        None = 0
        Ok = 1
        Yes = 2
        No = 4
        Cancel = 8
        Close = 32
    End Enum

    ''' <summary>Prints the title and the message to the console and answers Ok.</summary>
    Public Class TaskDialog
        Public ReadOnly Property Title As String
        Public Property MainInstruction As String
        Public Property MainContent As String
        Public Property MainIcon As TaskDialogIcon
        Public Property CommonButtons As TaskDialogCommonButtons

        Public Sub New(title As String)
            Me.Title = title
        End Sub

        Public Shared Function Show(title As String, mainInstruction As String) As TaskDialogResult
            ' The answer is Ok whatever buttons are set, whereas Revit shows a modal dialog and
            ' returns the button the user clicks, so paths for Cancel, No or Close never run under
            ' this stub.
            Console.WriteLine($"[TaskDialog] {title}: {mainInstruction}")
            Return TaskDialogResult.Ok
        End Function

        Public Function Show() As TaskDialogResult
            ' MainIcon and CommonButtons are not used, and only the two texts are printed.
            Dim text = MainInstruction
            If Not String.IsNullOrEmpty(MainContent) Then text &= " " & MainContent
            Return Show(Title, text)
        End Function
    End Class

    Public Class ContextualHelp
        Public ReadOnly Property HelpType As ContextualHelpType
        Public ReadOnly Property HelpPath As String
        Public Sub New(helpType As ContextualHelpType, helpPath As String)
            Me.HelpType = helpType
            Me.HelpPath = helpPath
        End Sub
    End Class

    Public Enum ContextualHelpType
        None
        Url
        ChmFile
    End Enum

    Public MustInherit Class RibbonItemData
        Public ReadOnly Property Name As String
        Public Property Text As String
        Public Property ToolTip As String
        Protected Sub New(name As String, text As String)
            Me.Name = name
            Me.Text = text
        End Sub
    End Class

    Public Class ButtonData
        Inherits RibbonItemData
        Public Property LargeImage As System.Windows.Media.ImageSource
        Public Property Image As System.Windows.Media.ImageSource
        Public Property ContextualHelp As ContextualHelp
        Protected Sub New(name As String, text As String)
            MyBase.New(name, text)
        End Sub
        Public Sub SetContextualHelp(help As ContextualHelp)
            ContextualHelp = help
        End Sub
    End Class

    Public Class PushButtonData
        Inherits ButtonData
        Public ReadOnly Property AssemblyName As String
        Public ReadOnly Property ClassName As String
        Public Sub New(name As String, text As String, assemblyName As String, className As String)
            MyBase.New(name, text)
            Me.AssemblyName = assemblyName
            Me.ClassName = className
        End Sub
    End Class

    Public Class SplitButtonData
        Inherits RibbonItemData
        Public Sub New(name As String, text As String)
            MyBase.New(name, text)
        End Sub
    End Class

    Public Class RibbonItem
        Public ReadOnly Property Data As RibbonItemData
        Public Property ToolTip As String
        Public Sub New(data As RibbonItemData)
            Me.Data = data
            ToolTip = data.ToolTip
        End Sub
    End Class

    Public Class PushButton
        Inherits RibbonItem
        Public Sub New(data As PushButtonData)
            MyBase.New(data)
        End Sub
    End Class

    Public Class SplitButton
        Inherits RibbonItem
        Public ReadOnly Property Buttons As New List(Of PushButton)
        Public Sub New(data As SplitButtonData)
            MyBase.New(data)
        End Sub
        Public Function AddPushButton(data As PushButtonData) As PushButton
            Dim b As New PushButton(data)
            Buttons.Add(b)
            Return b
        End Function
    End Class

    Public Class RibbonPanel
        Public ReadOnly Property Name As String
        Public ReadOnly Property Items As New List(Of RibbonItem)
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public Function AddItem(data As RibbonItemData) As RibbonItem
            If Items.Any(Function(i) i.Data.Name = data.Name) Then Throw New Exceptions.ArgumentException("An item with this name is already in the panel.")
            Dim item As RibbonItem
            If TypeOf data Is PushButtonData Then
                item = New PushButton(DirectCast(data, PushButtonData))
            ElseIf TypeOf data Is SplitButtonData Then
                item = New SplitButton(DirectCast(data, SplitButtonData))
            Else
                item = New RibbonItem(data)
            End If
            Items.Add(item)
            Return item
        End Function
    End Class

    ''' <summary>Records the tabs and panels that an add-in adds at startup.</summary>
    Public Class UIControlledApplication
        Public ReadOnly Property Tabs As New Dictionary(Of String, List(Of RibbonPanel))

        Public Sub CreateRibbonTab(tabName As String)
            If Tabs.ContainsKey(tabName) Then Throw New Exceptions.ArgumentException("A tab with this name already exists.")
            Tabs(tabName) = New List(Of RibbonPanel)
        End Sub

        Public Function CreateRibbonPanel(tabName As String, panelName As String) As RibbonPanel
            If Not Tabs.ContainsKey(tabName) Then Throw New Exceptions.ArgumentException("The tab does not exist.")
            Dim p As New RibbonPanel(panelName)
            Tabs(tabName).Add(p)
            Return p
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.UI.Selection

    Public Enum ObjectType
        [Nothing]
        Element
        PointOnElement
        Edge
        Face
    End Enum

    Public Enum PickBoxStyle
        Crossing
        Enclosing
        Directional
    End Enum

    Public Interface ISelectionFilter
        Function AllowElement(elem As Element) As Boolean
        Function AllowReference(reference As Reference, position As XYZ) As Boolean
    End Interface

    Public Class PickedBox
        Public Property Min As XYZ
        Public Property Max As XYZ
    End Class

    ''' <summary>The current selection, and the mouse picks read as text from the console.</summary>
    Public Class Selection
        Private ReadOnly _doc As Document
        Private _ids As New List(Of ElementId)

        Public Sub New(doc As Document)
            _doc = doc
        End Sub

        Public Function GetElementIds() As ICollection(Of ElementId)
            Return _ids.ToList()
        End Function
        Public Sub SetElementIds(ids As ICollection(Of ElementId))
            _ids = ids.ToList()
        End Sub

        ''' <summary>Prints the prompt and reads a line; an empty line (or none) is Esc.</summary>
        Private Shared Function Ask(prompt As String) As String
            Console.WriteLine($"[Pick] {prompt}")
            Dim answer = Console.In.ReadLine()
            If String.IsNullOrWhiteSpace(answer) Then Throw New Exceptions.OperationCanceledException()
            Return answer.Trim()
        End Function

        Private Function ReadElement(text As String) As Element
            Dim id As Integer
            If Not Integer.TryParse(text, id) OrElse _doc.GetElement(New ElementId(id)) Is Nothing Then
                Throw New Exceptions.ArgumentException($"No element {text}.")
            End If
            Return _doc.GetElement(New ElementId(id))
        End Function

        Public Function PickObject(objectType As ObjectType, Optional statusPrompt As String = "") As Reference
            ' The objectType argument is ignored, and the answer is always a reference to a whole
            ' element, where Revit would reference the picked face, edge or point.
            Return New Reference(ReadElement(Ask(statusPrompt & " (element id)")).Id)
        End Function

        Public Function PickObjects(objectType As ObjectType, filter As ISelectionFilter, Optional statusPrompt As String = "") As IList(Of Reference)
            Dim answer = Ask(statusPrompt & " (element ids, comma separated)")
            ' The filter is applied after the ids are typed, so elements it rejects are dropped
            ' silently rather than being unpickable as in Revit, and AllowReference is never
            ' called.
            Return answer.Split(","c).Select(Function(t) ReadElement(t.Trim())).
                Where(Function(e) filter Is Nothing OrElse filter.AllowElement(e)).
                Select(Function(e) New Reference(e.Id)).ToList()
        End Function

        Public Function PickObjects(objectType As ObjectType, Optional statusPrompt As String = "") As IList(Of Reference)
            Return PickObjects(objectType, Nothing, statusPrompt)
        End Function

        Public Function PickBox(style As PickBoxStyle, Optional statusPrompt As String = "") As PickedBox
            Dim parts = Ask(statusPrompt & " (x1 y1 x2 y2)").Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(t) Double.Parse(t, Globalization.CultureInfo.InvariantCulture)).ToArray()
            If parts.Length <> 4 Then Throw New Exceptions.ArgumentException("Two corners are four numbers.")
            Return New PickedBox With {.Min = New XYZ(parts(0), parts(1), 0), .Max = New XYZ(parts(2), parts(3), 0)}
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.DB
    Public Class Reference
        Public ReadOnly Property ElementId As ElementId
        Public Sub New(id As ElementId)
            ElementId = id
        End Sub
    End Class
End Namespace
