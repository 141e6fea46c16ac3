Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Namespace Models
''' <summary>
''' A plain class (no WPF DependencyObject), so the tests, which run without WPF, can load it;
''' its properties still serve as WPF binding sources.
''' </summary>
Public Class SolveItem

    Public Property OptSet As OptSet

    Public Property ExportViews As List(Of ViewModel)

    ''' <summary>The project file the item solves (Blueprint jobs of the solve server).</summary>
    Public Property SourceFile As FileModel

    ''' <summary>
    ''' Each instance gets its own OptSet and list here, so neither property starts as Nothing.
    ''' </summary>
    Public Sub New()
        OptSet = New OptSet
        ExportViews = New List(Of ViewModel)
    End Sub

End Class
End Namespace
