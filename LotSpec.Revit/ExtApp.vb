' Sets the add-in up inside Revit at startup: it checks the license, hooks failure-processing,
' save, dialog and view-activation events, registers two dockable panels and builds a ribbon tab
' with its panels, split buttons and an optional beta or new-version panel. The single running
' instance is kept in the shared thisApp field. Its public fields hold the open modeless windows,
' the warning-handling flags and the current solve log, and the event handlers read all of these.
' Each Show method builds a modeless WPF window and pairs it with a handler wrapped in an
' ExternalEvent, so the window can ask for Revit API work later; it then parents the window to
' Revit's main window and shows it. ViewActivated enables or disables some of those windows
' depending on the view they were opened for. OnShutdown closes the scope box window and
' deactivates a floating license.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.DB
Imports System.IO
Imports System.Reflection
Imports System.Windows.Media.Imaging
Imports LotSpec.Common.QLM

''' <summary>
''' Revit creates this external application once per session and calls OnStartup and OnShutdown on
''' it. Everything else here runs from events hooked in OnStartup, or from commands that reach the
''' instance through thisApp.
''' </summary>
Public Class ExtApp
    Implements IExternalApplication

    ''' <summary>
    ''' Shared handle to the running instance, so commands and handlers can reach the windows and
    ''' flags below. It is assigned in OnStartup only after the license check passes, so it stays
    ''' Nothing when startup returns Failed.
    ''' </summary>
    Friend Shared thisApp As ExtApp = Nothing
    ''' <summary>
    ''' Dockable palette registered in OnStartup. Its DocPath is kept in step with the active
    ''' document by DocSaved, DocSavedAs and ViewActivated, so these handlers expect it to be
    ''' non-null once events start firing.
    ''' </summary>
    Public dpEditOptions As Views.EditOptionsPanel = Nothing
    ''' <summary>
    ''' Second dockable panel registered in OnStartup. Its DocPath is synchronised by the same three
    ''' handlers as dpEditOptions.
    ''' </summary>
    Public dpQuickSheets As Views.QuickSheetsPanel = Nothing
    ''' <summary>
    ''' Latest window opened by each matching Show method. Every call overwrites the field, so it
    ''' refers only to the most recently shown window of that kind. ViewActivated toggles
    ''' SelTransformOpt, EditTransformOpt, EditPropertyOpt and EditScopeBoxOpt from these fields.
    ''' </summary>
    Public SelObjectOpt As Views.SelObjectOpt
    Public EditObjectOpt As Views.EditObjectOpt
    Public SelTransformOpt As Views.SelTransformOpt
    Public EditTransformOpt As Views.EditTransformOpt
    Public EditPropertyOpt As Views.EditPropertyOpt
    Public SelPropertyOpt As Views.SelPropertyOpt
    Public EditTextOpt As Views.EditTextOpt
    Public SelTextOpt As Views.SelTextOpt
    Public EditScopeBoxOpt As Views.EditScopeBoxOpt
    ''' <summary>
    ''' The three solve progress windows. Once any of them has been assigned, DialogBoxShowing
    ''' starts answering the unresolved-references task dialog automatically; nothing in this class
    ''' sets them back to Nothing.
    ''' </summary>
    Public SolveProjectProgress As Views.SolveProjectProgress
    Public SolveMultipleProjectsProgress As Views.SolveMultipleProjectsProgress
    Public SolveOptionSetsProgress As Views.SolveOptionSetsProgress
    Public SelExtOpeningAutoDim As Views.SelExtOpeningAutoDim
    Public EditExtOpeningAutoDim As Views.EditExtOpeningAutoDim
    Public ServerMonitor As Views.ServerMonitor
    ''' <summary>
    ''' Warning-handling switches read by CheckWarnings on every failure-processing pass.
    ''' RollBackFailures takes precedence over IgnoreWarnings, which takes precedence over
    ''' IgnoreWarningsWithoutResolutions; only the first true flag in that order has any effect.
    ''' </summary>
    Public IgnoreWarnings As Boolean = False
    Public IgnoreWarningsWithoutResolutions As Boolean = False
    Public RollBackFailures As Boolean = False
    ''' <summary>
    ''' Solve log that collects Revit failure messages while it is non-null. CheckWarnings appends
    ''' to its RevitFailureMessages list on every failure-processing pass in any document.
    ''' </summary>
    Public sl As Models.SolveLog
    ''' <summary>
    ''' License validator built in OnStartup from the settings file path. OnShutdown uses it again
    ''' to decide whether to deactivate, and the version check reads its QlmLicenseObject.
    ''' </summary>
    Public lv As LicenseValidator = Nothing
    ''' <summary>
    ''' File name only. OnStartup combines it with the folder of the executing assembly to produce
    ''' QlmSettingsFilePath, so the settings XML must sit beside the add-in DLL.
    ''' </summary>
    Public QlmSettingsFileName As String = "LotSpec for Revit 1.0.lw.xml"
    Public QlmSettingsFilePath As String = ""

    Public ReleaseNotesURL As String = "https://help.example/lotspec/release-notes/"

    ''' <summary>
    ''' FailuresProcessing handler, raised for any transaction in any open document that ends with
    ''' failure messages. It first logs every message when a solve log exists, then applies at most
    ''' one of three handling modes chosen by the flags. When no branch sets a processing result,
    ''' Revit's default handling continues.
    ''' </summary>
    Private Sub CheckWarnings(sender As Object, e As Events.FailuresProcessingEventArgs)

        ' The accessor is only meaningful during this event call. Everything read from it is
        ' either copied into the log or acted on before the handler returns.
        Dim accessor As FailuresAccessor = e.GetFailuresAccessor()

        ' Logging is independent of the handling flags below, so messages are captured even when
        ' they are later rolled back, resolved or deleted.
        If Not sl Is Nothing Then

            For Each fma In accessor.GetFailureMessages()

                Try

                    ' Each message is cloned before being stored, so the log entry does not depend
                    ' on the accessor of this pass. Any exception from building a model is
                    ' swallowed, so one bad message neither stops the rest from being logged nor
                    ' aborts the transaction.
                    sl.RevitFailureMessages.Add(New Models.FailureMessageModel(accessor.GetDocument(), fma.CloneFailureMessage()))

                Catch ex As Exception

                End Try

            Next

        End If

        ' Rollback mode: any failure at all, warning or error, causes the whole transaction to be
        ' discarded.
        If RollBackFailures = True Then

            ' With zero messages nothing is changed and no processing result is set, so the
            ' transaction proceeds normally.
            If accessor.GetFailureMessages().Count > 0 Then


                ' Clearing after rollback drops the failures once the transaction is undone,
                ' instead of leaving them for Revit to report. The options object is read,
                ' modified and written back, because changing the local copy alone would have no
                ' effect.
                Dim handlingOptions As Autodesk.Revit.DB.FailureHandlingOptions = accessor.GetFailureHandlingOptions
                handlingOptions.SetClearAfterRollback(True)
                accessor.SetFailureHandlingOptions(handlingOptions)

                ' Warnings are removed before the rollback result is set, so they do not add to
                ' what is reported for the discarded transaction.
                accessor.DeleteAllWarnings()

                ' ProceedWithRollBack asks Revit to roll the transaction back rather than commit
                ' it.
                e.SetProcessingResult(FailureProcessingResult.ProceedWithRollBack)

            End If

        Else

            ' Ignore mode: warnings are deleted outright, and whatever is still listed afterwards
            ' is resolved with its default resolution.
            If IgnoreWarnings = True Then

                ' Deleting first leaves only the non-warning failures in the list enumerated
                ' below. For example, with three warnings and one error, the loop sees just the
                ' error.
                accessor.DeleteAllWarnings()

                Dim count As Integer = 0

                ' count records how many failures were resolved. In the example above it ends at
                ' 1.
                For Each failureMessage As FailureMessageAccessor In accessor.GetFailureMessages()

                    ' ResolveFailure applies the message's current resolution; Revit acts on it
                    ' only if the handler returns a result that requests another pass.
                    accessor.ResolveFailure(failureMessage)
                    count = count + 1

                Next

                ' ProceedWithCommit is requested only when something was resolved, so Revit
                ' re-runs failure processing on the changed model. When only warnings existed,
                ' count stays 0 and no result is set, so the now-empty failure list simply
                ' continues.
                If 0 < count Then

                    e.SetProcessingResult(FailureProcessingResult.ProceedWithCommit)

                End If

            Else

                ' Narrowest mode: only warnings that offer no resolution are removed. Warnings
                ' with resolutions and all errors are left to Revit's normal failure handling.
                If IgnoreWarningsWithoutResolutions = True Then

                    ' Matching warnings are gathered first and deleted in a second loop, so the
                    ' accessor's message list is not altered while it is being enumerated.
                    Dim failureMessageAccessors As New List(Of FailureMessageAccessor)

                    ' The severity filter limits this pass to warnings; errors are never
                    ' candidates for deletion here.
                    For Each fma As FailureMessageAccessor In accessor.GetFailureMessages(FailureSeverity.Warning)

                        If (fma.HasResolutions() = False) Then

                            failureMessageAccessors.Add(fma)

                        End If

                    Next

                    ' Deleting here relies on the accessors collected above still referring to
                    ' messages of this same processing pass.
                    For Each fma As FailureMessageAccessor In failureMessageAccessors

                        Call accessor.DeleteWarning(fma)

                    Next

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' After a save the document's PathName can change (for example on the first save of a new
    ''' file), so both panels are told the current path.
    ''' </summary>
    Private Sub DocSaved(ByVal Sender As Object, ByVal e As Events.DocumentSavedEventArgs)

        dpEditOptions.DocPath = e.Document.PathName
        dpQuickSheets.DocPath = e.Document.PathName

    End Sub

    ''' <summary>
    ''' Save As always moves the document to a new path, so both panels must switch to it or they
    ''' would keep pointing at the old file.
    ''' </summary>
    Private Sub DocSavedAs(ByVal Sender As Object, ByVal e As Events.DocumentSavedAsEventArgs)

        dpEditOptions.DocPath = e.Document.PathName
        dpQuickSheets.DocPath = e.Document.PathName

    End Sub

    ''' <summary>
    ''' Runs on every view switch, including switches between documents. It re-points both panels at
    ''' the active document and then enables only those edit windows that belong to the newly active
    ''' view.
    ''' </summary>
    Private Sub ViewActivated(ByVal sender As Object, ByVal e As Events.ViewActivatedEventArgs)

        ' PathName is empty for a document that has never been saved, so both panels can receive
        ' an empty path here.
        Dim strDocPath As String = e.CurrentActiveView.Document.PathName

        ' Assignment happens only on change, so switching between views of the same document
        ' leaves the panels' DocPath untouched.
        If dpEditOptions.DocPath <> strDocPath Then

            dpEditOptions.DocPath = strDocPath

        End If

        If dpQuickSheets.DocPath <> strDocPath Then

            dpQuickSheets.DocPath = strDocPath

        End If

        ' Each window was created with the view that was active when it opened. It stays usable
        ' only while that same view is active, so its elements are edited in the context it was
        ' built for. A Nothing field means no such window has been shown yet.
        If Not Me.SelTransformOpt Is Nothing Then

            ' Comparing ElementIds compares view identities. Views in different documents can
            ' share an id value, so this check does not by itself tell documents apart.
            If SelTransformOpt.ActiveView.Id = e.CurrentActiveView.Id Then

                SelTransformOpt.IsEnabled = True

            Else

                SelTransformOpt.IsEnabled = False

            End If

        End If

        If Not Me.EditTransformOpt Is Nothing Then

            If EditTransformOpt.ActiveView.Id = e.CurrentActiveView.Id Then

                EditTransformOpt.IsEnabled = True

            Else

                EditTransformOpt.IsEnabled = False

            End If

        End If

        ' Property options on project information or on a view are not tied to one view's
        ' selection, so for those elements the window stays enabled whatever view is active. Other
        ' elements follow the same view-match rule as the transform windows.
        If Not Me.EditPropertyOpt Is Nothing Then

            If (EditPropertyOpt.ActiveView.Id = e.CurrentActiveView.Id OrElse TypeOf EditPropertyOpt.EditOpt.Elem Is Autodesk.Revit.DB.ProjectInfo) OrElse TypeOf EditPropertyOpt.EditOpt.Elem Is Autodesk.Revit.DB.View Then

                EditPropertyOpt.IsEnabled = True

            Else

                EditPropertyOpt.IsEnabled = False

            End If

        End If

        ' The scope box window follows the same rule; OnShutdown also closes it if it is still
        ' visible.
        If Not Me.EditScopeBoxOpt Is Nothing Then

            If Me.EditScopeBoxOpt.ActiveView.Id = e.CurrentActiveView.Id Then

                EditScopeBoxOpt.IsEnabled = True

            Else

                EditScopeBoxOpt.IsEnabled = False

            End If

        End If

    End Sub

    ''' <summary>
    ''' Wraps a GDI bitmap handle as a WPF BitmapSource, with no palette, the full source rectangle
    ''' and default size options. Ownership of the handle stays with the caller; this method does
    ''' not release it.
    ''' </summary>
    Private Function GetImage(ByVal bm As IntPtr) As BitmapSource

        Return System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(bm, IntPtr.Zero, Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions)

    End Function

    ''' <summary>
    ''' Loads a PNG embedded as a manifest resource and returns it as a WPF image for ribbon
    ''' buttons. A resource name that does not match exactly makes GetManifestResourceStream return
    ''' Nothing, and BitmapFrame.Create then throws; that exception is caught.
    ''' </summary>
    Private Shared Function GetEmbeddedImage(name As String) As BitmapSource
        Dim image As BitmapSource
        Try
            ' Must include extension, case sensitive
            ' Default resource name is Assembly Name + dot + File Name, 
            ' but can handle further dots in the name

            ' Use current assembly
            Dim dllAssembly As Assembly = Assembly.GetExecutingAssembly()

            ' Stream from Manifest - no bother extracting
            Dim dllImageStream As Stream = dllAssembly.GetManifestResourceStream(name)

            ' Gets converted automatically as the ultimate PresentationLayer object
            image = BitmapFrame.Create(dllImageStream)

        Catch
            ' On any failure the button simply gets no image; ribbon setup in OnStartup carries on
            ' without error.
            image = Nothing

        End Try
        Return image

    End Function

    ''' <summary>
    ''' Dialog handler used during solves to keep one particular task dialog from stopping automated
    ''' processing.
    ''' </summary>
    Private Sub DialogBoxShowing(Sender As Object, e As Events.DialogBoxShowingEventArgs)
        ' Only active once at least one solve progress window has been created, so interactive
        ' sessions before any solve still see the dialog normally.
        If (SolveProjectProgress Is Nothing) AndAlso (SolveMultipleProjectsProgress Is Nothing) AndAlso (SolveOptionSetsProgress Is Nothing) Then
            Return
        End If

        ' DialogBoxShowing also fires for non-task dialogs; TryCast yields Nothing for those, and
        ' they are ignored.
        Dim taskShowing As Events.TaskDialogShowingEventArgs = TryCast(e, Events.TaskDialogShowingEventArgs)
        If Not taskShowing Is Nothing Then
            ' OverrideResult dismisses this specific dialog with the fixed result code 1002
            ' instead of showing it to the user. Every other dialog id is left alone.
            If taskShowing.DialogId = "TaskDialog_Unresolved_References" Then
                taskShowing.OverrideResult(1002)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Startup order matters. The license is checked first, and a failed check returns Failed
    ''' before any event, panel or ribbon item exists. Events are hooked next, then the two dockable
    ''' panels are registered, then the ribbon is built, and finally the beta panel or the
    ''' new-version check is added.
    ''' </summary>
    Public Function OnStartup(ByVal ui As UIControlledApplication) As Result Implements IExternalApplication.OnStartup

        ' get the current location of the dll. The xml manifest should be there.
        Dim currentAssembly As Assembly = Assembly.GetExecutingAssembly
        ' The license settings file is looked up in the folder that holds this DLL, not in the
        ' current working directory.
        Dim location As String = System.IO.Path.GetDirectoryName(currentAssembly.Location)

        QlmSettingsFilePath = System.IO.Path.Combine(location, QlmSettingsFileName)

        ' The validator is kept in lv because OnShutdown and the version check later in this
        ' method use the same instance.
        lv = New LicenseValidator(QlmSettingsFilePath)

        ' Revit's main window handle is passed in, presumably so license UI can be parented to it.
        ' If IsValid returns False the add-in stops here and none of its commands or panels are
        ' registered.
        If Not Common.QLM.LicenseTools.IsValid(lv, QlmSettingsFilePath, ui.MainWindowHandle) Then Return Result.Failed

        ' Registered before any solve can start, so DialogBoxShowing is already in place when the
        ' first progress window is assigned.
        AddHandler ui.DialogBoxShowing, AddressOf DialogBoxShowing

        ' Failure processing and the two save events are application-wide, so they fire for every
        ' open document, not just the active one.
        AddHandler ui.ControlledApplication.FailuresProcessing, AddressOf CheckWarnings
        AddHandler ui.ControlledApplication.DocumentSaved, AddressOf DocSaved
        AddHandler ui.ControlledApplication.DocumentSavedAs, AddressOf DocSavedAs


        ' Explicitly clears any scope box window reference, so OnShutdown and ViewActivated see
        ' Nothing until ShowScopeBoxOptDialog creates one.
        EditScopeBoxOpt = Nothing


        ' thisApp is set before ViewActivated is hooked and before the panels exist. Handlers that
        ' use the panels must therefore not fire until the assignments below have run.
        thisApp = Me
        AddHandler ui.ViewActivated, AddressOf ViewActivated

        'Create the Options Palette
        dpEditOptions = New LotSpec.Revit.Views.EditOptionsPanel

        ' The panel cannot call the Revit API from its own UI events. It raises ei, and Revit then
        ' runs editOptionsHandler in a valid API context. The handler and the event are stored on
        ' the panel as a pair.
        Dim editOptionsHandler As New EditOptionPanelHandler
        Dim ei As ExternalEvent = ExternalEvent.Create(editOptionsHandler)
        dpEditOptions.m_Handler = editOptionsHandler
        dpEditOptions.m_ExEvent = ei

        ' A dockable pane is identified by a fixed GUID. Keeping the value unchanged lets Revit
        ' match the registered pane with its saved docking state.
        Dim editOptionsPaneId = New Autodesk.Revit.UI.DockablePaneId(New Guid("{7DC8BDC3-769B-4C09-98AE-CE480F222995}"))
        ui.RegisterDockablePane(editOptionsPaneId, "Options Palette", dpEditOptions)

        'Create the Quick Sheets
        dpQuickSheets = New LotSpec.Revit.Views.QuickSheetsPanel

        ' Same handler and ExternalEvent pairing as the options palette, this time for the quick
        ' sheets panel.
        Dim quickSheetsEventHandler As New QuickSheetsHandler
        Dim qs As ExternalEvent = ExternalEvent.Create(quickSheetsEventHandler)
        dpQuickSheets.m_Handler = quickSheetsEventHandler
        dpQuickSheets.m_ExEvent = qs

        ' Separate fixed GUID for the second pane; the two ids must differ or registration would
        ' clash.
        Dim quickSheetsPaneId = New Autodesk.Revit.UI.DockablePaneId(New Guid("{f70319dd-3462-4f3b-b6c2-618ede4c1e83}"))
        ui.RegisterDockablePane(quickSheetsPaneId, "Quick Sheets", dpQuickSheets)

        ' Every PushButtonData below points at this DLL path and names a command class inside it.
        ' Revit loads that class by name when the button is pressed, so each class name string
        ' must match a real type in this assembly.
        Dim executingAssemblyPathName As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim executingAssemblyFile As FileInfo = New FileInfo(executingAssemblyPathName)
        Dim executingAssemblyDirectory As DirectoryInfo = Directory.GetParent(executingAssemblyFile.Directory.FullName)

        ' One shared help object, attached to every button and split button, so F1 on any of them
        ' opens the same help target.
        Dim LotSpecHELP As ContextualHelp = New ContextualHelp(ContextualHelpType.Url, "https://help.example/lotspec/")

        ' All panels below are created on this tab by name, so the tab must exist before the first
        ' CreateRibbonPanel call.
        ui.CreateRibbonTab("LotSpec")

        ' add new ribbon panel 
        Dim LotSpecPanel As RibbonPanel = ui.CreateRibbonPanel("LotSpec", "LotSpec")
        ' The first argument is the button's internal name and must be unique within its panel.
        ' The second is the visible label; vbCrLf in later labels splits the text over two lines
        ' on large buttons.
        Dim aboutLotSpec As PushButtonData = New PushButtonData("About LotSpec", "About", executingAssemblyPathName, "LotSpec.Revit.Commands.AboutLotSpec")
        aboutLotSpec.Image = GetEmbeddedImage("LotSpec.Revit.Info_16.png")
        aboutLotSpec.LargeImage = GetEmbeddedImage("LotSpec.Revit.Info_32.png")
        aboutLotSpec.ToolTip = "Opens the about dialog."
        aboutLotSpec.SetContextualHelp(LotSpecHELP)
        LotSpecPanel.AddItem(aboutLotSpec)

        Dim editCloudModels As PushButtonData = New PushButtonData("Cloud Model Settings", "Cloud " & vbCrLf & "Model", executingAssemblyPathName, "LotSpec.Revit.Commands.EditCloudModelSettings")
        ' AvailabilityClassName names a class that Revit asks whether the button is enabled in the
        ' current context. Buttons without one, such as About, use Revit's default availability.
        editCloudModels.AvailabilityClassName = "LotSpec.Revit.Commands.CloudModelSettingsAvailability"
        editCloudModels.Image = GetEmbeddedImage("LotSpec.Revit.clouds-16.png")
        editCloudModels.LargeImage = GetEmbeddedImage("LotSpec.Revit.clouds-32.png")
        editCloudModels.ToolTip = "Opens the cloud model settings dialog."
        editCloudModels.SetContextualHelp(LotSpecHELP)
        LotSpecPanel.AddItem(editCloudModels)

        Dim editSettings As PushButtonData = New PushButtonData("Settings", "Settings", executingAssemblyPathName, "LotSpec.Revit.Commands.EditSettings")
        editSettings.AvailabilityClassName = "LotSpec.Revit.Commands.SettingsAvailability"
        editSettings.Image = GetEmbeddedImage("LotSpec.Revit.Settings_16.png")
        editSettings.LargeImage = GetEmbeddedImage("LotSpec.Revit.Settings_32.png")
        editSettings.ToolTip = "Opens the LotSpec settings dialog."
        editSettings.SetContextualHelp(LotSpecHELP)
        LotSpecPanel.AddItem(editSettings)

        Dim EditOptions As PushButtonData = New PushButtonData("Options Palette", "Options" & vbCrLf & "Palette", executingAssemblyPathName, "LotSpec.Revit.Commands.EditOptions")
        EditOptions.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        EditOptions.Image = GetEmbeddedImage("LotSpec.Revit.Multiple Choice_16.png")
        EditOptions.LargeImage = GetEmbeddedImage("LotSpec.Revit.Multiple Choice_32.png")
        EditOptions.ToolTip = "Opens the options palette."
        EditOptions.SetContextualHelp(LotSpecHELP)
        LotSpecPanel.AddItem(EditOptions)

        ' Utility panel: its six buttons are not added one by one. They are added below as two
        ' stacks of three small buttons each.
        Dim UtilityPanel = ui.CreateRibbonPanel("LotSpec", "Utility")

        Dim SelectObjectsByScopeBox As PushButtonData = New PushButtonData("Select Objects by Scope Box", "Scope Box Select", executingAssemblyPathName, "LotSpec.Revit.Commands.SelectObjectsByScopeBox")
        SelectObjectsByScopeBox.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        SelectObjectsByScopeBox.Image = GetEmbeddedImage("LotSpec.Revit.select-none-16.png")
        SelectObjectsByScopeBox.LargeImage = GetEmbeddedImage("LotSpec.Revit.select-none-32.png")
        SelectObjectsByScopeBox.ToolTip = "Selects all objects within scope box limits."
        SelectObjectsByScopeBox.SetContextualHelp(LotSpecHELP)

        Dim SetRefPlaneScopeBoxes As PushButtonData = New PushButtonData("Set Ref Plane Scope Box", "Set Ref. Plane", executingAssemblyPathName, "LotSpec.Revit.Commands.SetRefPlaneScopeBox")
        SetRefPlaneScopeBoxes.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        SetRefPlaneScopeBoxes.Image = GetEmbeddedImage("LotSpec.Revit.Ref Plane Scope Box_16.png")
        SetRefPlaneScopeBoxes.LargeImage = GetEmbeddedImage("LotSpec.Revit.Ref Plane Scope Box_32.png")
        SetRefPlaneScopeBoxes.ToolTip = "Assigns a scope box to selected reference plane."
        SetRefPlaneScopeBoxes.SetContextualHelp(LotSpecHELP)

        Dim DisableAnalyticalModels As PushButtonData = New PushButtonData("Disable Analytical Models", "Disable Analytics", executingAssemblyPathName, "LotSpec.Revit.Commands.DisableAnalyticalModels")
        DisableAnalyticalModels.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        DisableAnalyticalModels.Image = GetEmbeddedImage("LotSpec.Revit.pavilion_16.png")
        DisableAnalyticalModels.LargeImage = GetEmbeddedImage("LotSpec.Revit.pavilion_32.png")
        DisableAnalyticalModels.ToolTip = "Disables the analytical model for all project objects to improve overall LotSpec performance."
        DisableAnalyticalModels.SetContextualHelp(LotSpecHELP)

        Dim SelectNotAssociated As PushButtonData = New PushButtonData("Select Not Associated", "Select <not associated>", executingAssemblyPathName, "LotSpec.Revit.Commands.SelectNotAssociated")
        SelectNotAssociated.Image = GetEmbeddedImage("LotSpec.Revit.select-all-16.png")
        SelectNotAssociated.LargeImage = GetEmbeddedImage("LotSpec.Revit.select-all-32.png")
        SelectNotAssociated.ToolTip = "Selects all Face Based families and Model Lines with a <non associated> workplane. This tool is useful in identifying project elements that will be restricted to movement along their sketch plane for Scope Box options. It is recommended to associate these elements to a selectable object."
        SelectNotAssociated.SetContextualHelp(LotSpecHELP)

        ' AddStackedItems places the three buttons vertically in one column, in the given order.
        ' SelectNotAssociated and LinkManager have no availability class and use the default.
        UtilityPanel.AddStackedItems(DisableAnalyticalModels, SetRefPlaneScopeBoxes, SelectNotAssociated)

        Dim FindandReplaceOptionRule As PushButtonData = New PushButtonData("Find and Replace Option Rule", "Find & Replace", executingAssemblyPathName, "LotSpec.Revit.Commands.FindAndReplaceOptionRule")
        FindandReplaceOptionRule.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        FindandReplaceOptionRule.Image = GetEmbeddedImage("LotSpec.Revit.find-and-replace_16.png")
        FindandReplaceOptionRule.LargeImage = GetEmbeddedImage("LotSpec.Revit.find-and-replace_32.png")
        FindandReplaceOptionRule.ToolTip = "Finds and replaces text within all project option rules."
        FindandReplaceOptionRule.SetContextualHelp(LotSpecHELP)

        Dim LinkManager As PushButtonData = New PushButtonData("Link Manager", "Link Manager", executingAssemblyPathName, "LotSpec.Revit.Commands.ManageLinks")
        LinkManager.Image = GetEmbeddedImage("LotSpec.Revit.link-16.png")
        LinkManager.LargeImage = GetEmbeddedImage("LotSpec.Revit.link-32.png")
        LinkManager.ToolTip = "Opens the Link Manager utility that provides useful tools for managing link visibility inside project views and for repathing any Revit or CAD links that may be missing or must be relocated."
        LinkManager.SetContextualHelp(LotSpecHELP)

        ' Second stack of the Utility panel, built from buttons defined above.
        UtilityPanel.AddStackedItems(SelectObjectsByScopeBox, FindandReplaceOptionRule, LinkManager)

        ' Option panel: scope box and object options are full-size buttons, the four property
        ' variants share one split button, and six further option tools form two stacks of three.
        Dim AddEditOptionSetPanel = ui.CreateRibbonPanel("LotSpec", "Option")

        Dim addEditScopeBoxOption As PushButtonData = New PushButtonData("Scope Box Option", "Scope" & vbCrLf & "Box", executingAssemblyPathName, "LotSpec.Revit.Commands.AddEditScopeBoxOption")
        addEditScopeBoxOption.AvailabilityClassName = "LotSpec.Revit.Commands.ScopeBoxOptionAvailability"
        addEditScopeBoxOption.Image = GetEmbeddedImage("LotSpec.Revit.Group Objects_16.png")
        addEditScopeBoxOption.LargeImage = GetEmbeddedImage("LotSpec.Revit.Group Objects_32.png")
        addEditScopeBoxOption.ToolTip = "Assigns scope box option conditions to selected scope box."
        addEditScopeBoxOption.SetContextualHelp(LotSpecHELP)
        AddEditOptionSetPanel.AddItem(addEditScopeBoxOption)

        Dim addEditPropertyOption As PushButtonData = New PushButtonData("Property Option", "Property", executingAssemblyPathName, "LotSpec.Revit.Commands.AddEditPropertyOption")
        addEditPropertyOption.AvailabilityClassName = "LotSpec.Revit.Commands.PropertyOptionAvailability"
        addEditPropertyOption.Image = GetEmbeddedImage("LotSpec.Revit.Edit Property_16.png")
        addEditPropertyOption.LargeImage = GetEmbeddedImage("LotSpec.Revit.Edit Property_32.png")
        addEditPropertyOption.ToolTip = "Assigns property option conditions to selected objects."
        addEditPropertyOption.SetContextualHelp(LotSpecHELP)

        Dim addEditActiveViewPropertyOption As PushButtonData = New PushButtonData("Active View Property Option", "Active View", executingAssemblyPathName, "LotSpec.Revit.Commands.AddEditActiveViewPropertyOption")
        addEditActiveViewPropertyOption.AvailabilityClassName = "LotSpec.Revit.Commands.PropertyOptionAvailability"
        addEditActiveViewPropertyOption.Image = GetEmbeddedImage("LotSpec.Revit.Edit Property_16.png")
        addEditActiveViewPropertyOption.LargeImage = GetEmbeddedImage("LotSpec.Revit.Edit Property_32.png")
        addEditActiveViewPropertyOption.ToolTip = "Assigns property option conditions to the active view."
        addEditActiveViewPropertyOption.SetContextualHelp(LotSpecHELP)

        Dim addEditProjectInfoPropertyOption As PushButtonData = New PushButtonData("Project Information Property Option", "Project Information", executingAssemblyPathName, "LotSpec.Revit.Commands.AddEditProjectInfoPropertyOption")
        addEditProjectInfoPropertyOption.AvailabilityClassName = "LotSpec.Revit.Commands.PropertyOptionAvailability"
        addEditProjectInfoPropertyOption.Image = GetEmbeddedImage("LotSpec.Revit.Edit Property_16.png")
        addEditProjectInfoPropertyOption.LargeImage = GetEmbeddedImage("LotSpec.Revit.Edit Property_32.png")
        addEditProjectInfoPropertyOption.ToolTip = "Assigns property option conditions to project information."
        addEditProjectInfoPropertyOption.SetContextualHelp(LotSpecHELP)

        Dim addEditBatchOption As PushButtonData = New PushButtonData("Batch Options", "Batch", executingAssemblyPathName, "LotSpec.Revit.Commands.BatchOptionBrowser")
        addEditBatchOption.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        addEditBatchOption.Image = GetEmbeddedImage("LotSpec.Revit.Edit Property_16.png")
        addEditBatchOption.LargeImage = GetEmbeddedImage("LotSpec.Revit.Edit Property_32.png")
        addEditBatchOption.ToolTip = "Opens the batch option browser dialog."
        addEditBatchOption.SetContextualHelp(LotSpecHELP)

        ' The split button holds the property, active view, project information and batch buttons
        ' in that order.
        Dim addEditPropertyOptionSplitButtonData As SplitButtonData = New SplitButtonData("Property Option", "Property")
        Dim addEditPropertyOptionsplitButton As SplitButton = CType(AddEditOptionSetPanel.AddItem(addEditPropertyOptionSplitButtonData), SplitButton)
        ' With synchronisation off, the face of the split button always stays the first item
        ' instead of switching to the last one used.
        addEditPropertyOptionsplitButton.IsSynchronizedWithCurrentItem = False
        addEditPropertyOptionsplitButton.SetContextualHelp(LotSpecHELP)
        addEditPropertyOptionsplitButton.AddPushButton(addEditPropertyOption)
        addEditPropertyOptionsplitButton.AddPushButton(addEditActiveViewPropertyOption)
        addEditPropertyOptionsplitButton.AddPushButton(addEditProjectInfoPropertyOption)
        addEditPropertyOptionsplitButton.AddPushButton(addEditBatchOption)

        Dim addEditObjectOption As PushButtonData = New PushButtonData("Object Option", "Object", executingAssemblyPathName, "LotSpec.Revit.Commands.AddEditObjectOption")
        addEditObjectOption.AvailabilityClassName = "LotSpec.Revit.Commands.ObjectOptionAvailability"
        addEditObjectOption.Image = GetEmbeddedImage("LotSpec.Revit.Puzzle_16.png")
        addEditObjectOption.LargeImage = GetEmbeddedImage("LotSpec.Revit.Puzzle_32.png")
        addEditObjectOption.ToolTip = "Assigns object option conditions to selected objects."
        addEditObjectOption.SetContextualHelp(LotSpecHELP)
        ' Added directly after the property split button, so in the panel it appears to the right
        ' of it.
        AddEditOptionSetPanel.AddItem(addEditObjectOption)

        Dim addEditExtOpeningAutoDimOption As PushButtonData = New PushButtonData("Exterior Opening Auto Dimension", "Ext. Opng. Auto Dim", executingAssemblyPathName, "LotSpec.Revit.Commands.AddEditExtOpeningAutoDim")
        addEditExtOpeningAutoDimOption.AvailabilityClassName = "LotSpec.Revit.Commands.ExtOpeningAutoDimAvailability"
        addEditExtOpeningAutoDimOption.Image = GetEmbeddedImage("LotSpec.Revit.windows-10-16.png")
        addEditExtOpeningAutoDimOption.LargeImage = GetEmbeddedImage("LotSpec.Revit.windows-10-32.png")
        addEditExtOpeningAutoDimOption.ToolTip = "Assigns exterior opening auto dimensions to selected openings."
        addEditExtOpeningAutoDimOption.SetContextualHelp(LotSpecHELP)

        Dim addEditTextOption As PushButtonData = New PushButtonData("Text Option", "Text", executingAssemblyPathName, "LotSpec.Revit.Commands.AddEditTextOption")
        addEditTextOption.AvailabilityClassName = "LotSpec.Revit.Commands.TextOptionAvailability"
        addEditTextOption.Image = GetEmbeddedImage("LotSpec.Revit.Generic Text_16.png")
        addEditTextOption.LargeImage = GetEmbeddedImage("LotSpec.Revit.Generic Text_32.png")
        addEditTextOption.ToolTip = "Assigns text option conditions to selected text notes."
        addEditTextOption.SetContextualHelp(LotSpecHELP)

        Dim addEditTransformOption As PushButtonData = New PushButtonData("Transform Option", "Transform", executingAssemblyPathName, "LotSpec.Revit.Commands.AddEditTransformOption")
        addEditTransformOption.AvailabilityClassName = "LotSpec.Revit.Commands.TransformOptionAvailability"
        addEditTransformOption.Image = GetEmbeddedImage("LotSpec.Revit.One Way Transition_16.png")
        addEditTransformOption.LargeImage = GetEmbeddedImage("LotSpec.Revit.One Way Transition_32.png")
        addEditTransformOption.ToolTip = "Assigns transform option conditions (move, rotate, mirror) to selected objects."
        addEditTransformOption.SetContextualHelp(LotSpecHELP)

        ' Stack order is text, transform, then exterior opening auto dimension, which differs from
        ' the order the buttons were defined in.
        AddEditOptionSetPanel.AddStackedItems(addEditTextOption, addEditTransformOption, addEditExtOpeningAutoDimOption)

        Dim globalParameterOptionBrowser As PushButtonData = New PushButtonData("Global Parameter Options", "Global Parameter", executingAssemblyPathName, "LotSpec.Revit.Commands.GlobalParameterOptions")
        globalParameterOptionBrowser.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        globalParameterOptionBrowser.Image = GetEmbeddedImage("LotSpec.Revit.hashtag-16.png")
        globalParameterOptionBrowser.LargeImage = GetEmbeddedImage("LotSpec.Revit.hashtag-32.png")
        globalParameterOptionBrowser.ToolTip = "Assigns global paramater option conditions to existing global parameters."
        globalParameterOptionBrowser.SetContextualHelp(LotSpecHELP)

        Dim worksetOptionBrowser As PushButtonData = New PushButtonData("Workset Options", "Workset", executingAssemblyPathName, "LotSpec.Revit.Commands.WorksetOptions")
        worksetOptionBrowser.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        worksetOptionBrowser.Image = GetEmbeddedImage("LotSpec.Revit.Edit Property_16.png")
        worksetOptionBrowser.LargeImage = GetEmbeddedImage("LotSpec.Revit.Edit Property_32.png")
        worksetOptionBrowser.ToolTip = "Assigns workset option conditions to existing worksets."
        worksetOptionBrowser.SetContextualHelp(LotSpecHELP)

        Dim optionBrowser As PushButtonData = New PushButtonData("Option Browser", "Option Browser", executingAssemblyPathName, "LotSpec.Revit.Commands.OptionBrowser")
        optionBrowser.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        optionBrowser.Image = GetEmbeddedImage("LotSpec.Revit.Browse_16.png")
        optionBrowser.LargeImage = GetEmbeddedImage("LotSpec.Revit.Browse_32.png")
        optionBrowser.ToolTip = "Opens the option browser dialog."
        optionBrowser.SetContextualHelp(LotSpecHELP)

        ' Last stack of the Option panel: workset, global parameter, then option browser.
        AddEditOptionSetPanel.AddStackedItems(worksetOptionBrowser, globalParameterOptionBrowser, optionBrowser)

        ' Label panel: all add and remove label commands are grouped into two split buttons, "Off"
        ' and "On".
        Dim OptionLabelsPanel = ui.CreateRibbonPanel("LotSpec", "Label")

        Dim deleteAllOptionLabels As PushButtonData = New PushButtonData("Delete All Option Labels", "Off", executingAssemblyPathName, "LotSpec.Revit.Commands.DeleteAllOptionLabels")
        deleteAllOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        deleteAllOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.Minus Math_16.png")
        deleteAllOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.Minus Math_32.png")
        deleteAllOptionLabels.ToolTip = "Delete all option labels."
        deleteAllOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim addAllOptionLabels As PushButtonData = New PushButtonData("Add All Option Labels", "On", executingAssemblyPathName, "LotSpec.Revit.Commands.AddAllOptionLabels")
        addAllOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        addAllOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.Plus Math_16.png")
        addAllOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.Plus Math_32.png")
        addAllOptionLabels.ToolTip = "Add all option labels."
        addAllOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim addObjectOptionLabels As PushButtonData = New PushButtonData("Add Object Option Labels", "Object", executingAssemblyPathName, "LotSpec.Revit.Commands.AddObjectOptionLabels")
        addObjectOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        addObjectOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.Puzzle Plus_16.png")
        addObjectOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.Puzzle Plus_32.png")
        addObjectOptionLabels.ToolTip = "Add object option labels."
        addObjectOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim deleteObjectOptionLabels As PushButtonData = New PushButtonData("Delete Object Option Labels", "Object", executingAssemblyPathName, "LotSpec.Revit.Commands.DeleteObjectOptionLabels")
        deleteObjectOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        deleteObjectOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.Puzzle Minus_16.png")
        deleteObjectOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.Puzzle Minus_32.png")
        deleteObjectOptionLabels.ToolTip = "Delete object option labels."
        deleteObjectOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim addPropertyOptionLabels As PushButtonData = New PushButtonData("Add Property Option Labels", "Property", executingAssemblyPathName, "LotSpec.Revit.Commands.AddPropertyOptionLabels")
        addPropertyOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        addPropertyOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.Edit Property Plus_16.png")
        addPropertyOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.Edit Property Plus_32.png")
        addPropertyOptionLabels.ToolTip = "Add property option labels."
        addPropertyOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim deletePropertyOptionLabels As PushButtonData = New PushButtonData("Delete Property Option Labels", "Property", executingAssemblyPathName, "LotSpec.Revit.Commands.DeletePropertyOptionLabels")
        deletePropertyOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        deletePropertyOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.Edit Property Minus_16.png")
        deletePropertyOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.Edit Property Minus_32.png")
        deletePropertyOptionLabels.ToolTip = "Delete property option labels."
        deletePropertyOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim addTextOptionLabels As PushButtonData = New PushButtonData("Add Text Option Labels", "Text", executingAssemblyPathName, "LotSpec.Revit.Commands.AddTextOptionLabels")
        addTextOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        addTextOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.Generic Text Plus_16.png")
        addTextOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.Generic Text Plus_32.png")
        addTextOptionLabels.ToolTip = "Add text option labels."
        addTextOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim deleteTextOptionLabels As PushButtonData = New PushButtonData("Delete Text Option Labels", "Text", executingAssemblyPathName, "LotSpec.Revit.Commands.DeleteTextOptionLabels")
        deleteTextOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        deleteTextOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.Generic Text Minus_16.png")
        deleteTextOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.Generic Text Minus_32.png")
        deleteTextOptionLabels.ToolTip = "Delete text option labels."
        deleteTextOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim addTransformOptionLabels As PushButtonData = New PushButtonData("Add Transform Option Labels", "Transform", executingAssemblyPathName, "LotSpec.Revit.Commands.AddTransformOptionLabels")
        addTransformOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        addTransformOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.One Way Transition Plus_16.png")
        addTransformOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.One Way Transition Plus_32.png")
        addTransformOptionLabels.ToolTip = "Add transform option labels."
        addTransformOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim deleteTransformOptionLabels As PushButtonData = New PushButtonData("Delete Transform Option Labels", "Transform", executingAssemblyPathName, "LotSpec.Revit.Commands.DeleteTransformOptionLabels")
        deleteTransformOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        deleteTransformOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.One Way Transition Minus_16.png")
        deleteTransformOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.One Way Transition Minus_32.png")
        deleteTransformOptionLabels.ToolTip = "Delete transform option labels."
        deleteTransformOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim addScopeBoxOptionLabels As PushButtonData = New PushButtonData("Add Scope Box Option Labels", "Scope Box", executingAssemblyPathName, "LotSpec.Revit.Commands.AddScopeBoxOptionLabels")
        ' Scope box label buttons use a separate availability class from the other label buttons.
        addScopeBoxOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.DisplaceOptionLabelsAvailability"
        addScopeBoxOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.Group Objects Plus_16.png")
        addScopeBoxOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.Group Objects Plus_32.png")
        addScopeBoxOptionLabels.ToolTip = "Add scope box option labels."
        addScopeBoxOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim deleteScopeBoxOptionLabels As PushButtonData = New PushButtonData("Delete Scope Box Option Labels", "Scope Box", executingAssemblyPathName, "LotSpec.Revit.Commands.DeleteScopeBoxOptionLabels")
        deleteScopeBoxOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.DisplaceOptionLabelsAvailability"
        deleteScopeBoxOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.Group Objects Minus_16.png")
        deleteScopeBoxOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.Group Objects Minus_32.png")
        deleteScopeBoxOptionLabels.ToolTip = "Delete scope box option labels."
        deleteScopeBoxOptionLabels.SetContextualHelp(LotSpecHELP)

        Dim addExtOpeningAutoDimLabels As PushButtonData = New PushButtonData("Add Exterior Opening Auto Dim Labels", "Auto Dim", executingAssemblyPathName, "LotSpec.Revit.Commands.AddExtOpeningAutoDimLabels")
        addExtOpeningAutoDimLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        addExtOpeningAutoDimLabels.Image = GetEmbeddedImage("LotSpec.Revit.open-window-plus-16.png")
        addExtOpeningAutoDimLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.open-window-plus-32.png")
        addExtOpeningAutoDimLabels.ToolTip = "Add exterior opening auto dimension labels."
        addExtOpeningAutoDimLabels.SetContextualHelp(LotSpecHELP)

        Dim deleteExtOpeningAutoDimLabels As PushButtonData = New PushButtonData("Delete Exterior Opening Auto Dim Labels", "Auto Dim", executingAssemblyPathName, "LotSpec.Revit.Commands.DeleteExtOpeningAutoDimLabels")
        deleteExtOpeningAutoDimLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        deleteExtOpeningAutoDimLabels.Image = GetEmbeddedImage("LotSpec.Revit.open-window-minus-16.png")
        deleteExtOpeningAutoDimLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.open-window-minus-32.png")
        deleteExtOpeningAutoDimLabels.ToolTip = "Delete exterior opening auto dimension labels."
        deleteExtOpeningAutoDimLabels.SetContextualHelp(LotSpecHELP)

        ' The error label button is added only to the "On" split button; it has no matching delete
        ' entry.
        Dim addErrorOptionLabels As PushButtonData = New PushButtonData("Add Error Option Labels", "Errors", executingAssemblyPathName, "LotSpec.Revit.Commands.AddErrorOptionLabels")
        addErrorOptionLabels.AvailabilityClassName = "LotSpec.Revit.Commands.InPlaceOptionLabelsAvailability"
        addErrorOptionLabels.Image = GetEmbeddedImage("LotSpec.Revit.error-plus-16.png")
        addErrorOptionLabels.LargeImage = GetEmbeddedImage("LotSpec.Revit.error-plus-32.png")
        addErrorOptionLabels.ToolTip = "Add error option labels."
        addErrorOptionLabels.SetContextualHelp(LotSpecHELP)

        ' The "Off" split button lists delete-all first, so with synchronisation off its face is
        ' always delete-all.
        Dim deleteOptionLabelsSplitButtonData As SplitButtonData = New SplitButtonData("Delete Option Labels", "Off")
        Dim deleteOptionLabelsSplitButton As SplitButton = CType(OptionLabelsPanel.AddItem(deleteOptionLabelsSplitButtonData), SplitButton)
        deleteOptionLabelsSplitButton.IsSynchronizedWithCurrentItem = False
        deleteOptionLabelsSplitButton.SetContextualHelp(LotSpecHELP)
        deleteOptionLabelsSplitButton.AddPushButton(deleteAllOptionLabels)
        deleteOptionLabelsSplitButton.AddPushButton(deleteObjectOptionLabels)
        deleteOptionLabelsSplitButton.AddPushButton(deletePropertyOptionLabels)
        deleteOptionLabelsSplitButton.AddPushButton(deleteTextOptionLabels)
        deleteOptionLabelsSplitButton.AddPushButton(deleteTransformOptionLabels)
        deleteOptionLabelsSplitButton.AddPushButton(deleteScopeBoxOptionLabels)
        deleteOptionLabelsSplitButton.AddPushButton(deleteExtOpeningAutoDimLabels)

        ' The "On" split button likewise always shows add-all on its face.
        Dim addOptionLabelsSplitButtonData As SplitButtonData = New SplitButtonData("Add Option Labels", "On")
        Dim addOptionLabelsSplitButton As SplitButton = CType(OptionLabelsPanel.AddItem(addOptionLabelsSplitButtonData), SplitButton)
        addOptionLabelsSplitButton.IsSynchronizedWithCurrentItem = False
        addOptionLabelsSplitButton.SetContextualHelp(LotSpecHELP)
        addOptionLabelsSplitButton.AddPushButton(addAllOptionLabels)
        addOptionLabelsSplitButton.AddPushButton(addObjectOptionLabels)
        addOptionLabelsSplitButton.AddPushButton(addPropertyOptionLabels)
        addOptionLabelsSplitButton.AddPushButton(addTextOptionLabels)
        addOptionLabelsSplitButton.AddPushButton(addTransformOptionLabels)
        addOptionLabelsSplitButton.AddPushButton(addScopeBoxOptionLabels)
        addOptionLabelsSplitButton.AddPushButton(addExtOpeningAutoDimLabels)
        addOptionLabelsSplitButton.AddPushButton(addErrorOptionLabels)

        ' Solve panel: Preview and Project split buttons, the Option Sets button, then a slide-out
        ' with the supporting tools.
        Dim solvePanel = ui.CreateRibbonPanel("LotSpec", "Solve")

        Dim solvePreview As PushButtonData = New PushButtonData("Solve Preview", "Preview", executingAssemblyPathName, "LotSpec.Revit.Commands.SolvePreview")
        solvePreview.AvailabilityClassName = "LotSpec.Revit.Commands.SolvePreviewAvailability"
        solvePreview.Image = GetEmbeddedImage("LotSpec.Revit.play-16.png")
        solvePreview.LargeImage = GetEmbeddedImage("LotSpec.Revit.play-32.png")
        solvePreview.ToolTip = "Solves active project for selected options and displays the cached results in a preview dialog. This is the preferred method for test solves. This feature is disabled in a workshare environment."
        solvePreview.SetContextualHelp(LotSpecHELP)

        Dim solvePartial As PushButtonData = New PushButtonData("Solve Partial", "Partial", executingAssemblyPathName, "LotSpec.Revit.Commands.SolvePartial")
        solvePartial.AvailabilityClassName = "LotSpec.Revit.Commands.SolvePreviewAvailability"
        solvePartial.Image = GetEmbeddedImage("LotSpec.Revit.play-16.png")
        solvePartial.LargeImage = GetEmbeddedImage("LotSpec.Revit.play-32.png")
        solvePartial.ToolTip = "Solves active project for selected options but limits the results to selected scope boxes for testing targeted areas. Only scope box option types are solved for in this mode. This feature is disabled in a workshare environment."
        solvePartial.SetContextualHelp(LotSpecHELP)

        ' Preview and Partial share one split button and one availability class; Preview stays on
        ' the face.
        Dim solvePreviewSplitButtonData As SplitButtonData = New SplitButtonData("Preview", "Preview")
        Dim solvePreviewSplitButton As SplitButton = CType(solvePanel.AddItem(solvePreviewSplitButtonData), SplitButton)
        solvePreviewSplitButton.IsSynchronizedWithCurrentItem = False
        solvePreviewSplitButton.SetContextualHelp(LotSpecHELP)
        solvePreviewSplitButton.AddPushButton(solvePreview)
        solvePreviewSplitButton.AddPushButton(solvePartial)

        Dim solveProject As PushButtonData = New PushButtonData("Solve Active Project", "Project", executingAssemblyPathName, "LotSpec.Revit.Commands.SolveProject")
        solveProject.AvailabilityClassName = "LotSpec.Revit.Commands.SolveProjectAvailability"
        solveProject.Image = GetEmbeddedImage("LotSpec.Revit.Home_16.png")
        solveProject.LargeImage = GetEmbeddedImage("LotSpec.Revit.Home_32.png")
        solveProject.ToolTip = "Solves active project for selected options to create a new lot specific project."
        solveProject.SetContextualHelp(LotSpecHELP)

        Dim solveMultipleProject As PushButtonData = New PushButtonData("Solve Multiple Projects", "Multi-Project", executingAssemblyPathName, "LotSpec.Revit.Commands.SolveMultipleProjects")
        solveMultipleProject.AvailabilityClassName = "LotSpec.Revit.Commands.SolveProjectAvailability"
        solveMultipleProject.Image = GetEmbeddedImage("LotSpec.Revit.Home_16.png")
        solveMultipleProject.LargeImage = GetEmbeddedImage("LotSpec.Revit.Home_32.png")
        solveMultipleProject.ToolTip = "Solves multiple project files for selected options to create a new lot specific project."
        solveMultipleProject.SetContextualHelp(LotSpecHELP)

        ' The Project split button groups the single-project and multi-project solves, which share
        ' an availability class with option set solving and solve history.
        Dim solveProjectSplitButtonData As SplitButtonData = New SplitButtonData("Project", "Project")
        Dim solveProjectSplitButton As SplitButton = CType(solvePanel.AddItem(solveProjectSplitButtonData), SplitButton)
        solveProjectSplitButton.IsSynchronizedWithCurrentItem = False
        solveProjectSplitButton.SetContextualHelp(LotSpecHELP)
        solveProjectSplitButton.AddPushButton(solveProject)
        solveProjectSplitButton.AddPushButton(solveMultipleProject)

        Dim solveOptionSetProject As PushButtonData = New PushButtonData("Solve Option Sets", "Option Sets", executingAssemblyPathName, "LotSpec.Revit.Commands.SolveOptionSets")
        solveOptionSetProject.AvailabilityClassName = "LotSpec.Revit.Commands.SolveProjectAvailability"
        solveOptionSetProject.Image = GetEmbeddedImage("LotSpec.Revit.Library_16.png")
        solveOptionSetProject.LargeImage = GetEmbeddedImage("LotSpec.Revit.Library_32.png")
        solveOptionSetProject.ToolTip = "Solves project(s) for selected option sets to create new option set projects."
        solveOptionSetProject.SetContextualHelp(LotSpecHELP)

        Dim SolveBuilding As PushButtonData = New PushButtonData("Solve Building", "Building", executingAssemblyPathName, "LotSpec.Revit.Commands.SolveBuilding")
        SolveBuilding.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        SolveBuilding.Image = GetEmbeddedImage("LotSpec.Revit.building-16.png")
        SolveBuilding.LargeImage = GetEmbeddedImage("LotSpec.Revit.building-32.png")
        SolveBuilding.ToolTip = "Solve Building"
        SolveBuilding.SetContextualHelp(LotSpecHELP)

        Dim reloadProjectFileLinks As PushButtonData = New PushButtonData("Reload Project File Links", "Reload Project File Links", executingAssemblyPathName, "LotSpec.Revit.Commands.ReloadProjectFileLinks")
        reloadProjectFileLinks.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        reloadProjectFileLinks.Image = GetEmbeddedImage("LotSpec.Revit.refresh-16.png")
        reloadProjectFileLinks.LargeImage = GetEmbeddedImage("LotSpec.Revit.refresh-32.png")
        reloadProjectFileLinks.ToolTip = "Reload Project File Links."
        reloadProjectFileLinks.SetContextualHelp(LotSpecHELP)

        Dim solveHistoryButton As PushButtonData = New PushButtonData("Solve History", "View Solve History", executingAssemblyPathName, "LotSpec.Revit.Commands.SolveHistory")
        solveHistoryButton.AvailabilityClassName = "LotSpec.Revit.Commands.SolveProjectAvailability"
        solveHistoryButton.Image = GetEmbeddedImage("LotSpec.Revit.time-machine-16.png")
        solveHistoryButton.LargeImage = GetEmbeddedImage("LotSpec.Revit.time-machine-32.png")
        solveHistoryButton.ToolTip = "Opens the solve history browser and can be useful for troubleshooting solves with errors."
        solveHistoryButton.SetContextualHelp(LotSpecHELP)

        Dim serverMonitorButton As PushButtonData = New PushButtonData("Remote Server Monitor", "Remote Server Monitor", executingAssemblyPathName, "LotSpec.Revit.Commands.ServerMonitor")
        serverMonitorButton.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        serverMonitorButton.Image = GetEmbeddedImage("LotSpec.Revit.heart-monitor-16.png")
        serverMonitorButton.LargeImage = GetEmbeddedImage("LotSpec.Revit.heart-monitor-32.png")
        serverMonitorButton.ToolTip = "Opens the Remote Server Monitor to view progress of jobs."
        serverMonitorButton.SetContextualHelp(LotSpecHELP)

        ' Option Sets is the last full-size item shown in the panel itself.
        solvePanel.AddItem(solveOptionSetProject)

        ' Items added after AddSlideOut go into the panel's expandable slide-out area rather than
        ' the visible row.
        solvePanel.AddSlideOut()

        ' Reload links, solve history and the remote server monitor therefore appear only when the
        ' Solve panel is expanded.
        solvePanel.AddStackedItems(reloadProjectFileLinks, solveHistoryButton, serverMonitorButton)

        ' Master set panel: five buttons in two stacks, three then two.
        Dim MasterSetPanel = ui.CreateRibbonPanel("LotSpec", "Master Set Tools")

        Dim editMasterSetSettings As PushButtonData = New PushButtonData("Master Set Settings", "Master Set Settings", executingAssemblyPathName, "LotSpec.Revit.Commands.EditMasterSetSettings")
        editMasterSetSettings.AvailabilityClassName = "LotSpec.Revit.Commands.SettingsAvailability"
        editMasterSetSettings.Image = GetEmbeddedImage("LotSpec.Revit.Settings_16.png")
        editMasterSetSettings.LargeImage = GetEmbeddedImage("LotSpec.Revit.Settings_32.png")
        editMasterSetSettings.ToolTip = "Opens the master set settings dialog."
        editMasterSetSettings.SetContextualHelp(LotSpecHELP)

        Dim CADlinkViewsDialog As PushButtonData = New PushButtonData("CAD Link Views", "CAD Link Views", executingAssemblyPathName, "LotSpec.Revit.Commands.InsertSolvedDWGLinks")
        CADlinkViewsDialog.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        CADlinkViewsDialog.Image = GetEmbeddedImage("LotSpec.Revit.floor-plan-16.png")
        CADlinkViewsDialog.LargeImage = GetEmbeddedImage("LotSpec.Revit.floor-plan-32.png")
        CADlinkViewsDialog.ToolTip = "Opens the CAD link views dialog."
        CADlinkViewsDialog.SetContextualHelp(LotSpecHELP)

        Dim RevitlinkViewsDialog As PushButtonData = New PushButtonData("Revit Link Views", "Revit Link Views", executingAssemblyPathName, "LotSpec.Revit.Commands.CreateSolvedRevitLinkViews")
        RevitlinkViewsDialog.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        RevitlinkViewsDialog.Image = GetEmbeddedImage("LotSpec.Revit.floor-plan-16.png")
        RevitlinkViewsDialog.LargeImage = GetEmbeddedImage("LotSpec.Revit.floor-plan-32.png")
        RevitlinkViewsDialog.ToolTip = "Opens the revit link views dialog."
        RevitlinkViewsDialog.SetContextualHelp(LotSpecHELP)

        Dim QuickSheetsDialog As PushButtonData = New PushButtonData("Quick Sheets", "Quick Sheets", executingAssemblyPathName, "LotSpec.Revit.Commands.QuickSheets")
        QuickSheetsDialog.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        QuickSheetsDialog.Image = GetEmbeddedImage("LotSpec.Revit.quick-mode-on-16.png")
        QuickSheetsDialog.LargeImage = GetEmbeddedImage("LotSpec.Revit.quick-mode-on-32.png")
        QuickSheetsDialog.ToolTip = "Opens the quick sheets dialog."
        QuickSheetsDialog.SetContextualHelp(LotSpecHELP)

        Dim PurgeMasterSetDialog As PushButtonData = New PushButtonData("Purge Unused", "Purge Unused", executingAssemblyPathName, "LotSpec.Revit.Commands.PurgeMasterSet")
        PurgeMasterSetDialog.AvailabilityClassName = "LotSpec.Revit.Commands.LotSpecAvailability"
        PurgeMasterSetDialog.Image = GetEmbeddedImage("LotSpec.Revit.broom-16.png")
        PurgeMasterSetDialog.LargeImage = GetEmbeddedImage("LotSpec.Revit.broom-32.png")
        PurgeMasterSetDialog.ToolTip = "Opens the purge unused dialog. Purges unused option set views and files."
        PurgeMasterSetDialog.SetContextualHelp(LotSpecHELP)

        MasterSetPanel.AddStackedItems(editMasterSetSettings, QuickSheetsDialog, PurgeMasterSetDialog)
        ' The second stack holds only the two link view buttons, so it is shorter than the first.
        MasterSetPanel.AddStackedItems(CADlinkViewsDialog, RevitlinkViewsDialog)


        ' Beta builds get a panel whose button shows the DLL file version. Release builds instead
        ' check for a newer release, and only they get the optional New Version panel.
        If My.Settings.IsBeta = True Then

            Dim executingAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
            Dim fileversion As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(executingAssembly.Location)

            Dim BetaPanel = ui.CreateRibbonPanel("LotSpec", "Beta")

            ' The visible label is the file version itself, so testers can see which build is
            ' loaded without opening a dialog.
            Dim BetaButton As PushButtonData = New PushButtonData("Beta", fileversion.FileVersion, executingAssemblyPathName, "LotSpec.Revit.Commands.Beta")
            BetaButton.LargeImage = GetEmbeddedImage("LotSpec.Revit.beta-32.png")
            BetaButton.Image = GetEmbeddedImage("LotSpec.Revit.beta-16.png")
            BetaButton.ToolTip = "You are using LotSpec Beta Version: " & fileversion.FileVersion
            BetaButton.SetContextualHelp(LotSpecHELP)

            BetaPanel.AddItem(BetaButton)

        Else

            ' The whole version check is wrapped so that any failure is ignored and startup still
            ' succeeds: a parse error, an unexpected response or a licensing call that throws. In
            ' that case no New Version panel is added.
            Try

                Dim currentVersionNumber As String = ""

                currentVersionNumber = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

                ' The assembly version has four parts, major.minor.rev.build. Cutting at the last
                ' dot keeps major.minor.rev, so the build number plays no part in the comparison.
                currentVersionNumber = currentVersionNumber.Substring(0, currentVersionNumber.LastIndexOf("."))

                Dim lvo As QlmLicenseLib.QlmLicense = lv.QlmLicenseObject

                Dim msg As String = ""
                Dim downloadURL As String = ""
                Dim latestVersion As String = ""
                Dim latestVersionInfo As String = ""

                ' GetLatestVersion returns the latest version text for this product and its major
                ' and minor version; msg, downloadURL and latestVersionInfo are filled as output
                ' arguments and not used further here.
                latestVersion = lvo.GetLatestVersion(String.Empty, lvo.ProductID, lvo.MajorVersion, lvo.MinorVersion, msg, downloadURL, latestVersionInfo)

                Dim currentVersionNumberArray() As String = currentVersionNumber.Split("."c)

                ' The returned text may list several versions separated by "/". Each one is
                ' trimmed and checked in order, and only entries with the same major version as
                ' the running build count.
                Dim latestVersionStringArray() As String = latestVersion.Split("/"c)

                For Each v As String In latestVersionStringArray

                    v = v.Trim

                    Dim latestVersionNumberArray() As String = v.Split("."c)

                    ' Each part is converted with CInt. A version with fewer than three parts
                    ' raises an index error, and a non-numeric part raises a conversion error;
                    ' both fall through to the outer Catch.
                    Dim currentMajor As Integer = CInt(currentVersionNumberArray(0))
                    Dim currentMinor As Integer = CInt(currentVersionNumberArray(1))
                    Dim currentRev As Integer = CInt(currentVersionNumberArray(2))

                    Dim latestMajor As Integer = CInt(latestVersionNumberArray(0))
                    Dim latestMinor As Integer = CInt(latestVersionNumberArray(1))
                    Dim latestRev As Integer = CInt(latestVersionNumberArray(2))

                    ' Entries for a different major version are skipped, so a newer major release
                    ' never triggers the button.
                    If currentMajor = latestMajor Then

                        ' Newer means a higher minor, or the same minor with a higher rev. For
                        ' example, current minor 3 rev 5 against a latest entry of minor 3 rev 6
                        ' shows the button; minor 3 rev 5 against minor 3 rev 5 does not.
                        If (latestMinor > currentMinor) _
                            OrElse (latestMinor = currentMinor AndAlso latestRev > currentRev) Then

                            Dim LatestVersionPanel = ui.CreateRibbonPanel("LotSpec", "New Version")

                            ' The internal button name uses the whole latestVersion string, while
                            ' the label uses only the matching entry v.
                            Dim LatestVersionButton As PushButtonData = New PushButtonData(latestVersion & " Available", v & " Available", executingAssemblyPathName, "LotSpec.Revit.Commands.GetLatestVersion")
                            LatestVersionButton.LargeImage = GetEmbeddedImage("LotSpec.Revit.new-32.png")
                            LatestVersionButton.Image = GetEmbeddedImage("LotSpec.Revit.new-16.png")
                            LatestVersionButton.ToolTip = "New version available. Please refer to release notes in the About dialog for more information."
                            LatestVersionButton.SetContextualHelp(LotSpecHELP)

                            LatestVersionPanel.AddItem(LatestVersionButton)


                        End If

                        ' The loop stops at the first entry with the same major version, whether
                        ' or not it was newer, so later same-major entries in the list are never
                        ' examined.
                        Exit For

                    End If

                Next

            Catch ex As Exception

            End Try

        End If

        Return Result.Succeeded

    End Function

    ''' <summary>
    ''' Closes the scope box window if it is still on screen, then deactivates the license when it
    ''' is a floating one. Always returns Succeeded.
    ''' </summary>
    Public Function OnShutdown(ByVal uiControlledApp As UIControlledApplication) As Result Implements IExternalApplication.OnShutdown

        ' Only the scope box window is closed here; other modeless windows referenced by the
        ' fields are not touched.
        If Not EditScopeBoxOpt Is Nothing Then
            If EditScopeBoxOpt.IsVisible = True Then EditScopeBoxOpt.Close()
        End If

        ' lv was created in OnStartup. IsFloating decides whether Deactivate is called, so
        ' node-locked licenses stay activated between sessions.
        If LotSpec.Common.QLM.LicenseTools.IsFloating(lv) Then

            LotSpec.Common.QLM.LicenseTools.Deactivate(lv)

        End If


        Return Result.Succeeded

    End Function

    ''' <summary>
    ''' Opens the solve history browser as a modeless window parented to Revit's main window.
    ''' </summary>
    Public Sub ShowSolveHistory(ByVal uiapp As UIApplication)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        Dim solveHistory As New Views.SolveHistory()
        Dim handler As New SolveHistoryHandler
        ' The window cannot call the Revit API from its own events. It raises evt, and Revit later
        ' runs handler when API calls are allowed.
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        solveHistory.m_Handler = handler
        solveHistory.m_ExEvent = evt

        ' RefreshAll is called before Show, so the list is populated when the window first
        ' appears.
        solveHistory.RefreshAll()

        ' Setting the WPF window's owner to Revit's main window keeps it above Revit and ties it
        ' to Revit's minimise and close.
        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(solveHistory)
        Hwnd.Owner = uiapp.MainWindowHandle

        solveHistory.Show()

    End Sub

    ''' <summary>
    ''' Same creation, handler pairing and owner setup as the solve history window, applied to
    ''' Dynomite; unlike that window it shows without a RefreshAll.
    ''' </summary>
    Public Sub ShowDynomite(ByVal uiapp As UIApplication)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        Dim dynomite As New Views.Dynomite()
        Dim handler As New DynomiteHandler
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        dynomite.m_Handler = handler
        dynomite.m_ExEvent = evt

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(dynomite)
        Hwnd.Owner = uiapp.MainWindowHandle

        dynomite.Show()

    End Sub

    ''' <summary>
    ''' Builds the option browser for the active document. The browser gets the document's option
    ''' XML and a name-sorted copy of every category in the document settings.
    ''' </summary>
    Public Sub ShowOptionBrowser(ByVal uiapp As UIApplication)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        ' lspecFile comes from the active document, so the browser works on that document's option
        ' data.
        Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(doc)

        Dim optionBrowser As New Views.OptionBrowser
        optionBrowser.lspecFile = lspecFile
        optionBrowser.Categories = New ObjectModel.ObservableCollection(Of Models.CategoryModel)

        ' Categories are enumerated as plain objects and cast back to Category, then sorted by
        ' Name. The browser therefore lists them alphabetically rather than in Revit's own order.
        For Each tmpCat As Category In doc.Settings.Categories.Cast(Of Object) _
                                                            .Select(Function(objCat As Object) CType(objCat, Category)) _
                                                            .OrderBy(Function(cat) cat.Name)

            optionBrowser.Categories.Add(New Models.CategoryModel(tmpCat, True))

        Next

        ' The handler and event are set up after the categories are filled, and RefreshAll runs
        ' last, once the window has everything it reads.
        Dim handler As New OptionBrowserHandler
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        optionBrowser.m_Handler = handler
        optionBrowser.m_ExEvent = evt

        optionBrowser.RefreshAll()

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(optionBrowser)
        Hwnd.Owner = uiapp.MainWindowHandle

        optionBrowser.Show()

    End Sub

    ''' <summary>
    ''' Same pattern as ShowOptionBrowser for the batch browser, but without building a category
    ''' list.
    ''' </summary>
    Public Sub ShowBatchOptionBrowser(ByVal uiapp As UIApplication)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(doc)

        Dim optionBrowser As New Views.BatchOptionBrowser
        optionBrowser.lspecFile = lspecFile

        Dim handler As New BatchOptionBrowserHandler
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        optionBrowser.m_Handler = handler
        optionBrowser.m_ExEvent = evt

        optionBrowser.RefreshAll()

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(optionBrowser)
        Hwnd.Owner = uiapp.MainWindowHandle

        optionBrowser.Show()

    End Sub

    ''' <summary>
    ''' Shows the selection window for object options. Opts is copied into a new observable
    ''' collection that the window binds to, and ElemCount is the number of selected elements.
    ''' </summary>
    Public Sub ShowSelObjectOptDialog(ByVal uiapp As UIApplication, ByVal Opts As List(Of Models.ObjectOpt), ByVal ElemCount As Integer)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        ' The window is tied to the view active right now; ViewActivated does not toggle this
        ' window, but the view is still passed in.
        SelObjectOpt = New Views.SelObjectOpt(doc.ActiveView)
        SelObjectOpt.Opts = New ObjectModel.ObservableCollection(Of Models.ObjectOpt)(Opts)
        SelObjectOpt.SelElemCount = ElemCount


        Dim handler As New SelObjectOptHandler()
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        SelObjectOpt.m_Handler = handler
        SelObjectOpt.m_ExEvent = evt

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(SelObjectOpt)
        Hwnd.Owner = uiapp.MainWindowHandle

        SelObjectOpt.Show()

    End Sub

    ''' <summary>
    ''' Opens the object option editor for EditOpt. OriginalOpt is read separately through
    ''' SolveTools from EditOpt.Elem, so the window has both the working option and the one
    ''' currently on the element.
    ''' </summary>
    Public Sub ShowEditObjectOptDialog(ByVal uiapp As UIApplication, ByVal EditOpt As Models.ObjectOpt)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document


        EditObjectOpt = New Views.EditObjectOpt(doc.ActiveView)
        EditObjectOpt.EditOpt = EditOpt

        ' The original is looked up from the single element in EditOpt.Elem, while the count
        ' reflects all of EditOpt.Elems.
        EditObjectOpt.OriginalOpt = SolveTools.GetObjectOption(EditOpt.Elem)
        EditObjectOpt.SelElemCount = EditOpt.Elems.Count

        Dim handler As New EditObjectOptHandler()
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        EditObjectOpt.m_Handler = handler
        EditObjectOpt.m_ExEvent = evt
        ' The option XML path is set after the handler pairing; the window must not need it before
        ' Show is called.
        EditObjectOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(EditObjectOpt)
        Hwnd.Owner = uiapp.MainWindowHandle

        EditObjectOpt.Show()

    End Sub

    ''' <summary>
    ''' Shows the transform option selection window for the active view. ViewActivated disables this
    ''' window whenever another view becomes active.
    ''' </summary>
    Public Sub ShowSelTransOptDialog(ByVal uiapp As UIApplication, ByVal Opts As List(Of Models.TransformOpt), ByVal ElemCount As Integer)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        SelTransformOpt = New Views.SelTransformOpt(doc.ActiveView)

        SelTransformOpt.Opts = New ObjectModel.ObservableCollection(Of Models.TransformOpt)(Opts)
        SelTransformOpt.SelElemCount = ElemCount

        Dim handler As New SelTransOptHandler()
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        SelTransformOpt.m_Handler = handler
        SelTransformOpt.m_ExEvent = evt

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(SelTransformOpt)
        Hwnd.Owner = uiapp.MainWindowHandle

        SelTransformOpt.Show()

    End Sub

    ''' <summary>
    ''' Opens the transform option editor. Unlike the selection windows, the handler and event are
    ''' stored on the EditOpt model rather than on the window.
    ''' </summary>
    Public Sub ShowEditTransOptDialog(ByVal uiapp As UIApplication, ByVal EditOpt As Models.TransformOpt)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        EditTransformOpt = New Views.EditTransformOpt(doc.ActiveView)
        EditTransformOpt.EditOpt = EditOpt
        ' OriginalOpt is fetched by a separate SolveTools call for EditOpt.Elem, not derived from
        ' EditOpt.
        EditTransformOpt.OriginalOpt = SolveTools.GetTransformOption(doc, EditOpt.Elem)
        ' Conditions(0) requires EditOpt to carry at least one condition; an empty list raises an
        ' index error before the window is shown.
        EditTransformOpt.SelCond = EditOpt.Conditions(0)
        EditTransformOpt.SelElemCount = EditOpt.Elems.Count

        Dim handler As New EditTransOptHandler()
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        EditTransformOpt.EditOpt.m_Handler = handler
        EditTransformOpt.EditOpt.m_ExEvent = evt
        EditTransformOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(EditTransformOpt)
        Hwnd.Owner = uiapp.MainWindowHandle

        EditTransformOpt.Show()

    End Sub

    ''' <summary>
    ''' Shows the exterior opening auto dimension selection window. Its constructor takes no view,
    ''' unlike the other selection windows.
    ''' </summary>
    Public Sub ShowSelExtOpeningAutoDimDialog(ByVal uiapp As UIApplication, ByVal Opts As List(Of Models.ExtOpeningAutoDim), ByVal ElemCount As Integer)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        SelExtOpeningAutoDim = New Views.SelExtOpeningAutoDim

        SelExtOpeningAutoDim.Opts = New ObjectModel.ObservableCollection(Of Models.ExtOpeningAutoDim)(Opts)
        SelExtOpeningAutoDim.SelElemCount = ElemCount

        Dim handler As New SelExtOpeningAutoDimHandler()
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        SelExtOpeningAutoDim.m_Handler = handler
        SelExtOpeningAutoDim.m_ExEvent = evt

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(SelExtOpeningAutoDim)
        Hwnd.Owner = uiapp.MainWindowHandle

        SelExtOpeningAutoDim.Show()

    End Sub

    ''' <summary>
    ''' Opens the exterior opening auto dimension editor. Both the working option and the original
    ''' read from the element are prepared against the document before the window sees them.
    ''' </summary>
    Public Sub ShowEditExtOpeningAutoDimDialog(ByVal uiapp As UIApplication, ByVal EditOpt As Models.ExtOpeningAutoDim)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        ' PrepareForEdit runs before the option is handed to the window, so the window receives it
        ' already prepared for this document.
        EditOpt.PrepareForEdit(doc)

        EditExtOpeningAutoDim = New Views.EditExtOpeningAutoDim()
        EditExtOpeningAutoDim.EditOpt = EditOpt
        EditExtOpeningAutoDim.OriginalOpt = SolveTools.GetExtOpeningAutoDim(doc, EditOpt.Elem)
        ' The original read from the element is prepared in the same way, so the two options are
        ' in the same state for the window.
        EditExtOpeningAutoDim.OriginalOpt.PrepareForEdit(doc)
        ' As in the other editors, at least one condition must exist or indexing Conditions(0)
        ' fails.
        EditExtOpeningAutoDim.SelCond = EditOpt.Conditions(0)
        EditExtOpeningAutoDim.SelElemCount = EditOpt.Elems.Count

        Dim handler As New EditExtOpeningAutoDimHandler()
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        EditExtOpeningAutoDim.EditOpt.m_Handler = handler
        EditExtOpeningAutoDim.EditOpt.m_ExEvent = evt
        EditExtOpeningAutoDim.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(EditExtOpeningAutoDim)
        Hwnd.Owner = uiapp.MainWindowHandle

        EditExtOpeningAutoDim.Show()

    End Sub

    ''' <summary>
    ''' Shows the property option selection window bound to the active view; ViewActivated does not
    ''' toggle this one.
    ''' </summary>
    Public Sub ShowSelPropertyOptDialog(ByVal uiapp As UIApplication, ByVal Opts As List(Of Models.PropertyOpt), ByVal ElemCount As Integer)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        SelPropertyOpt = New Views.SelPropertyOpt(doc.ActiveView)

        SelPropertyOpt.Opts = New ObjectModel.ObservableCollection(Of Models.PropertyOpt)(Opts)
        SelPropertyOpt.SelElemCount = ElemCount

        Dim handler As New SelPropertyOptHandler()
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        SelPropertyOpt.m_Handler = handler
        SelPropertyOpt.m_ExEvent = evt

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(SelPropertyOpt)
        Hwnd.Owner = uiapp.MainWindowHandle

        SelPropertyOpt.Show()

    End Sub

    ''' <summary>
    ''' Opens the property option editor, or only shows a message when the selected elements expose
    ''' no properties.
    ''' </summary>
    Public Sub ShowEditPropertyOptDialog(ByVal uiapp As UIApplication, ByVal EditOpt As Models.PropertyOpt)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        ' Properties is filled by PrepareForEdit, so the count check below must come after this
        ' call.
        EditOpt.PrepareForEdit(doc)

        ' With zero properties no window is created and the EditPropertyOpt field keeps whatever
        ' window it held before.
        If EditOpt.Properties.Count < 1 Then

            System.Windows.MessageBox.Show("Selected Object(s) have no Properties.", "No Properties", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)

        Else

            ' Created for the active view. ViewActivated keeps it enabled only in that view,
            ' unless the edited element is project information or a view.
            EditPropertyOpt = New Views.EditPropertyOpt(doc.ActiveView)

            EditPropertyOpt.EditOpt = EditOpt
            EditPropertyOpt.OriginalOpt = SolveTools.GetPropertyOption(doc, EditOpt.Elem, False)
            ' The selected condition is set on the option model, and again Conditions(0) needs at
            ' least one condition.
            EditPropertyOpt.EditOpt.SelCond = EditOpt.Conditions(0)
            EditPropertyOpt.SelElemCount = EditOpt.Elems.Count

            Dim handler As New EditPropertyOptHandler()
            Dim evt As ExternalEvent = ExternalEvent.Create(handler)
            EditPropertyOpt.EditOpt.m_Handler = handler
            EditPropertyOpt.EditOpt.m_ExEvent = evt
            EditPropertyOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)

            Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(EditPropertyOpt)
            Hwnd.Owner = uiapp.MainWindowHandle

            EditPropertyOpt.Show()

        End If

    End Sub

    ''' <summary>
    ''' Shows the text option selection window for the active view; ViewActivated does not toggle
    ''' it.
    ''' </summary>
    Public Sub ShowSelTextOptDialog(ByVal uiapp As UIApplication, ByVal Opts As List(Of Models.TextOpt), ByVal ElemCount As Integer)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        SelTextOpt = New Views.SelTextOpt(doc.ActiveView)

        SelTextOpt.Opts = New ObjectModel.ObservableCollection(Of Models.TextOpt)(Opts)
        SelTextOpt.SelElemCount = ElemCount

        Dim handler As New SelTextOptHandler()
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        SelTextOpt.m_Handler = handler
        SelTextOpt.m_ExEvent = evt

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(SelTextOpt)
        Hwnd.Owner = uiapp.MainWindowHandle

        SelTextOpt.Show()

    End Sub

    ''' <summary>
    ''' Opens the text option editor with the current option read back through SolveTools, with the
    ''' first condition preselected on the model.
    ''' </summary>
    Public Sub ShowEditTextOptDialog(ByVal uiapp As UIApplication, ByVal EditOpt As Models.TextOpt)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        EditTextOpt = New Views.EditTextOpt(doc.ActiveView)
        EditTextOpt.EditOpt = EditOpt
        EditTextOpt.OriginalOpt = SolveTools.GetTextOption(doc, EditOpt.Elem)
        EditTextOpt.EditOpt.SelCond = EditOpt.Conditions(0)
        EditTextOpt.SelElemCount = EditOpt.Elems.Count

        Dim handler As New EditTextOptHandler()
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        EditTextOpt.EditOpt.m_Handler = handler
        EditTextOpt.EditOpt.m_ExEvent = evt
        EditTextOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(EditTextOpt)
        Hwnd.Owner = uiapp.MainWindowHandle

        EditTextOpt.Show()

    End Sub

    ''' <summary>
    ''' Opens the scope box option editor. It uses the current selection when that is exactly one
    ''' scope box, and otherwise asks the user to pick one.
    ''' </summary>
    Public Sub ShowScopeBoxOptDialog(ByVal uiapp As UIApplication)

        Dim uidoc As UIDocument = uiapp.ActiveUIDocument
        Dim doc As Document = uidoc.Document

        Dim e As Element = Nothing

        ' The selection is read once and used both for the count check and for the category of its
        ' element.
        Dim Refs As ICollection(Of ElementId) = uidoc.Selection.GetElementIds

        ' A single selected element counts only if its category is the scope box category. Any
        ' other single element, or a selection of two or more, falls through to an interactive
        ' pick.
        If Refs.Count = 1 AndAlso doc.GetElement(Refs(0)).Category.Id.IntegerValue = Autodesk.Revit.DB.BuiltInCategory.OST_VolumeOfInterest Then

            e = doc.GetElement(uidoc.Selection.GetElementIds(0))

        Else

            Try

                ' The filter limits picking to scope boxes, so the user cannot pick any other
                ' element.
                Dim vol As ISelectionFilter = New SelScopeBoxFilter()
                ' PickObject blocks until the user picks or cancels; cancelling with Esc throws.
                Dim ref As Reference = uidoc.Selection.PickObject(ObjectType.Element, vol, "Select Scope Box")

                e = doc.GetElement(ref)

                Dim reflist As New List(Of ElementId)

                reflist.Add(e.Id)

                ' The picked scope box becomes the document selection, matching the state of the
                ' already-selected path.
                uidoc.Selection.SetElementIds(reflist)

            Catch ex As Exception

                ' Any exception, including a cancelled pick, ends the method without opening the
                ' window.
                Exit Sub

            End Try

        End If

        ' Created for the active view, so ViewActivated disables it in other views and OnShutdown
        ' closes it if still visible.
        EditScopeBoxOpt = New Views.EditScopeBoxOpt(doc.ActiveView)
        EditScopeBoxOpt.ScopeBoxOpt.ScopeBox = e

        Dim storedOpt = SolveTools.GetScopeBoxOptionForEdit(doc, e)

        ' When the scope box already has an option, the window's option is replaced with it.
        ' The original comes from a second call instead of reusing storedOpt. With no stored
        ' option, OriginalScopeBoxOpt is not set here.
        If Not storedOpt Is Nothing Then

            EditScopeBoxOpt.ScopeBoxOpt = storedOpt

            EditScopeBoxOpt.OriginalScopeBoxOpt = SolveTools.GetScopeBoxOptionForEdit(doc, e)

        End If

        Dim handler As New EditScopeBoxOptHandler()
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        ' The handler is attached after the possible replacement above, so it lands on whichever
        ' option object the window actually uses.
        EditScopeBoxOpt.ScopeBoxOpt.m_Handler = handler
        EditScopeBoxOpt.ScopeBoxOpt.m_ExEvent = evt
        EditScopeBoxOpt.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(EditScopeBoxOpt)
        Hwnd.Owner = uiapp.MainWindowHandle

        EditScopeBoxOpt.Show()

    End Sub

    ''' <summary>
    ''' Starts a full solve of the active project in a progress window. The final constructor
    ''' argument is Nothing here; ShowPreviewSolveProgress passes a scope box list in that position.
    ''' </summary>
    Public Sub ShowSolveProjectProgress(ByVal uiapp As UIApplication,
                                      ByVal _lspecfile As String,
                                      ByVal _SolveFilePath As String,
                                      ByVal _OptSels As List(Of Common.Models.OptSel),
                                      ByVal _ExportIFC As Boolean,
                                      ByVal _ExportXray As Boolean,
                                      ByVal _Mirror As Boolean,
                                      ByVal _ExecRoutines As Boolean)

        ' Assigning the field also switches on DialogBoxShowing's automatic answer to the
        ' unresolved-references dialog.
        SolveProjectProgress = New Views.SolveProjectProgress(_lspecfile,
                                                              _SolveFilePath,
                                                              _OptSels,
                                                              _ExportIFC,
                                                              _ExportXray,
                                                              _Mirror,
                                                              _ExecRoutines,
                                                              Nothing)

        ' All four solve entry points use a SolveHandler, each paired with its own new
        ' ExternalEvent.
        Dim handler As New SolveHandler
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        SolveProjectProgress.m_Handler = handler
        SolveProjectProgress.m_ExEvent = evt

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(SolveProjectProgress)
        Hwnd.Owner = uiapp.MainWindowHandle

        SolveProjectProgress.Show()

    End Sub

    ''' <summary>
    ''' Starts solving several project files in one run; the window receives both the option
    ''' selections and the chosen files.
    ''' </summary>
    Public Sub ShowSolveMultipleProjectsProgress(ByVal uiapp As UIApplication,
                                               ByVal _lspecfile As String,
                                               ByVal _OptSels As List(Of Common.Models.OptSel),
                                               ByVal _SelProjectFiles As List(Of Models.ProjectFile),
                                               ByVal _ExportFBX As Boolean,
                                               ByVal _ExportIFC As Boolean,
                                               ByVal _ExportXray As Boolean,
                                               ByVal _Mirror As Boolean,
                                               ByVal _ExecRoutines As Boolean)

        SolveMultipleProjectsProgress = New Views.SolveMultipleProjectsProgress(_lspecfile,
                                                                                _OptSels,
                                                                                _SelProjectFiles,
                                                                                _ExportFBX,
                                                                                _ExportIFC,
                                                                                _ExportXray,
                                                                                _Mirror,
                                                                                _ExecRoutines)


        Dim handler As New SolveHandler
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        SolveMultipleProjectsProgress.m_Handler = handler
        SolveMultipleProjectsProgress.m_ExEvent = evt

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(SolveMultipleProjectsProgress)
        Hwnd.Owner = uiapp.MainWindowHandle

        SolveMultipleProjectsProgress.Show()

    End Sub

    ''' <summary>
    ''' Runs a preview solve in the same SolveProjectProgress window type as a full solve. The
    ''' output path is empty, both export flags are False, routines are off, and only mirroring and
    ''' the scope box list come from the caller.
    ''' </summary>
    Public Sub ShowPreviewSolveProgress(ByVal uiapp As UIApplication,
                                        ByVal _lspecfile As String,
                                        ByVal _OptSels As List(Of Common.Models.OptSel),
                                        ByVal _Mirror As Boolean,
                                        ByVal ScopeBoxOpts As List(Of Models.ScopeBoxOpt))

        ' Reuses the SolveProjectProgress field, so a preview replaces any earlier full-solve
        ' window reference held there.
        SolveProjectProgress = New Views.SolveProjectProgress(_lspecfile,
                                                              "",
                                                              _OptSels,
                                                              False,
                                                              False,
                                                              _Mirror,
                                                              False, ScopeBoxOpts)


        Dim handler As New SolveHandler
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        SolveProjectProgress.m_Handler = handler
        SolveProjectProgress.m_ExEvent = evt

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(SolveProjectProgress)
        Hwnd.Owner = uiapp.MainWindowHandle

        SolveProjectProgress.Show()

    End Sub


    ''' <summary>
    ''' Starts solving the chosen option sets across the selected project files, with the view list
    ''' and export flags passed through to the window unchanged.
    ''' </summary>
    Public Sub ShowSolveOptionSetsProgress(ByVal uiapp As UIApplication,
                                       ByVal _lspecfile As String,
                                       ByVal _OptSets As List(Of Common.Models.OptSet),
                                       ByVal _SelProjectFiles As List(Of Models.ProjectFile),
                                       ByVal _ExportViews As List(Of Models.ViewModel),
                                       ByVal _ExportFBX As Boolean,
                                       ByVal _ExportIFC As Boolean,
                                       ByVal _ExportXray As Boolean,
                                       ByVal _Mirror As Boolean,
                                       ByVal _ExecRoutines As Boolean)


        SolveOptionSetsProgress = New Views.SolveOptionSetsProgress(_lspecfile,
                                                                    _OptSets,
                                                                    _SelProjectFiles,
                                                                    _ExportViews,
                                                                    _ExportFBX,
                                                                    _ExportIFC,
                                                                    _ExportXray,
                                                                    _Mirror,
                                                                    _ExecRoutines)


        Dim handler As New SolveHandler
        Dim evt As ExternalEvent = ExternalEvent.Create(handler)
        SolveOptionSetsProgress.m_Handler = handler
        SolveOptionSetsProgress.m_ExEvent = evt

        Dim Hwnd = New System.Windows.Interop.WindowInteropHelper(SolveOptionSetsProgress)
        Hwnd.Owner = uiapp.MainWindowHandle

        SolveOptionSetsProgress.Show()

    End Sub


End Class


''' <summary>
''' Selection filter for ShowScopeBoxOptDialog: only scope box elements can be picked.
''' </summary>
Class SelScopeBoxFilter
    Implements ISelectionFilter

    Public Function AllowElement(ByVal elem As Autodesk.Revit.DB.Element) As Boolean Implements ISelectionFilter.AllowElement
        ' Compares the category id with the scope box built-in category; every other category is
        ' rejected.
        Return (elem.Category.Id.IntegerValue = BuiltInCategory.OST_VolumeOfInterest)
    End Function

    Public Function AllowReference(ByVal ref As Reference, ByVal pt As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        ' References are never filtered further, so any pick on an allowed element is accepted.
        Return True
    End Function

End Class
