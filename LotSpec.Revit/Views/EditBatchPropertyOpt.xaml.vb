Imports System.Windows
Imports System.Windows.Data
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Modal editor of a batch property option: name, disabled flag, the property option's conditions
''' and the filters (each filter condition hosted with its BatchPropertyOptFilterCondCtrl). The
''' category is the sample element's (PropertyOpt.Elem), which the caller picks. OK returns True
''' and the caller stores EditOpt.
''' </summary>
Public Class EditBatchPropertyOpt
    Public Property lspecFile As String
    Public Property EditOpt As BatchPropertyOpt
    Public Property doc As Document

    ''' <summary>
    ''' The stored category, or the sample element's for a new option.
    ''' </summary>
    Public ReadOnly Property CategoryName As String
        Get
            Dim cat As Category = If(EditOpt.CategoryId Is Nothing, EditOpt.PropertyOpt.Elem.Category, Category.GetCategory(doc, EditOpt.CategoryId))
            Return If(cat Is Nothing, "", cat.Name)
        End Get
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        If doc Is Nothing Then doc = EditOpt.PropertyOpt.Elem.Document
        DataContext = Me
    End Sub

    Private Sub AddCond_Click(sender As Object, e As RoutedEventArgs)
        EditOpt.PropertyOpt.Conditions.Add(New PropertyOptCond(EditOpt.PropertyOpt, ""))
    End Sub

    Private Sub RemoveCond_Click(sender As Object, e As RoutedEventArgs)
        EditOpt.PropertyOpt.Conditions.Remove(DirectCast(DirectCast(sender, FrameworkElement).DataContext, PropertyOptCond))
    End Sub

    Private Sub AddFilter_Click(sender As Object, e As RoutedEventArgs)
        Dim f As New BatchPropertyOptFilter(EditOpt)
        EditOpt.Filters.Add(f)
        lbFilters.SelectedItem = f
    End Sub

    Private Sub RemoveFilter_Click(sender As Object, e As RoutedEventArgs)
        If lbFilters.SelectedItem IsNot Nothing Then EditOpt.Filters.Remove(DirectCast(lbFilters.SelectedItem, BatchPropertyOptFilter))
    End Sub

    Private Sub AddFilterCond_Click(sender As Object, e As RoutedEventArgs)
        Dim f = TryCast(lbFilters.SelectedItem, BatchPropertyOptFilter)
        If f IsNot Nothing Then f.Conditions.Add(New BatchPropertyOptFilterCond(f))
    End Sub

    ''' <summary>
    ''' The selected filter's text follows its conditions whenever an editor loses focus.
    ''' </summary>
    Private Sub FilterCond_Changed(sender As Object, e As RoutedEventArgs)
        Dim f = TryCast(lbFilters.SelectedItem, BatchPropertyOptFilter)
        If f IsNot Nothing Then f.UpdateFilterDisplay(Nothing)
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        If Not RulesValid(lspecFile, EditOpt.PropertyOpt.Conditions.Select(Function(c) c.Rule), False) Then Return
        Dim conds As IEnumerable(Of ParameterValueCond) = EditOpt.PropertyOpt.Conditions.Cast(Of ParameterValueCond).Concat(EditOpt.Filters.SelectMany(Function(f) f.Conditions))
        If Not conds.All(AddressOf CondReady) Then
            MessageBox.Show("Every condition needs a property and a value.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Takes ParameterId from the chosen property. False when there is none, or when the property
    ''' takes a listed value (element or enum) and none is chosen.
    ''' </summary>
    Private Function CondReady(c As ParameterValueCond) As Boolean
        If c.SelProperty Is Nothing Then Return False
        c.ParameterId = c.SelProperty.Parameter.Id
        Select Case ValueKindVisibility.KindOf(c.SelProperty)
            Case "ElementId" : Return c.ElementId IsNot Nothing
            Case "Enum" : Return c.SelEnumValue IsNot Nothing
            Case Else : Return True
        End Select
    End Function
End Class

''' <summary>
''' Visible only when the bound property takes the kind of value named by ConverterParameter
''' (ElementId, Enum, YesNo or Text), checked in the order the save code checks them.
''' </summary>
Public Class ValueKindVisibility
    Implements IValueConverter

    Friend Shared Function KindOf(p As PropertyModel) As String
        If p Is Nothing Then Return "Text"
        If p.Parameter.StorageType = StorageType.ElementId Then Return "ElementId"
        If p.EnumValues.Count > 0 Then Return "Enum"
        If p.Parameter.Definition.ParameterType = ParameterType.YesNo Then Return "YesNo"
        Return "Text"
    End Function

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Return If(KindOf(TryCast(value, PropertyModel)) = CStr(parameter), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return System.Windows.Data.Binding.DoNothing
    End Function
End Class
End Namespace
