Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit
Imports LotSpec.Revit.Models
Imports System.IO
Imports System.Text
Imports System.Windows

''' <summary>
''' Takes one solve job at a time from a dispatch queue folder when Revit raises this external
''' event, solves a copy of the job's model, writes the outputs and reports the result. Execute
''' reads the queue folder setting, takes the next solve note, dispatches it into a server session
''' folder, then branches on the note's job type. A Job solves one copied model with options from
''' the job's XML, then exports DWF/DWFx, X-ray and IFC, saves and emails a summary. A Blueprint
''' solves one copy per .rvt solve item, filtered to that item's option set. Both branches pair a
''' solve log with the processing flag, which Finally always clears, and close the copy through
''' CloseSolvedDocument so the original document becomes active again.
''' </summary>
Public Class IdleSolveHandler
    Implements IExternalEventHandler

    ''' <summary>
    ''' Handles at most one note per call. The active document is captured first so it can be
    ''' reactivated before any solved copy is closed.
    ''' </summary>
    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        Dim doc As Document = app.ActiveUIDocument.Document

        Dim diQueue As New DirectoryInfo(ServerTools.GetSetting("DispatchQueueFolder"))

        ' A missing queue folder means there is no work, so the call returns without touching the
        ' server state.
        If Not diQueue.Exists Then Exit Sub

        ' Get next dispatch note
        Dim note As DispatchNote = DispatchTools.GetNextDispatchNote(ServerType.Solve, diQueue)

        If note Is Nothing Then Exit Sub

        ' This sits before the Try, so an exception here leaves Execute without FailJob being
        ' called.
        Dim diServerSessionFolder As DirectoryInfo = DispatchTools.GetServerSessionDispatchDir(diQueue, True)

        Try

            ' When DispatchJob returns False nothing is solved, but Finally still resets the
            ' processing flag and the log.
            If DispatchTools.DispatchJob(note, diServerSessionFolder) Then

                ExtApp.dpServer.IsProcessing = True
                ExtApp.dpServer.Focus()

                If note.JobType = JobType.Job Then

                    Dim outputFiles As New List(Of String)
                    ' lotspec.xml in the job directory is the settings source for option lookups
                    ' and project settings. The job file supplies the RevitFile, JobName, Options,
                    ' MirrorPlan and Output data.
                    Dim xmlFilePath As String = note.JobDirectory.FullName & "\lotspec.xml"
                    Dim fiLotSpecFile As New FileInfo(xmlFilePath)
                    Dim xdoc As XDocument = XDocument.Load(note.JobFile.FullName)
                    Dim docFile As String = xdoc.Root.Attribute("RevitFile").Value
                    ' RevitFile is resolved against the XML's folder, and FileInfo normalises the
                    ' path, so the prefix test sees where it really points. With base
                    ' "C:\Jobs\A\", RevitFile "..\B\m.rvt" becomes "C:\Jobs\B\m.rvt" and is
                    ' rejected. The appended backslash stops "C:\Jobs\AB\m.rvt" from passing as a
                    ' match for "C:\Jobs\A".
                    Dim fiRevitFile As New FileInfo(fiLotSpecFile.DirectoryName & "\" & docFile)
                    Dim jobBaseDir As String = Path.GetFullPath(fiLotSpecFile.DirectoryName).TrimEnd("\"c) & "\"
                    If Not fiRevitFile.FullName.StartsWith(jobBaseDir, StringComparison.OrdinalIgnoreCase) Then Throw New IOException("The job's Revit file lies outside its folder: " & docFile)
                    If Not fiRevitFile.Exists Then Throw New FileNotFoundException("The job's Revit file is missing.", fiRevitFile.FullName)

                    Dim jobName As String = xdoc.Root.Attribute("JobName").Value

                    Dim diSolveDir As New DirectoryInfo($"{fiLotSpecFile.Directory.FullName}\{LotSpecDefaults.SolvedCategory}")
                    If Not diSolveDir.Exists Then diSolveDir.Create()

                    ' Add SOLVED to filename
                    Dim fiSolveFile As New FileInfo($"{diSolveDir.FullName}\{Path.GetFileNameWithoutExtension(fiRevitFile.FullName)}{LotSpecDefaults.SolvedExtension}.rvt")
                    ' Stays Nothing until the copy is opened, so a failure before that makes
                    ' CloseSolvedDocument in the Catch do nothing.
                    Dim docSolve As Document = Nothing

                    Try

                        ' Overwrites any earlier solved copy. Only the copy is opened and saved,
                        ' never the job's original model.
                        fiRevitFile.CopyTo(fiSolveFile.FullName, True)

                        Dim opts As New List(Of OptSel)
                        ' Get option select list from xml file

                        For Each xOptSelEl As XElement In xdoc.Root.Element("Options").Elements

                            ' Each child of Options is looked up by code in lotspec.xml. Codes
                            ' that return Nothing are dropped silently.
                            Dim optSel As OptSel = LotSpecXml.GetOptSel(xmlFilePath, New OptSel(xOptSelEl.Value, ""), True)
                            If optSel IsNot Nothing Then opts.Add(optSel)

                        Next


                        ' Add unselected option groups
                        Dim optsEmpty As New List(Of OptSel)

                        ' Adds one empty selection per distinct group code. For example, options
                        ' A1 and A2 in group "A" produce a single OptSel("A", ""). The check looks
                        ' only at optsEmpty, not at the explicit selections, and the query is
                        ' evaluated when Count runs.
                        For Each opt As OptSel In opts
                            If Not String.IsNullOrEmpty(opt.OptGroup.Code) Then

                                Dim existingSel = From gs As OptSel In optsEmpty
                                                  Where gs.Code = opt.OptGroup.Code
                                                  Select gs

                                If existingSel.Count < 1 Then optsEmpty.Add(New OptSel(opt.OptGroup.Code, ""))


                            End If
                        Next

                        ' The group entries are appended after all explicit selections, so they
                        ' come later in the list passed to the solver.
                        For Each os As OptSel In optsEmpty
                            opts.Add(os)
                        Next

                        ' ALWAYS is added to every Job solve. If the MirrorPlan attribute is
                        ' missing, .Value throws and the inner Catch fails the job.
                        opts.Add(New OptSel("ALWAYS", ""))

                        Dim isMirror As Boolean = CBool(xdoc.Root.Attribute("MirrorPlan").Value)
                        If isMirror Then opts.Add(New OptSel("MIRROR", ""))

                        ' Opening and activating the copy makes ActiveUIDocument refer to it in
                        ' the view loop below.
                        docSolve = app.OpenAndActivateDocument(fiSolveFile.FullName).Document

                        Dim viewSchema As Schema = MySchemas.SolveViewSchema()
                        Dim idDisplayView As ElementId = SettingTools.GetElemIdProjectSetting(docSolve, MySchemas.PrimarySolveViewSchema())

                        Dim fcTemp As New FilteredElementCollector(docSolve)


                        fcTemp.OfClass(GetType(ViewPlan))

                        Dim vpsTemp As List(Of Element) = fcTemp.ToElements()
                        ' Solve plans are non-template ViewPlans that carry a SolveViewSchema
                        ' entity.
                        Dim vplans = (From vp As ViewPlan In vpsTemp
                                      Where Not vp.IsTemplate And
                              vp.GetEntity(viewSchema).IsValid).ToList

                        'Set all views to visible.
                        For Each vp As ViewPlan In vplans
                            ' Each solve plan is activated in turn, and then the primary solve
                            ' view from the project setting is made active again.
                            app.ActiveUIDocument.ActiveView = vp
                        Next

                        'Reset active view.
                        app.ActiveUIDocument.ActiveView = docSolve.GetElement(idDisplayView)

                        ' Each solve gets a fresh log, which Finally clears.
                        SetSolveLog(New SolveLog(SolveRequest.SolveProject))
                        ' Passes isMirror with no option set, no project file and an empty export
                        ' list; the Blueprint branch supplies these instead.
                        SolveTools.SolveProject(docSolve, xmlFilePath, opts, isMirror, False, Nothing, Nothing, New List(Of ViewModel))

                        '' Export views

                        Dim exDwf As Boolean = False
                        ' The defaults give the export file the job name and place it in the job
                        ' directory.
                        Dim exDwfx As Boolean = False
                        Dim exFileName As String = jobName
                        Dim exFilePath As String = note.JobDirectory.FullName


                        Try
                            ' Output is optional, and each child overrides its default only when
                            ' present and non-empty. If any value fails, for example DWF="yes"
                            ' making CBool throw, the Catch resets all four values, so a custom
                            ' Name and Location are lost too.
                            Dim xExOpts As XElement = xdoc.Root.Element("Output")
                            If xExOpts IsNot Nothing Then
                                If Not xExOpts.Element("Name") Is Nothing Then
                                    If Not String.IsNullOrEmpty(xExOpts.Element("Name").Value) Then
                                        exFileName = xExOpts.Element("Name").Value
                                    End If
                                End If

                                If Not xExOpts.Element("Location") Is Nothing Then
                                    If Not String.IsNullOrEmpty(xExOpts.Element("Location").Value) Then

                                        exFilePath = xExOpts.Element("Location").Value

                                    End If
                                End If

                                If Not xExOpts.Element("DWF") Is Nothing Then
                                    exDwf = CBool(xExOpts.Element("DWF").Value)
                                End If

                                If Not xExOpts.Element("DWFx") Is Nothing Then
                                    exDwfx = CBool(xExOpts.Element("DWFx").Value)
                                End If
                            End If
                        Catch ex As Exception
                            exDwf = False
                            exDwfx = False
                            exFileName = jobName
                            exFilePath = note.JobDirectory.FullName
                            ' Output is not set up.
                        End Try


                        ' A failure to create the folder is ignored here and will surface at
                        ' Export, failing the job.
                        If Not Directory.Exists(exFilePath) Then
                            Try
                                Directory.CreateDirectory(exFilePath)
                            Catch ex As Exception

                            End Try
                        End If

                        Dim setSchema As Schema = MySchemas.LotViewSheetSetSchema()
                        Dim fcSets As New FilteredElementCollector(docSolve)
                        fcSets.OfClass(GetType(ViewSheetSet)).WhereElementIsNotElementType


                        ' Only the first sheet set that carries the lot set entity and has views
                        ' is exported. Exit For leaves the Using, which disposes the uncommitted
                        ' transaction so Revit rolls it back.
                        For Each vSet As ViewSheetSet In fcSets
                            If vSet.GetEntity(setSchema).IsValid AndAlso Not vSet.Views.IsEmpty Then

                                Using t As New Transaction(docSolve, "export lot set")
                                    t.Start()

                                    If exDwf Then
                                        Dim dwfOpts As New DWFExportOptions
                                        dwfOpts.MergedViews = True
                                        ' Both formats use the same base name with merged views.
                                        ' The recorded paths are built here, not returned by
                                        ' Export.
                                        docSolve.Export(exFilePath, exFileName, vSet.Views, dwfOpts)
                                        outputFiles.Add($"{exFilePath}\{exFileName}.dwf")
                                    End If

                                    If exDwfx Then
                                        Dim dwfxOpts As New DWFXExportOptions
                                        dwfxOpts.MergedViews = True
                                        docSolve.Export(exFilePath, exFileName, vSet.Views, dwfxOpts)
                                        outputFiles.Add($"{exFilePath}\{exFileName}.dwfx")
                                    End If

                                    Exit For

                                End Using

                            End If
                        Next

                        Dim saveOpts As New SaveAsOptions
                        saveOpts.OverwriteExistingFile = True
                        ' Writes over the path the copy was opened from, so the solved state
                        ' replaces the copied original.
                        docSolve.SaveAs(fiSolveFile.FullName, saveOpts) ' Save SOLVED file.

                        ' Export x-ray
                        Try

                            ' The X-ray XML sits beside the solved file with the same base name.
                            ' Errors show a message box but do not fail the job.
                            If note.ExportXray AndAlso SettingTools.IsXrayInstalled() Then
                                SolveTools.XrayCollect(docSolve, $"{fiSolveFile.DirectoryName}\{Path.GetFileNameWithoutExtension(fiSolveFile.FullName)}.xml", Nothing, LotSpecXml.GetProjectSettings(xmlFilePath))
                                outputFiles.Add($"{fiSolveFile.DirectoryName}\{Path.GetFileNameWithoutExtension(fiSolveFile.FullName)}.xml")
                            End If
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "LotSpec: Error exporting X-RAY xml file.", MessageBoxButton.OK, MessageBoxImage.Error)
                        End Try

                        If note.ExportIFC Then
                            ' Writes one IFC file per export view into the solved folder.
                            ExportIFCViews(docSolve, fiSolveFile)
                        End If

                        ' Return to job
                        CloseSolvedDocument(app, doc, docSolve)

                        ' Any error while building or sending the success mail is swallowed, so a
                        ' mail problem never stops CompleteJob. Spaces in the hrefs become %20.
                        Try
                            Dim sb As New StringBuilder
                            sb.AppendLine("<b>" & note.JobType.ToString & " Job Complete: </b>" & note.JobName & "<br /><br />")
                            sb.AppendLine($"<b>Job Folder: </b><br /><a href={String.Concat(note.JobDirectory.FullName, "\SOLVED").Replace(" ", "%20")}>{note.JobDirectory.FullName}\SOLVED</a><br /><br />")
                            If outputFiles.Count > 0 Then
                                sb.AppendLine("<b>Output Files:</b><br />")
                                For Each file As String In outputFiles
                                    sb.AppendLine($"<a href={file.Replace(" ", "%20")}>{file}</a><br />")
                                Next
                            End If

                            ' A missing or unparsable EmailUseSSL setting leaves SSL off.
                            Dim useSSL As Boolean = False
                            Try
                                Dim emailUseSSL As String = ServerTools.GetSetting("EmailUseSSL")
                                If Not String.IsNullOrEmpty(emailUseSSL) Then useSSL = CBool(emailUseSSL)
                            Catch ex2 As Exception

                            End Try

                            Tools.SendMail(ServerTools.GetSetting("EmailAddress"), note.NotifyEmailAddress, $"{note.JobType.ToString} Complete: {note.JobName}", sb.ToString, outputFiles, ServerTools.GetSetting("EmailServerName"), ServerTools.GetSetting("EmailPort"), ServerTools.GetSetting("EmailPassword"), useSSL)
                        Catch ex As Exception

                        End Try

                        ' Reached only when everything above ran without throwing.
                        DispatchTools.CompleteJob(note, diQueue)

                    Catch ex As Exception
                        ' The note is failed first, then the copy is closed if still open. The
                        ' failure mail has no attachments and is not wrapped, so a send error
                        ' reaches the outer Catch, which calls FailJob again.
                        DispatchTools.FailJob(note, diQueue, ex.Message)
                        CloseSolvedDocument(app, doc, docSolve)
                        Dim sb As New StringBuilder
                        sb.AppendLine("<b>" & note.JobType.ToString & " Job Failed: </b>" & note.JobName & "<br /><br />")
                        sb.AppendLine($"<b>Job Folder: </b><br /><a href={String.Concat(note.JobDirectory.FullName, "\SOLVED").Replace(" ", "%20")}>{note.JobDirectory.FullName}\SOLVED</a><br /><br />")

                        Dim useSSL As Boolean = False
                        Try
                            Dim emailUseSSL As String = ServerTools.GetSetting("EmailUseSSL")
                            If Not String.IsNullOrEmpty(emailUseSSL) Then useSSL = CBool(emailUseSSL)
                        Catch ex2 As Exception

                        End Try

                        Tools.SendMail(ServerTools.GetSetting("EmailAddress"), note.NotifyEmailAddress, $"{note.JobType.ToString} Failed: {note.JobName}", sb.ToString, Nothing, ServerTools.GetSetting("EmailServerName"), ServerTools.GetSetting("EmailPort"), ServerTools.GetSetting("EmailPassword"), useSSL)
                    End Try

                ElseIf note.JobType = JobType.Blueprint Then

                    '' SolveDoc Schema
                    Dim exportedSch As Schema = MySchemas.ExportViewSchema()
                    Dim optionsetsSch As Schema = MySchemas.ExportViewOptionSetsSchema()
                    Dim solveSch As Schema = MySchemas.SolveViewSchema()
                    Dim docSolve As Document = Nothing

                    Try
                        '' File to solve.
                        Dim xmlFilePath As String = note.LotSpecFile.FullName

                        For Each item As SolveItem In note.SolveItems
                            ' The comparison is case-sensitive, so a file ending ".RVT" is
                            ' skipped.
                            If Not Path.GetExtension(item.SourceFile.FilePath) = ".rvt" Then Continue For

                            Dim fiProjFile As New FileInfo(item.SourceFile.FilePath)

                            ' Starts from the default option set, then adds the item's selections.
                            ' A group entry, carrying the group name, is added only if that code
                            ' is not yet anywhere in optSels, defaults included.
                            Dim optSels As List(Of OptSel) = LotSpecXml.GetDefaultOptSetOptSels(xmlFilePath, True)
                            For Each opt As OptSel In item.OptSet.OptSels.ToList
                                optSels.Add(opt)

                                If Not String.IsNullOrEmpty(opt.OptGroup.Code) Then

                                    Dim existingSel = From osTmp As OptSel In optSels
                                                      Where osTmp.Code = opt.OptGroup.Code
                                                      Select osTmp

                                    If existingSel.Count < 1 Then optSels.Add(New OptSel(opt.OptGroup.Code, opt.OptGroup.Name))

                                End If

                            Next

                            Dim diXray As New DirectoryInfo($"{fiProjFile.DirectoryName}\{LotSpecDefaults.OptionSetsXrayCategory}")

                            ' Each option set gets its own folder and file suffix. For example,
                            ' Plan.rvt with code OS1 is copied to OS1\Plan-OS1.rvt under the
                            ' option-sets category folder.
                            Dim diLot As New DirectoryInfo($"{fiProjFile.DirectoryName}\{LotSpecDefaults.OptionSetsCategory}\{item.OptSet.Code}")
                            If Not diLot.Exists Then diLot.Create

                            Dim fiSolveFile As New FileInfo($"{diLot.FullName}\{Path.GetFileNameWithoutExtension(fiProjFile.FullName)}-{item.OptSet.Code}.rvt")
                            fiProjFile.CopyTo(fiSolveFile.FullName, True)

                            ' docSolve is reassigned per item; the previous copy was closed at the
                            ' end of its iteration.
                            docSolve = app.OpenAndActivateDocument(fiSolveFile.FullName).Document

                            Dim asExports As New List(Of ViewModel)
                            Dim planExports As New List(Of ViewModel)
                            'Get all views to export.
                            Dim fcViews As New FilteredElementCollector(docSolve)

                            Dim exportVwsOrFilters As New List(Of ElementFilter)

                            exportVwsOrFilters.Add(New ElementCategoryFilter(BuiltInCategory.OST_Views))
                            exportVwsOrFilters.Add(New ElementCategoryFilter(BuiltInCategory.OST_Sheets))

                            ' Collects views and sheets together. Only those with an export entity
                            ' and an option-sets list containing this item's code go into
                            ' asExports.
                            fcViews.WherePasses(New LogicalOrFilter(exportVwsOrFilters))

                            For Each vw As View In fcViews
                                If vw.IsTemplate Then Continue For
                                Dim solveEx = vw.GetEntity(exportedSch)
                                If Not solveEx.IsValid Then Continue For

                                Dim optEx As Entity = vw.GetEntity(optionsetsSch)
                                If optEx.IsValid Then
                                    Dim oSets As IList(Of String) = optEx.Get(Of IList(Of String))("OptionSets")

                                    Dim exList = From oSt As String In oSets
                                                 Where oSt = item.OptSet.Code

                                    If exList.Count > 0 Then asExports.Add(New ViewModel(vw))
                                End If

                            Next

                            Dim idDisplayView As ElementId = SettingTools.GetElemIdProjectSetting(docSolve, MySchemas.PrimarySolveViewSchema())

                            For Each vm As ViewModel In asExports
                                Dim v As View = docSolve.GetElement(New ElementId(vm.ViewId))
                                ' Only plan views among the exports are kept for the clean-up
                                ' below.
                                If TypeOf v Is ViewPlan Then planExports.Add(New ViewModel(v))
                            Next

                            'Clean up set solve views.
                            If Not note.ExportXray Then
                                ' Without X-ray, the solve entity is removed from every solve plan
                                ' that is neither exported nor the primary display view. The
                                ' commit means the later collection finds only the remaining
                                ' plans. With X-ray, every solve plan keeps its entity.
                                Using t As New Transaction(docSolve, "Set solve views")
                                    t.Start()
                                    Dim fcTemp As New FilteredElementCollector(docSolve)
                                    fcTemp.OfClass(GetType(ViewPlan))
                                    For Each vp As ViewPlan In fcTemp

                                        If vp.IsTemplate OrElse Not vp.GetEntity(solveSch).IsValid OrElse vp.Id = idDisplayView Then Continue For ' Skip invalid view.

                                        Dim exportVws = From vm2 In planExports
                                                        Where vm2.View.Id.IntegerValue = vp.Id.IntegerValue
                                                        Select vm2

                                        If exportVws.Count < 1 Then
                                            'Delete entity from view.
                                            vp.DeleteEntity(solveSch)
                                        End If



                                    Next
                                    t.Commit()
                                End Using
                            End If


                            Dim fcViewPlans As New FilteredElementCollector(docSolve)

                            fcViewPlans.OfClass(GetType(ViewPlan))
                            Dim vpsTemp As List(Of Element) = fcViewPlans.ToElements()
                            Dim vplans = (From vp As ViewPlan In vpsTemp
                                          Where Not vp.IsTemplate And
                                  vp.GetEntity(solveSch).IsValid).ToList

                            'Set all views to visible.
                            For Each vp As ViewPlan In vplans
                                app.ActiveUIDocument.ActiveView = vp
                            Next

                            'Reset active view.
                            app.ActiveUIDocument.ActiveView = docSolve.GetElement(idDisplayView)


                            SetSolveLog(New SolveLog(SolveRequest.SolveOptionSets))
                            ' Unlike the Job branch, mirroring is off and the option set, project
                            ' file and export views are passed.
                            SolveTools.SolveProject(docSolve, xmlFilePath, optSels, False, False, item.OptSet, New ProjectFile(fiProjFile.FullName, Path.GetFileNameWithoutExtension(fiProjFile.Name), "", "", ""), asExports)

                            ' Saved before X-ray and IFC so the solved state is on disk even if
                            ' those steps change nothing; saved again afterwards.
                            docSolve.Save()

                            Try
                                If note.ExportXray AndAlso SettingTools.IsXrayInstalled() Then

                                    If Not diXray.Exists Then diXray.Create

                                    ' The X-ray XML goes to a shared folder next to the source
                                    ' project, named after the solved copy so option sets do not
                                    ' overwrite each other.
                                    SolveTools.XrayCollect(docSolve, $"{diXray.FullName}\{Path.GetFileNameWithoutExtension(fiSolveFile.FullName)}.xml", item.OptSet, LotSpecXml.GetProjectSettings(xmlFilePath))

                                End If
                            Catch ex As Exception
                                MessageBox.Show(ex.Message, "LotSpec: Error exporting X-RAY xml file.", MessageBoxButton.OK, MessageBoxImage.Error)
                            End Try


                            If note.ExportIFC Then
                                ExportIFCViews(docSolve, fiSolveFile)

                            End If

                            docSolve.Save() ' Save SOLVED file.

                            ' Return to job
                            CloseSolvedDocument(app, doc, docSolve)
                        Next

                        ' Reached after every item. A failure in one item stops the loop and fails
                        ' the whole job, while copies already saved stay on disk.
                        DispatchTools.CompleteJob(note, diQueue)


                    Catch ex As Exception


                        DispatchTools.FailJob(note, diQueue, ex.Message)
                        CloseSolvedDocument(app, doc, docSolve)

                    End Try

                End If

            End If
        Catch ex As Exception
            ' Catches failures from DispatchJob and from the branch failure paths themselves.
            DispatchTools.FailJob(note, diQueue, ex.Message)
        Finally
            ' Always runs, so the server is never left marked as processing after an exception.
            ExtApp.dpServer.IsProcessing = False
            SetSolveLog(Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Gives the next solve its own log, as SolveHandler does for each copy (Nothing clears it).
    ''' The LotSpec add-in sets thisApp only when it runs licensed in this session.
    ''' </summary>
    Private Shared Sub SetSolveLog(log As SolveLog)
        If LotSpec.Revit.ExtApp.thisApp IsNot Nothing Then LotSpec.Revit.ExtApp.thisApp.sl = log
    End Sub

    ''' <summary>
    ''' Returns to the job's model and closes the solved copy, if it is still open (after a
    ''' solve, or after a failure that may have come before or after the copy was closed).
    ''' </summary>
    Private Shared Sub CloseSolvedDocument(app As UIApplication, doc As Document, docSolve As Document)
        ' Returns early for a copy that was never opened or is already closed, so calling this
        ' twice is harmless.
        If docSolve Is Nothing OrElse Not docSolve.IsValidObject Then Return
        ' The original is reactivated first because Revit cannot close the active document. This
        ' relies on doc having a saved path.
        app.OpenAndActivateDocument(doc.PathName)
        ' False discards unsaved changes; both branches save before reaching here.
        docSolve.Close(False)
    End Sub

    ''' <summary>
    ''' Exports each view from GetExportIFCViews as its own IFC file. FilterViewId limits the export
    ''' to that view. The transaction is never committed, so any changes made during the export are
    ''' rolled back when it is disposed.
    ''' </summary>
    Private Sub ExportIFCViews(doc As Document, fiSolveFile As FileInfo)

        Using t As New Transaction(doc, "Export IFC")
            t.Start()
            Dim ifcOpts As New IFCExportOptions
            ifcOpts.FileVersion = IFCVersion.IFCBCA
            ifcOpts.SpaceBoundaryLevel = 1
            ifcOpts.WallAndColumnSplitting = True
            ifcOpts.AddOption("ExportVisibleElementsInView", "True")
            ifcOpts.AddOption("ExportInternalRevitPropertySets", "True")
            ifcOpts.AddOption("ExportIFCCommonPropertySets", "True")
            ifcOpts.AddOption("TessellationLevelOfDetail", "0.5")
            ifcOpts.AddOption("UseActiveViewGeometry", "True")
            ifcOpts.AddOption("UseFamilyAndTypeNameForReference", "True")

            For Each vm As ViewModel In SettingTools.GetExportIFCViews(doc, False)
                ifcOpts.FilterViewId = vm.View.Id
                ' The file name is the solved base name plus the view name; for example, Plan-OS1
                ' and view "Level 1" give "Plan-OS1.Level 1".
                doc.Export(fiSolveFile.DirectoryName, Path.GetFileNameWithoutExtension(fiSolveFile.FullName) & "." & vm.View.Name, ifcOpts)


            Next
        End Using

    End Sub

    ''' <summary>
    ''' Returns Nothing rather than a name for this handler.
    ''' </summary>
    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function
End Class
