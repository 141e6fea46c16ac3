Imports System.ComponentModel
Imports Autodesk.Revit.UI
Imports LotSpec.Common

''' <summary>The server's status pane: the queue folder it polls and whether a job is being solved.</summary>
Public Class ServerPanel
    Implements IDockablePaneProvider, INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _isProcessing As Boolean

    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub

    Public ReadOnly Property QueueFolder As String
        Get
            Return ServerTools.GetSetting("DispatchQueueFolder")
        End Get
    End Property

    ''' <summary>Set by IdleSolveHandler around a job; every shown value is read again.</summary>
    Public Property IsProcessing As Boolean
        Get
            Return _isProcessing
        End Get
        Set(value As Boolean)
            _isProcessing = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
        End Set
    End Property

    Public ReadOnly Property StatusText As String
        Get
            Return If(IsProcessing, "Solving a job", "Waiting for jobs")
        End Get
    End Property

    Public Sub SetupDockablePane(data As DockablePaneProviderData) Implements IDockablePaneProvider.SetupDockablePane
        data.FrameworkElement = Me
    End Sub
End Class
