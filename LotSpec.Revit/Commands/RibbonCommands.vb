Imports System.Windows
Imports System.Windows.Interop
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Revit.Models

Namespace Commands

#Region "Utility"

    ''' <summary>
    ''' Selects the elements within the limits of a scope box (the selected one, else a picked
    ''' one), found as a scope box option finds the elements it moves.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class SelectObjectsByScopeBox
        Implements IExternalCommand

        ''' <summary>
        ''' The scope box is the selected element only when exactly one element is selected and it
        ''' is a scope box; otherwise the user picks one. The box is then wrapped in a single scope
        ''' box option, and the two SolveTools calls fill that option in place, views first and then
        ''' elements. The elements found are the ones a solve would move, and they replace the
        ''' current selection.
        ''' </summary>
        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uidoc As UIDocument = commandData.Application.ActiveUIDocument
            Dim sel = uidoc.Selection.GetElementIds()
            ' With no selection or with two or more selected elements, box starts as Nothing, so
            ' the pick below is always reached.
            Dim box As Element = If(sel.Count = 1, uidoc.Document.GetElement(sel.First()), Nothing)
            ' IsScopeBox returns False for Nothing as well, so a single selected element that is
            ' not a scope box also leads to the pick.
            If Not IsScopeBox(box) Then box = PickScopeBox(uidoc)
            ' A cancelled pick returns Nothing, and the command ends as Cancelled with the
            ' selection left as it was.
            If box Is Nothing Then Return Result.Cancelled

            ' A one-item list is used because the SolveTools methods work on a list of options;
            ' the result is read back from index 0.
            Dim sbos As New List(Of ScopeBoxOpt) From {New ScopeBoxOpt With {.ScopeBox = box}}
            SolveTools.GetScopeBoxOptionViews(uidoc.Document, sbos)
            SolveTools.GetScopeBoxOptElems(uidoc.Document, sbos)
            ' The selection is replaced, not extended; if the box holds no elements, the selection
            ' ends up empty.
            uidoc.Selection.SetElementIds(sbos(0).Elems.Select(Function(e) e.Id).ToList())
            Return Result.Succeeded
        End Function

        ''' <summary>
        ''' Elements without a category, such as some internal elements, return False instead of
        ''' throwing; the category id is compared as an integer with the built-in scope box
        ''' category.
        ''' </summary>
        Friend Shared Function IsScopeBox(e As Element) As Boolean
            Return e IsNot Nothing AndAlso e.Category IsNot Nothing AndAlso e.Category.Id.IntegerValue = BuiltInCategory.OST_VolumeOfInterest
        End Function

        ''' <summary>
        ''' A scope box the user picks; Nothing when the pick is cancelled.
        ''' </summary>
        Friend Shared Function PickScopeBox(uidoc As UIDocument) As Element
            ' The filter passed to PickObject limits what the user can pick. Pressing Escape
            ' raises OperationCanceledException, which becomes Nothing here; any other exception
            ' reaches the caller.
            Try
                Return uidoc.Document.GetElement(uidoc.Selection.PickObject(ObjectType.Element, New SelScopeBoxFilter(), "Select Scope Box"))
            Catch ex As Autodesk.Revit.Exceptions.OperationCanceledException
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Assigns a picked scope box to the selected (else picked) reference planes: the scope box
    ''' parameter that SolveTools.GetScopeBoxPlanes reads.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class SetRefPlaneScopeBox
        Implements IExternalCommand

        ''' <summary>
        ''' Selected reference planes are used first, and only when none are selected does the user
        ''' pick some. The scope box is asked for after the planes, and all planes get the same box
        ''' id in a single transaction, which the user can undo in one step.
        ''' </summary>
        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uidoc As UIDocument = commandData.Application.ActiveUIDocument
            Dim doc As Document = uidoc.Document
            ' Selected elements that are not reference planes are dropped without notice.
            Dim planes = uidoc.Selection.GetElementIds().Select(Function(id) doc.GetElement(id)).OfType(Of ReferencePlane).ToList()
            If planes.Count = 0 Then
                Dim picked = UserInput.SelectElems(uidoc, New SelReferencePlaneFilter(), "Select Reference Planes", False)
                ' Nothing from SelectElems means the pick was cancelled.
                If picked Is Nothing Then Return Result.Cancelled
                planes = picked.OfType(Of ReferencePlane).ToList()
            End If
            ' A pick that returned no reference planes also ends the command, before the user is
            ' asked for a scope box.
            If planes.Count = 0 Then Return Result.Cancelled

            Dim box = SelectObjectsByScopeBox.PickScopeBox(uidoc)
            If box Is Nothing Then Return Result.Cancelled

            Using t As New Transaction(doc, "Set Reference Plane Scope Box")
                t.Start()
                For Each rp In planes
                    Dim p = rp.get_Parameter(CType(-1012201, BuiltInParameter))
                    ' Planes that lack the parameter, or where it is read-only, are skipped
                    ' silently, so the command can succeed without changing every plane.
                    If p IsNot Nothing AndAlso Not p.IsReadOnly Then p.Set(box.Id)
                Next
                t.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Clears "Enable Analytical Model" on every element that has it switched on.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class DisableAnalyticalModels
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            ' The query collects parameters, not elements, and keeps only the writable ones that
            ' are currently 1. The count shown at the end is therefore the number actually
            ' switched off.
            Dim enabled = New FilteredElementCollector(doc).WhereElementIsNotElementType().
                Select(Function(e) e.get_Parameter(BuiltInParameter.STRUCTURAL_ANALYTICAL_MODEL)).
                Where(Function(p) p IsNot Nothing AndAlso Not p.IsReadOnly AndAlso p.AsInteger() = 1).ToList()
            ' No transaction is opened when nothing is enabled; the dialog still reports 0.
            If enabled.Count > 0 Then
                Using t As New Transaction(doc, "Disable Analytical Models")
                    t.Start()
                    enabled.ForEach(Sub(p) p.Set(0))
                    t.Commit()
                End Using
            End If
            TaskDialog.Show("LotSpec", "Analytical models disabled: " & enabled.Count & ".")
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Selects the family instances (face based) and model lines whose work plane Revit shows as
    ''' "&lt;not associated&gt;": scope box options can move them only along that plane.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class SelectNotAssociated
        Implements IExternalCommand

        ''' <summary>
        ''' Elements without the work plane parameter give Nothing through ?., and VB compares
        ''' Nothing with a non-empty string as False, so they are left out.
        ''' </summary>
        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uidoc As UIDocument = commandData.Application.ActiveUIDocument
            Dim ids = New FilteredElementCollector(uidoc.Document).WhereElementIsNotElementType().
                Where(Function(e) (TypeOf e Is FamilyInstance OrElse TypeOf e Is CurveElement) AndAlso
                          e.get_Parameter(BuiltInParameter.SKETCH_PLANE_PARAM)?.AsString() = "<not associated>").
                Select(Function(e) e.Id).ToList()
            ' The selection is always replaced, so a run that finds nothing clears the user's
            ' current selection before the message appears.
            uidoc.Selection.SetElementIds(ids)
            If ids.Count = 0 Then TaskDialog.Show("LotSpec", "No face based family or model line has a <not associated> work plane.")
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Delegates all the work, including any dialog, to ProjectTools.FindReplaceOptionRules and
    ''' always reports Succeeded.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class FindAndReplaceOptionRule
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            ProjectTools.FindReplaceOptionRules(commandData.Application)
            Return Result.Succeeded
        End Function
    End Class

#End Region

#Region "Options"

    ''' <summary>
    ''' In ReadOnly mode the command cannot change the document itself; it only asks the running
    ''' application instance to show the batch option browser.
    ''' </summary>
    <Transaction(TransactionMode.ReadOnly)>
    Public Class BatchOptionBrowser
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            ExtApp.thisApp.ShowBatchOptionBrowser(commandData.Application)
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Edits the option of a global parameter the user chooses and saves it on OK.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class GlobalParameterOptions
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim doc As Document = uiApp.ActiveUIDocument.Document
            Dim gps = ProjectTools.GetGlobalParameters(doc)
            ' An empty project ends as Succeeded, not Cancelled, after the message.
            If gps.Count = 0 Then
                TaskDialog.Show("LotSpec", "The project has no global parameters.")
                Return Result.Succeeded
            End If
            Dim gp = ChooseGlobalParameter(uiApp, gps)
            If gp Is Nothing Then Return Result.Cancelled

            ' The editor starts from the option already stored for the chosen parameter. lspecFile
            ' is set before ShowDialog, so the window has it as soon as it opens.
            Dim win As New Views.EditGlobalParameterOpt(SolveTools.GetGlobalParameterOption(doc, gp))
            win.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
            ' Setting Revit's main window as owner keeps the dialog above Revit; the helper is
            ' needed only for this assignment.
            Dim helper As New WindowInteropHelper(win) With {.Owner = uiApp.MainWindowHandle}
            ' ShowDialog returns a nullable Boolean, so only an explicit True saves; closing the
            ' window returns False and saves nothing.
            If win.ShowDialog() = True Then ProjectTools.SaveGlobalParameterOption(doc, win.EditOpt)
            Return Result.Succeeded
        End Function

        ''' <summary>
        ''' A list of the parameters by name (OK or double-click chooses); Nothing when closed.
        ''' </summary>
        Private Shared Function ChooseGlobalParameter(uiApp As UIApplication, gps As List(Of GlobalParameter)) As GlobalParameter
            ' SelectedIndex 0 lets OK return the first parameter without a click; the caller has
            ' already made sure gps is not empty.
            Dim list As New Controls.ListBox With {.ItemsSource = gps, .DisplayMemberPath = "Name", .SelectedIndex = 0}
            Dim ok As New Controls.Button With {.Content = "OK", .IsDefault = True, .Margin = New Thickness(0, 8, 0, 0)}
            Dim panel As New Controls.DockPanel With {.Margin = New Thickness(8)}
            ' The button is added first and docked at the bottom, so the list, added last, fills
            ' the remaining space.
            Controls.DockPanel.SetDock(ok, Controls.Dock.Bottom)
            panel.Children.Add(ok)
            panel.Children.Add(list)
            Dim win As New Window With {.Title = "Global Parameter Option", .Content = panel, .Width = 300, .Height = 400,
                                        .WindowStartupLocation = WindowStartupLocation.CenterOwner}
            ' Setting DialogResult closes the window and makes ShowDialog return True.
            AddHandler ok.Click, Sub() win.DialogResult = True
            AddHandler list.MouseDoubleClick, Sub() win.DialogResult = True
            Dim helper As New WindowInteropHelper(win) With {.Owner = uiApp.MainWindowHandle}
            ' TryCast gives Nothing when no item is selected, and a window closed by other means
            ' also gives Nothing.
            Return If(win.ShowDialog() = True, TryCast(list.SelectedItem, GlobalParameter), Nothing)
        End Function
    End Class

    ''' <summary>
    ''' Edits the rules of the project's worksets (a workset whose rule fails is removed by a
    ''' solve) and saves them on OK.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class WorksetOptions
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim doc As Document = uiApp.ActiveUIDocument.Document
            ' A solve applies workset options to workshared models only.
            If Not doc.IsWorkshared Then
                TaskDialog.Show("LotSpec", "Workset options need a workshared project.")
                Return Result.Succeeded
            End If
            ' The object initializer sets lspecFile before ShowDialog runs, so the window has it
            ' from the start.
            Dim win As New Views.WorksetOptions(ProjectTools.GetWorksets(doc)) With {.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)}
            Dim helper As New WindowInteropHelper(win) With {.Owner = uiApp.MainWindowHandle}
            If win.ShowDialog() = True Then
                Dim errorMsg As String = ""
                ' SaveWorksetOptions fills errorMsg by reference, and it is shown only when
                ' non-empty. The edited worksets are passed as a list copied from the window.
                ProjectTools.SaveWorksetOptions(doc, win.Worksets.ToList(), errorMsg)
                If errorMsg <> "" Then TaskDialog.Show("LotSpec", errorMsg)
            End If
            Return Result.Succeeded
        End Function
    End Class

#End Region

#Region "Version"

    ''' <summary>
    ''' The Beta panel's button: shows the beta build's file version.
    ''' </summary>
    <Transaction(TransactionMode.ReadOnly)>
    Public Class Beta
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            ' This reads the Win32 file version of the executing assembly's file, which can differ
            ' from its assembly version.
            Dim fv = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion
            TaskDialog.Show("LotSpec Beta", "You are using LotSpec Beta Version: " & fv)
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' The New Version panel's button: opens the release notes, which tell what changed.
    ''' </summary>
    <Transaction(TransactionMode.ReadOnly)>
    Public Class GetLatestVersion
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            ' The address comes from the running application instance and is handed to
            ' Process.Start as is.
            System.Diagnostics.Process.Start(ExtApp.thisApp.ReleaseNotesURL)
            Return Result.Succeeded
        End Function
    End Class

#End Region

End Namespace
