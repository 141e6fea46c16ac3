Imports System.Windows
Imports System.Windows.Interop
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Namespace Commands

    ''' <summary>
    ''' The solve window filled with the user's last choices, and the choices it returns; shared by
    ''' SolveProject and the other solve commands.
    ''' </summary>
    Friend Module SolveDialog
        ''' <summary>
        ''' Per-user settings sit next to the shared file, e.g. user "abc" gives "lotspec-abc.xml".
        ''' Replace is case-sensitive, so the name only changes when the path holds "lotspec.xml" in
        ''' lower case.
        ''' </summary>
        Private Function UserFile(lspecFile As String) As String
            Return lspecFile.Replace("lotspec.xml", "lotspec-" & Environment.UserName & ".xml")
        End Function

        ''' <summary>
        ''' A new solve window for lotspec.xml with the user's last picks and settings.
        ''' </summary>
        Function NewSolveWindow(doc As Document, lspecFile As String) As Views.SolveProject
            Dim userLspecFile = UserFile(lspecFile)
            Dim win As New Views.SolveProject(doc, ProjectTools.GetOptionRuleErrorCount(doc, lspecFile))
            win.lspecFile = lspecFile
            win.OptSets = LotSpecXml.GetOptSets(lspecFile)
            win.OptGroups = LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
            EvalSelections.LoadUserOptSels(userLspecFile, win.OptGroups)
            win.ExportFBX = LotSpecXml.GetUserSolveSetting(userLspecFile, "ExportFBX")
            win.ExportIFC = LotSpecXml.GetUserSolveSetting(userLspecFile, "ExportIFC")
            win.ExportXray = LotSpecXml.GetUserSolveSetting(userLspecFile, "ExportXRAY")
            win.Mirror = LotSpecXml.GetUserSolveSetting(userLspecFile, "Mirror")
            ' Loaded only when the checkbox is enabled; otherwise ExecuteRoutines keeps the window's own
            ' value.
            If win.cbSolveRoutines.IsEnabled Then win.ExecuteRoutines = LotSpecXml.GetUserSolveSetting(userLspecFile, "ExecuteSolveRoutines")
            Return win
        End Function

        ''' <summary>
        ''' Checks that the active project can be solved, then shows the solve window with the
        ''' user's last choices. Nothing when solving is refused (after a message) or the window
        ''' is cancelled.
        ''' </summary>
        Function ShowSolveWindow(uiApp As UIApplication) As Views.SolveProject
            Dim doc As Document = uiApp.ActiveUIDocument.Document
            Dim lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
            Dim isSolveAvailable = SettingTools.IsSolveAvailable(doc, lspecFile)
            If isSolveAvailable(0) = False Then
                MessageBox.Show(isSolveAvailable(1), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                Return Nothing
            End If

            Dim win = NewSolveWindow(doc, lspecFile)
            Dim helper As New WindowInteropHelper(win) With {.Owner = uiApp.MainWindowHandle}
            If win.ShowDialog() = True Then Return win
            win.DataContext = Nothing
            Return Nothing
        End Function

        ''' <summary>
        ''' The picked options; ALWAYS is added to every solve, after the user's picks; MIRROR is
        ''' added only when mirroring is chosen.
        ''' </summary>
        Function SelOpts(win As Views.SolveProject) As List(Of OptSel)
            Dim opts = win.OptGroups.SelectMany(Function(g) g.GetSelOpts()).ToList()
            opts.Add(New OptSel("ALWAYS", "Always"))
            If win.Mirror Then opts.Add(New OptSel("MIRROR", ""))
            Return opts
        End Function

        ''' <summary>
        ''' Keeps the choices as the user's for the next solve and releases the window.
        ''' </summary>
        Sub SaveChoices(win As Views.SolveProject, opts As List(Of OptSel))
            Dim userLspecFile = UserFile(win.lspecFile)
            LotSpecXml.SaveUserOptSels(userLspecFile, opts)
            LotSpecXml.SaveUserSolveSetting(userLspecFile, "ExportFBX", win.ExportFBX)
            LotSpecXml.SaveUserSolveSetting(userLspecFile, "ExportIFC", win.ExportIFC)
            LotSpecXml.SaveUserSolveSetting(userLspecFile, "ExportXRAY", win.ExportXray)
            LotSpecXml.SaveUserSolveSetting(userLspecFile, "Mirror", win.Mirror)
            LotSpecXml.SaveUserSolveSetting(userLspecFile, "ExecuteSolveRoutines", win.ExecuteRoutines)
            win.DataContext = Nothing
        End Sub

        ''' <summary>
        ''' Solves the active project in place for the chosen options; with scope box options only
        ''' those boxes' contents move.
        ''' </summary>
        Function Preview(uiApp As UIApplication, sbos As List(Of ScopeBoxOpt)) As Result
            Dim win = ShowSolveWindow(uiApp)
            If win Is Nothing Then Return Result.Succeeded
            Dim opts = SelOpts(win)
            SaveChoices(win, opts)
            ExtApp.thisApp.ShowPreviewSolveProgress(uiApp, win.lspecFile, opts, win.Mirror, sbos)
            Return Result.Succeeded
        End Function
    End Module

    ''' <summary>
    ''' Solves the active project in place for the chosen options and shows the cached result.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class SolvePreview
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Return SolveDialog.Preview(commandData.Application, Nothing)
        End Function
    End Class

    ''' <summary>
    ''' A preview solve limited to the options of the selected (else picked) scope boxes.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class SolvePartial
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim uidoc As UIDocument = uiApp.ActiveUIDocument
            Dim doc As Document = uidoc.Document
            Dim ids = uidoc.Selection.GetElementIds().Where(Function(id) SelectObjectsByScopeBox.IsScopeBox(doc.GetElement(id))).ToList()
            If ids.Count = 0 Then
                Dim picked = UserInput.SelectElems(uidoc, New SelScopeBoxFilter(), "Select Scope Boxes", False)
                If picked Is Nothing Then Return Result.Cancelled
                ids = picked.Select(Function(e) e.Id).ToList()
            End If
            Dim sbos = SolveTools.GetScopeBoxOptions(doc).Where(Function(o) ids.Contains(o.ScopeBox.Id)).ToList()
            If sbos.Count = 0 Then
                MessageBox.Show("The selected scope boxes have no scope box options.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                Return Result.Succeeded
            End If

            Return SolveDialog.Preview(uiApp, sbos)
        End Function
    End Class

    ''' <summary>
    ''' Solves every project file of lotspec.xml for the chosen options. Of the records of one
    ''' file, the first whose rule holds (or that has none) is used, as SolveProject picks its
    ''' solved name.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class SolveMultipleProjects
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim win = SolveDialog.ShowSolveWindow(uiApp)
            If win Is Nothing Then Return Result.Succeeded
            Dim lspecFile = win.lspecFile
            Dim opts = SolveDialog.SelOpts(win)
            Dim projectFiles = SettingTools.GetProjectFiles(lspecFile).
                Where(Function(pf) String.IsNullOrEmpty(pf.Rule) OrElse OptionRule.SolveRule(opts, pf.Rule)).
                GroupBy(Function(pf) pf.FileName.ToLower()).Select(Function(g) g.First()).ToList()
            If projectFiles.Count = 0 Then
                MessageBox.Show("No project file record matches the selected options.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                win.DataContext = Nothing
                Return Result.Succeeded
            End If
            SolveDialog.SaveChoices(win, opts)
            ExtApp.thisApp.ShowSolveMultipleProjectsProgress(uiApp, lspecFile, opts, projectFiles, win.ExportFBX, win.ExportIFC, win.ExportXray, win.Mirror, win.ExecuteRoutines)
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Solves the project files for each option set of lotspec.xml and exports the views marked
    ''' for export (ExportViewSchema; none marked lets every view listed for a set go out).
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class SolveOptionSets
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim uiApp As UIApplication = commandData.Application
            Dim doc As Document = uiApp.ActiveUIDocument.Document
            Dim win = SolveDialog.ShowSolveWindow(uiApp)
            If win Is Nothing Then Return Result.Succeeded
            Dim lspecFile = win.lspecFile
            Dim optSets = win.OptSets
            If optSets.Count = 0 Then
                MessageBox.Show("'lotspec.xml' defines no option sets.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                win.DataContext = Nothing
                Return Result.Succeeded
            End If
            Dim exportSchema = MySchemas.ExportViewSchema
            Dim exportViews = New FilteredElementCollector(doc).OfClass(GetType(View)).Cast(Of View).
                Where(Function(v) v.GetEntity(exportSchema).IsValid).Select(Function(v) New ViewModel(v)).ToList()
            SolveDialog.SaveChoices(win, SolveDialog.SelOpts(win))
            ExtApp.thisApp.ShowSolveOptionSetsProgress(uiApp, lspecFile, optSets, SettingTools.GetProjectFiles(lspecFile), exportViews,
                                                       win.ExportFBX, win.ExportIFC, win.ExportXray, win.Mirror, win.ExecuteRoutines)
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Shows the remote server monitor, or brings the open one to the front.
    ''' </summary>
    <Transaction(TransactionMode.ReadOnly)>
    Public Class ServerMonitor
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            If ExtApp.thisApp.ServerMonitor IsNot Nothing Then
                ExtApp.thisApp.ServerMonitor.Activate()
                Return Result.Succeeded
            End If
            ExtApp.thisApp.ServerMonitor = New Views.ServerMonitor()
            Dim helper As New WindowInteropHelper(ExtApp.thisApp.ServerMonitor) With {.Owner = commandData.Application.MainWindowHandle}
            ExtApp.thisApp.ServerMonitor.Show()
            Return Result.Succeeded
        End Function
    End Class

End Namespace
