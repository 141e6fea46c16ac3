' Stand-in for the Revit API (Autodesk.Revit.UI: applications, documents, commands, external events): Revit is the host program and is not rebuilt.
Imports System.Runtime.CompilerServices
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB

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

    Public Interface IExternalCommandAvailability
        Function IsCommandAvailable(applicationData As UIApplication, selectedCategories As CategorySet) As Boolean
    End Interface

    Public Class ExternalCommandData
        ''' <summary>Stand-in constructor: the data Revit hands a command run in app.</summary>
        Public Sub New(application As UIApplication)
            Me.Application = application
        End Sub

        Public ReadOnly Property Application As UIApplication
    End Class

    ''' <summary>The Revit session as the UI sees it. The stand-in keeps the last one made as the
    ''' current session, which ExternalEvent.Raise and UIDocument.Application use.</summary>
    Public Class UIApplication
        Friend Shared Current As UIApplication
        Private _active As UIDocument

        Public Sub New(application As Application)
            Me.Application = application
            Current = Me
        End Sub

        ''' <summary>Stand-in constructor: a session on doc's application with doc active.</summary>
        Public Sub New(document As Document)
            Me.New(document.Application)
            _active = New UIDocument(document)
        End Sub

        Public ReadOnly Property Application As Application

        ''' <summary>Nothing while no document is open.</summary>
        Public ReadOnly Property ActiveUIDocument As UIDocument
            Get
                Return _active
            End Get
        End Property

        ''' <summary>No main window exists in the stand-in.</summary>
        Public ReadOnly Property MainWindowHandle As IntPtr
            Get
                Return IntPtr.Zero
            End Get
        End Property

        ''' <summary>Activates the open document with that path, or opens it.</summary>
        Public Function OpenAndActivateDocument(fileName As String) As UIDocument
            _active = New UIDocument(Application.OpenDocumentFile(fileName))
            Return _active
        End Function

        Public Function GetDockablePane(id As DockablePaneId) As DockablePane
            Dim pane As DockablePane = Nothing
            If Not UIControlledApplication.Panes.TryGetValue(id.Guid, pane) Then Throw New InvalidOperationException("The dockable pane " & id.Guid.ToString() & " is not registered.")
            Return pane
        End Function

        Public Function GetRibbonPanels(tabName As String) As List(Of RibbonPanel)
            Dim panels As List(Of RibbonPanel) = Nothing
            If Not UIControlledApplication.Tabs.TryGetValue(tabName, panels) Then Throw New ArgumentException("No ribbon tab is named " & tabName & ".", NameOf(tabName))
            Return New List(Of RibbonPanel)(panels)
        End Function
    End Class

    ''' <summary>The session during add-in start-up; ribbon tabs and dockable panes made here are
    ''' kept process-wide, as Revit keeps them for the session.</summary>
    Public Class UIControlledApplication
        Friend Shared ReadOnly Tabs As New Dictionary(Of String, List(Of RibbonPanel))
        Friend Shared ReadOnly Panes As New Dictionary(Of Guid, DockablePane)

        ''' <summary>Stand-in constructor.</summary>
        Public Sub New(controlledApplication As ControlledApplication)
            Me.ControlledApplication = controlledApplication
        End Sub

        Public ReadOnly Property ControlledApplication As ControlledApplication

        Public ReadOnly Property MainWindowHandle As IntPtr
            Get
                Return IntPtr.Zero
            End Get
        End Property

        Public Event DialogBoxShowing As EventHandler(Of Events.DialogBoxShowingEventArgs)
        Public Event ViewActivated As EventHandler(Of Events.ViewActivatedEventArgs)
        ''' <summary>Revit raises it while it waits for user input; the stand-in never does.</summary>
        Public Event Idling As EventHandler(Of Events.IdlingEventArgs)

        Public Sub CreateRibbonTab(tabName As String)
            If Tabs.ContainsKey(tabName) Then Throw New ArgumentException("A ribbon tab named " & tabName & " exists already.", NameOf(tabName))
            Tabs.Add(tabName, New List(Of RibbonPanel))
        End Sub

        Public Function CreateRibbonPanel(tabName As String, panelName As String) As RibbonPanel
            Dim panels As List(Of RibbonPanel) = Nothing
            If Not Tabs.TryGetValue(tabName, panels) Then Throw New ArgumentException("No ribbon tab is named " & tabName & ".", NameOf(tabName))
            If panels.Any(Function(p) p.Name = panelName) Then Throw New ArgumentException("The tab has a panel named " & panelName & " already.", NameOf(panelName))
            Dim panel As New RibbonPanel(panelName)
            panels.Add(panel)
            Return panel
        End Function

        ''' <summary>Registers the pane; as in Revit, the provider's SetupDockablePane runs now.</summary>
        Public Sub RegisterDockablePane(id As DockablePaneId, title As String, provider As IDockablePaneProvider)
            If Panes.ContainsKey(id.Guid) Then Throw New ArgumentException("A dockable pane with this id is registered already.", NameOf(id))
            provider.SetupDockablePane(New DockablePaneProviderData())
            Panes.Add(id.Guid, New DockablePane(id))
        End Sub
    End Class

    ''' <summary>A document as the UI sees it. Selection and the stand-in records are kept per
    ''' document, so every UIDocument made for one document shares them.</summary>
    Public Class UIDocument
        Private Class State
            Public Selection As Autodesk.Revit.UI.Selection.Selection
            Public RefreshCount As Integer
            Public ShownElementIds As ICollection(Of ElementId)
        End Class

        Private Shared ReadOnly _states As New ConditionalWeakTable(Of Document, State)
        Private ReadOnly _state As State

        Public Sub New(document As Document)
            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            Me.Document = document
            _state = _states.GetValue(document, Function(d) New State With {.Selection = New Autodesk.Revit.UI.Selection.Selection(d)})
        End Sub

        Public ReadOnly Property Document As Document

        Public ReadOnly Property Selection As Autodesk.Revit.UI.Selection.Selection
            Get
                Return _state.Selection
            End Get
        End Property

        ''' <summary>The current session if it runs this document's application, else a new one.</summary>
        Public ReadOnly Property Application As UIApplication
            Get
                If UIApplication.Current IsNot Nothing AndAlso UIApplication.Current.Application Is Document.Application Then Return UIApplication.Current
                Return New UIApplication(Document)
            End Get
        End Property

        Public Property ActiveView As View
            Get
                Return Document.ActiveView
            End Get
            Set(value As View)
                Document.ActiveView = value
            End Set
        End Property

        Public Sub RefreshActiveView()
            _state.RefreshCount += 1
        End Sub

        Public Sub ShowElements(elementIds As ICollection(Of ElementId))
            If elementIds Is Nothing OrElse elementIds.Count = 0 Then Throw New ArgumentException("No elements are given.", NameOf(elementIds))
            _state.ShownElementIds = New List(Of ElementId)(elementIds)
        End Sub

        ''' <summary>Stand-in record: how often RefreshActiveView ran for this document.</summary>
        Public ReadOnly Property RefreshCount As Integer
            Get
                Return _state.RefreshCount
            End Get
        End Property

        ''' <summary>Stand-in record: the ids the last ShowElements call zoomed to.</summary>
        Public ReadOnly Property ShownElementIds As ICollection(Of ElementId)
            Get
                Return _state.ShownElementIds
            End Get
        End Property
    End Class

    Public Enum ExternalEventRequest
        Accepted = 0
        Denied = 2
    End Enum

    ''' <summary>Raise runs the handler at once (Revit runs it at its next idle moment).</summary>
    Public Class ExternalEvent
        Private ReadOnly _handler As IExternalEventHandler

        Private Sub New(handler As IExternalEventHandler)
            _handler = handler
        End Sub

        Public Shared Function Create(handler As IExternalEventHandler) As ExternalEvent
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            Return New ExternalEvent(handler)
        End Function

        ''' <summary>Denied while no UIApplication exists.</summary>
        Public Function Raise() As ExternalEventRequest
            If UIApplication.Current Is Nothing Then Return ExternalEventRequest.Denied
            _handler.Execute(UIApplication.Current)
            Return ExternalEventRequest.Accepted
        End Function
    End Class

End Namespace
