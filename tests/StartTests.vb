Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common
Imports LotSpec.Common.QLM
Imports LotSpec.Revit
Imports LotSpec.Revit.Commands

''' <summary>The add-in's start: the licence gate, and whether a model lets LotSpec and its commands run.</summary>
Public Class StartTests
    Inherits ModelTest

    ''' <summary>
    ''' OnStartup itself cannot run here: its body creates the WPF panes after the check, so it does not
    ''' compile on .NET 10. Its check is LicenseTools.IsValid on the settings file beside the add-in.
    ''' </summary>
    <Fact>
    Public Sub LicenceStaysRefused()
        Dim shipped = Path.Combine(Path.GetDirectoryName(GetType(ExtApp).Assembly.Location), "LotSpec for Revit 1.0.lw.xml")
        Assert.True(File.Exists(shipped))
        Dim keyed = Path.Combine(dir, "keyed.lw.xml")
        File.Copy(shipped, keyed)
        Dim lv As New LicenseValidator(keyed)
        lv.SaveLicenseKey(keyed, "AAAA-BBBB-CCCC-DDDD")
        For Each settings In {shipped, Path.Combine(dir, "missing.lw.xml")}
            Assert.False(LicenseTools.IsValid(New LicenseValidator(settings), settings, IntPtr.Zero), settings)
        Next
        Assert.False(LicenseTools.IsValid(lv, keyed, IntPtr.Zero))
        Assert.Equal("AAAA-BBBB-CCCC-DDDD", lv.LicenseKey)
        Assert.False(lv.IsValid OrElse LicenseTools.IsFloating(lv))
    End Sub

    <Fact>
    Public Sub LotSpecRunsOnSavedMasterModelsAndSolvesOnlyWithOptions()
        Dim ui As New UIApplication(doc)
        Dim states = Function(xml As String) (SettingTools.IsLotSpecAvailable(doc)(0), SettingTools.IsSolveAvailable(doc, xml)(0), LotSpecAvailable.IsAvailable(ui))
        Assert.Equal((True, True, True), states(lspec))

        ' Without lotspec.xml, or with one that lists no options, LotSpec runs but there is nothing to solve.
        Dim other = Path.Combine(dir, "other.xml")
        Assert.Equal((True, False, True), states(other))
        Assert.Contains("lotspec.xml", SettingTools.IsSolveAvailable(doc, other)(1))
        LotSpecXml.CreateNewFileIfDontExist(other)
        Assert.Equal((True, False, True), states(other))

        ' A solved copy is neither solved again nor edited.
        SettingTools.SaveSolvedProjectOptions(doc, LotSpecXml.GetDefaultOptSetOptSels(lspec, True))
        Assert.Equal((True, False, False), states(lspec))
        Assert.Contains("A1", SettingTools.IsSolveAvailable(doc, lspec)(1))

        Dim unsaved As New Document()
        Assert.Equal((False, False, False), (SettingTools.IsLotSpecAvailable(unsaved)(0), SettingTools.IsSolveAvailable(unsaved, lspec)(0), LotSpecAvailable.IsAvailable(New UIApplication(unsaved))))
    End Sub

    ''' <summary>
    ''' The classes that also read an ExtApp window field (ScopeBoxOption, ObjectOption, Solve...) do not
    ''' compile on .NET 10 (the field's type is a WPF window); these are the ones that read none.
    ''' </summary>
    <Fact>
    Public Sub CommandsAreAvailableInTheViewsTheyDrawIn()
        Dim plan = Add(New ViewPlan())
        Dim views As View() = {plan, Add(New View3D()), Add(New ViewDrafting()), Add(New View With {.ViewType = ViewType.ProjectBrowser})}
        Dim avail = Function(c As IExternalCommandAvailability, v As View)
                        doc.ActiveView = v
                        Return c.IsCommandAvailable(New UIApplication(doc), New CategorySet())
                    End Function
        Assert.Equal({True, True, True, False}, views.Select(Function(v) avail(New InPlaceOptionLabelsAvailability(), v)))
        Assert.Equal({True, False, False, False}, views.Select(Function(v) avail(New DisplaceOptionLabelsAvailability(), v)))

        ' Cloud model settings only for cloud models; nothing on Revit's start page.
        Assert.False(avail(New CloudModelSettingsAvailability(), plan))
        doc.IsModelInCloud = True
        Assert.True(avail(New CloudModelSettingsAvailability(), plan))
        Assert.False(New LotSpecAvailability().IsCommandAvailable(New UIApplication(New Autodesk.Revit.ApplicationServices.Application()), New CategorySet()))

        ' Settings stay open on a solved copy, options and labels do not.
        SettingTools.SaveSolvedProjectOptions(doc, New List(Of Models.OptSel))
        Assert.True(avail(New SettingsAvailability(), plan))
        Assert.False(avail(New LotSpecAvailability(), plan))
        Assert.False(avail(New InPlaceOptionLabelsAvailability(), plan))
    End Sub

    ''' <summary>A cloud model has no folder: Cloud Model Settings name its workspace and project folder.</summary>
    <Fact>
    Public Sub CloudModelKeepsLotSpecInItsWorkspaceFolder()
        Dim appFile = LotSpecDefaults.AppSettingsFile
        Dim saved = If(File.Exists(appFile), File.ReadAllText(appFile), Nothing)
        Try
            doc.IsModelInCloud = True
            SettingTools.SaveAppSetting("WorkspaceLocation", "")
            ' Settings and Master Set Settings find no lotspec.xml, then show the guidance.
            Assert.False(File.Exists(LotSpecDefaults.GetLotSpecXML(doc)))
            Assert.Equal({False, "Set the workspace location and project folder in 'Cloud Model Settings' first."}, SettingTools.IsLotSpecAvailable(doc))
            SettingTools.SaveAppSetting("WorkspaceLocation", dir)
            SettingTools.SaveGeneralProjectSetting(doc, MySchemas.LotSpecProjectFolderSchema, "Lots")
            Assert.True(SettingTools.IsLotSpecAvailable(doc)(0))
            Assert.Equal(Path.Combine(dir, "Lots", "lotspec.xml"), LotSpecDefaults.GetLotSpecXML(doc))
        Finally
            If saved Is Nothing Then File.Delete(appFile) Else File.WriteAllText(appFile, saved)
        End Try
    End Sub

    ''' <summary>
    ''' CheckWarnings, which OnStartup attaches to FailuresProcessing: every failure a transaction
    ''' posts is logged in sl; with RollBackFailures (set by the settings commands) the transaction is
    ''' undone. RemoveDuplicateFailureMessages then keeps one of two equal messages.
    ''' </summary>
    <Fact>
    Public Sub FailuresAreLoggedAndRollBackFailuresUndoesTheChange()
        StartApp()
        AttachCheckWarnings()
        Dim overlap = Function(w As Wall) New FailureMessage(New FailureDefinitionId(Guid.Empty), FailureSeverity.Warning, "Walls overlap.").SetFailingElements({w.Id})
        Dim addWarned = Function()
                            Dim w As New Wall()
                            Edit(Sub()
                                     doc.AddElement(w)
                                     doc.PostFailure(overlap(w))
                                     doc.PostFailure(overlap(w))
                                 End Sub)
                            Return w
                        End Function

        Assert.True(addWarned().IsValidObject)
        ExtApp.thisApp.RollBackFailures = True
        Dim undone = addWarned()
        Assert.Null(doc.GetElement(undone.Id))
        Assert.Equal(4, ExtApp.thisApp.sl.RevitFailureMessages.Count)
        ProjectTools.RemoveDuplicateFailureMessages()
        Assert.Equal(2, ExtApp.thisApp.sl.RevitFailureMessages.Count)
    End Sub
End Class
