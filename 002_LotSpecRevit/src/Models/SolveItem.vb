Imports System.Windows
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Namespace Models
''' <summary>
''' Derives from DependencyObject so both properties can be used as WPF binding sources.
''' </summary>
Public Class SolveItem
    Inherits DependencyObject

    ''' <summary>
    ''' Registered without metadata, so the default is Nothing until the constructor assigns a
    ''' value.
    ''' </summary>
    Public Shared OptSetProperty As DependencyProperty = _
        DependencyProperty.Register("OptSet", _
                                    GetType(OptSet), _
                                    GetType(SolveItem))

    Public Property OptSet As OptSet
        Get
            Return GetValue(SolveItem.OptSetProperty)
        End Get
        Set(ByVal value As OptSet)
            SetValue(SolveItem.OptSetProperty, value)
        End Set
    End Property

    Public Shared ExportViewsProperty As DependencyProperty = _
        DependencyProperty.Register("ExportViews", _
                                    GetType(List(Of ViewModel)), _
                                    GetType(SolveItem))

    Public Property ExportViews As List(Of ViewModel)
        Get
            Return GetValue(SolveItem.ExportViewsProperty)
        End Get
        Set(ByVal value As List(Of ViewModel))
            SetValue(SolveItem.ExportViewsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each instance gets its own OptSet and list here, so neither property starts as Nothing.
    ''' </summary>
    Public Sub New()
        OptSet = New OptSet
        ExportViews = New List(Of ViewModel)
    End Sub

End Class
End Namespace
