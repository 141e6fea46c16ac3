' Stand-in for the Revit API (Autodesk.Revit.UI: ribbon and dockable panes): Revit is the host program and is not rebuilt.
' Nothing is drawn; the items keep what they are given.
Imports System.Windows
Imports System.Windows.Media

Namespace Autodesk.Revit.UI

    ''' <summary>
    ''' Only Url is defined in this stub, while Revit's ContextualHelpType also offers other kinds
    ''' of help target, such as a help file.
    ''' </summary>
    Public Enum ContextualHelpType
        Url
    End Enum

    Public Class ContextualHelp
        Public Sub New(helpType As ContextualHelpType, helpPath As String)
            Me.HelpType = helpType
            Me.HelpPath = helpPath
        End Sub

        Public ReadOnly Property HelpType As ContextualHelpType
        Public ReadOnly Property HelpPath As String
    End Class

    Public MustInherit Class RibbonItemData
        Protected Sub New(name As String, text As String)
            Me.Name = name
            Me.Text = text
        End Sub

        Public ReadOnly Property Name As String
        Public Property Text As String
        Public Property ToolTip As String
        Friend Help As ContextualHelp

        Public Sub SetContextualHelp(contextualHelp As ContextualHelp)
            Help = contextualHelp
        End Sub
    End Class

    Public MustInherit Class ButtonData
        Inherits RibbonItemData

        Protected Sub New(name As String, text As String)
            MyBase.New(name, text)
        End Sub

        Public Property Image As ImageSource
        Public Property LargeImage As ImageSource
    End Class

    Public Class PushButtonData
        Inherits ButtonData

        ''' <summary>className is the full name of the IExternalCommand class in assemblyName.</summary>
        Public Sub New(name As String, text As String, assemblyName As String, className As String)
            MyBase.New(name, text)
            Me.AssemblyName = assemblyName
            Me.ClassName = className
        End Sub

        Public Property AssemblyName As String
        Public Property ClassName As String
        Public Property AvailabilityClassName As String
    End Class

    Public Class SplitButtonData
        Inherits ButtonData

        Public Sub New(name As String, text As String)
            MyBase.New(name, text)
        End Sub
    End Class

    Public MustInherit Class RibbonItem
        Friend Help As ContextualHelp

        Friend Sub New(data As RibbonItemData)
            Name = data.Name
            ItemText = data.Text
            ToolTip = data.ToolTip
            Help = data.Help
        End Sub

        Public ReadOnly Property Name As String
        Public Property ItemText As String
        Public Property ToolTip As String
        Public Property Enabled As Boolean = True

        Public Sub SetContextualHelp(contextualHelp As ContextualHelp)
            Help = contextualHelp
        End Sub
    End Class

    Public Class PushButton
        Inherits RibbonItem

        Friend Sub New(data As PushButtonData)
            MyBase.New(data)
            ClassName = data.ClassName
            AvailabilityClassName = data.AvailabilityClassName
        End Sub

        Public ReadOnly Property ClassName As String
        Public Property AvailabilityClassName As String
    End Class

    Public Class PulldownButton
        Inherits RibbonItem

        Private ReadOnly _items As New List(Of PushButton)

        Friend Sub New(data As ButtonData)
            MyBase.New(data)
        End Sub

        Public Function AddPushButton(buttonData As PushButtonData) As PushButton
            Dim b As New PushButton(buttonData)
            _items.Add(b)
            Return b
        End Function

        Public Function GetItems() As IList(Of PushButton)
            Return New List(Of PushButton)(_items)
        End Function
    End Class

    Public Class SplitButton
        Inherits PulldownButton

        Friend Sub New(data As SplitButtonData)
            MyBase.New(data)
        End Sub

        ''' <summary>True: the button shows the item used last; False: always its first item.</summary>
        Public Property IsSynchronizedWithCurrentItem As Boolean = True
    End Class

    Public Class RibbonPanel
        Private ReadOnly _items As New List(Of RibbonItem)
        Private _slideOutIndex As Integer = -1

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public Property Enabled As Boolean = True

        Public Function AddItem(itemData As RibbonItemData) As RibbonItem
            Return Add(itemData)
        End Function

        Public Function AddStackedItems(item1 As RibbonItemData, item2 As RibbonItemData) As IList(Of RibbonItem)
            Return New List(Of RibbonItem) From {Add(item1), Add(item2)}
        End Function

        Public Function AddStackedItems(item1 As RibbonItemData, item2 As RibbonItemData, item3 As RibbonItemData) As IList(Of RibbonItem)
            Return New List(Of RibbonItem) From {Add(item1), Add(item2), Add(item3)}
        End Function

        ''' <summary>Items added from now on go to the panel's slide-out; a panel has one.</summary>
        Public Sub AddSlideOut()
            If _slideOutIndex >= 0 Then Throw New InvalidOperationException("The panel has a slide-out already.")
            _slideOutIndex = _items.Count
        End Sub

        Public Function GetItems() As IList(Of RibbonItem)
            Return New List(Of RibbonItem)(_items)
        End Function

        Private Function Add(data As RibbonItemData) As RibbonItem
            If _items.Any(Function(i) i.Name = data.Name) Then Throw New ArgumentException("The panel has an item named " & data.Name & " already.")
            Dim item As RibbonItem
            If TypeOf data Is PushButtonData Then
                item = New PushButton(DirectCast(data, PushButtonData))
            ElseIf TypeOf data Is SplitButtonData Then
                item = New SplitButton(DirectCast(data, SplitButtonData))
            Else
                ' This stub refuses any data other than push and split button data, unlike Revit,
                ' whose AddItem also builds pulldown buttons, combo boxes, text boxes and radio
                ' button groups. AddStackedItems calls Add for each item in turn, so if a later
                ' item is refused here, the items before it stay on the panel.
                Throw New ArgumentException("The stand-in adds push and split buttons only.")
            End If
            _items.Add(item)
            Return item
        End Function
    End Class

    Public Class DockablePaneId
        Public Sub New(guid As Guid)
            Me.Guid = guid
        End Sub

        Public ReadOnly Property Guid As Guid
    End Class

    Public Interface IDockablePaneProvider
        Sub SetupDockablePane(data As DockablePaneProviderData)
    End Interface

    Public Class DockablePaneProviderData
        Public Property FrameworkElement As FrameworkElement
    End Class

    Public Class DockablePane
        Private _shown As Boolean

        Friend Sub New(id As DockablePaneId)
            Me.Id = id
        End Sub

        Public ReadOnly Property Id As DockablePaneId

        Public Sub Show()
            _shown = True
        End Sub

        Public Sub Hide()
            _shown = False
        End Sub

        Public Function IsShown() As Boolean
            Return _shown
        End Function
    End Class

End Namespace
