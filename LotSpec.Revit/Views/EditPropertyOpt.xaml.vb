Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.Revit.DB
Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Edits the conditions of a property option: per rule, a parameter of EditOpt.Properties and the
''' value to set. Modeless, its buttons go to the EditPropertyOptHandler on EditOpt; modal (Option
''' Browser), OK returns True and the caller saves.
''' </summary>
Public Class EditPropertyOpt
    Public Property EditOpt As PropertyOpt
    ''' <summary>
    ''' The option as stored, to tell whether EditOpt holds unsaved changes.
    ''' </summary>
    Public Property OriginalOpt As PropertyOpt
    ' True while ShowCond fills the boxes, so their change events write nothing back.
    Private showing As Boolean

    Public Sub New(v As View)
        InitializeComponent()
        ActiveView = v
    End Sub

    Private ReadOnly Property Cond As PropertyOptCond
        Get
            Return TryCast(dgConds.SelectedItem, PropertyOptCond)
        End Get
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ShowCond()
        Raise(EditOpt.m_Handler, EditOpt.m_ExEvent, EditPropertyOptRequest.RefreshLabels)
    End Sub

    ''' <summary>
    ''' Shows the selected condition's parameter and value in the box its kind takes (none
    ''' without a parameter).
    ''' </summary>
    Private Sub ShowCond()
        Dim c = Cond
        Dim p = If(c Is Nothing, Nothing, c.SelProperty)
        Dim kind = If(p Is Nothing, "", ValueKindVisibility.KindOf(p))
        showing = True
        gdCond.IsEnabled = c IsNot Nothing
        cbProperty.ItemsSource = EditOpt.Properties
        cbProperty.SelectedItem = p
        cbElementValue.ItemsSource = If(kind = "ElementId", ElementValues(p), Nothing)
        cbElementValue.SelectedValue = If(kind = "ElementId", c.ElementId, Nothing)
        cbEnumValue.ItemsSource = If(kind = "Enum", p.EnumValues, Nothing)
        cbEnumValue.SelectedItem = If(kind = "Enum", c.SelEnumValue, Nothing)
        chkYesNo.IsChecked = kind = "YesNo" AndAlso c.YesNoValue
        tbValue.Text = If(kind = "Text", c.OptValue, "")
        Dim boxes As UIElement() = {cbElementValue, cbEnumValue, chkYesNo, tbValue}
        Dim kinds = {"ElementId", "Enum", "YesNo", "Text"}
        For i = 0 To boxes.Length - 1
            boxes(i).Visibility = If(kind = kinds(i), Visibility.Visible, Visibility.Collapsed)
        Next
        showing = False
    End Sub

    ''' <summary>
    ''' The elements an ElementId parameter can take; reading them may scan the model.
    ''' </summary>
    Private Function ElementValues(p As PropertyModel) As List(Of Element)
        Try
            Return p.ElementValues
        Catch ex As Exception
            Refuse("The values of " & p.Parameter.Definition.Name & " could not be read: " & ex.Message)
            Return New List(Of Element)
        End Try
    End Function

    Private Sub Conds_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ShowCond()
    End Sub

    ' A newly chosen parameter starts without a value.
    Private Sub Property_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim p = TryCast(cbProperty.SelectedItem, PropertyModel)
        If showing OrElse Cond Is Nothing OrElse p Is Nothing Then Return
        Dim c = Cond
        c.SelProperty = p
        c.ParameterId = p.Parameter.Id
        c.ElementId = Nothing
        c.SelEnumValue = Nothing
        c.YesNoValue = False
        c.OptValue = If(ValueKindVisibility.KindOf(p) = "YesNo", "0", "")
        ShowCond()
    End Sub

    Private Sub ElementValue_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not showing AndAlso Cond IsNot Nothing Then Cond.ElementId = CType(cbElementValue.SelectedValue, ElementId)
    End Sub

    ' OptValue keeps the text the option stores, which the labels show.
    Private Sub EnumValue_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim ev = TryCast(cbEnumValue.SelectedItem, EnumModel)
        If showing OrElse Cond Is Nothing OrElse ev Is Nothing Then Return
        Cond.SelEnumValue = ev
        Cond.OptValue = ev.Value.ToString
    End Sub

    Private Sub YesNo_Click(sender As Object, e As RoutedEventArgs)
        If Cond Is Nothing Then Return
        Cond.YesNoValue = chkYesNo.IsChecked.GetValueOrDefault()
        Cond.OptValue = If(Cond.YesNoValue, "1", "0")
    End Sub

    Private Sub Value_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not showing AndAlso Cond IsNot Nothing Then Cond.OptValue = tbValue.Text
    End Sub

    Protected Overrides Function NewCond() As Object
        Return New PropertyOptCond(EditOpt, "")
    End Function

    ''' <summary>
    ''' Once the first rule is set, SavePropertyOptions writes every condition and reads its
    ''' parameter and named value, so each needs them.
    ''' </summary>
    Private Function Ready() As Boolean
        CommitEdits()
        If EditOpt.Conditions.Count > 0 AndAlso Not String.IsNullOrEmpty(EditOpt.Conditions(0).Rule) Then
            For Each c In EditOpt.Conditions
                If c.SelProperty Is Nothing OrElse (ValueKindVisibility.KindOf(c.SelProperty) = "Enum" AndAlso c.SelEnumValue Is Nothing) Then
                    Return Refuse(String.Format("Choose a parameter and its value for the rule ""{0}"".", c.Rule))
                End If
            Next
        End If
        Return RulesOk(EditOpt.Conditions.Select(Function(c) c.Rule))
    End Function

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        If Ready() Then Raise(EditOpt.m_Handler, EditOpt.m_ExEvent, EditPropertyOptRequest.Save)
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        If Ready() Then Finish(True, EditOpt.m_Handler, EditOpt.m_ExEvent, EditPropertyOptRequest.SaveAndClose)
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        CommitEdits()
        Dim changed = EditOpt.FindDuplicate(New List(Of PropertyOpt) From {OriginalOpt}, Nothing, Nothing) Is Nothing
        If Not changed OrElse Ask("Discard the unsaved changes?") Then Finish(False, EditOpt.m_Handler, EditOpt.m_ExEvent, EditPropertyOptRequest.Close)
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If ExtApp.thisApp IsNot Nothing AndAlso ExtApp.thisApp.EditPropertyOpt Is Me Then
            ExtApp.thisApp.EditPropertyOpt = Nothing
        End If
    End Sub
End Class
End Namespace
