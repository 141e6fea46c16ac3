' Solves a Revit project against a list of option selections, running every solve step in a fixed
' order. SolveProject loads the project settings and solve routines from the lspec file, then runs
' pre-solve routines. Inside one transaction group and transaction it calls the option solvers,
' adds auto dimensions and creates one sheet per project option. It then runs post-solve routines,
' mirrors the project, runs post-mirror routines and exports views. Failures are recorded on
' ExtApp.thisApp.sl rather than thrown, so later phases still run.
Imports System.IO
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Macros
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.UI
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

Partial Public Module SolveTools

    ''' <summary>
    ''' Returns the first non-template view that either carries no ObjectOption entity or whose
    ''' option rule solves true for OptSels, meaning the object-option solve will keep it. Returns
    ''' Nothing when no such view exists.
    ''' </summary>
    Public Function FindValidSolveView(doc As Document, OptSels As List(Of OptSel)) As View
        Dim schema = MySchemas.ObjectOptionSchema

        Dim fec = New FilteredElementCollector(doc)
        fec.OfCategory(BuiltInCategory.OST_Views)
        ' The collector yields Elements of the views category, so each is cast to View before
        ' templates are excluded.
        Dim vl = fec.Select(Function(v) CType(v, View)).Where(Function(v) v.IsTemplate = False)
        For Each v In vl
            Dim ent = v.GetEntity(schema)
            If Not v.GetEntity(schema).IsValid() OrElse (v.GetEntity(schema).IsValid() AndAlso OptionRule.SolveRule(OptSels, GetObjectOption(v).Rule)) Then
                Return v
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The caller's OptSels list is changed in place: ALWAYS, and MIRROR when Mirror is set, are
    ''' appended if missing. Preview solves skip all three routine phases but still mirror and
    ''' export when asked.
    ''' </summary>
    Public Sub SolveProject(doc As Document, lspecfile As String, OptSels As List(Of OptSel), Mirror As Boolean, ExecRoutines As Boolean, Optional ost As OptSet = Nothing, Optional pf As ProjectFile = Nothing, Optional ExportViews As List(Of ViewModel) = Nothing, Optional IsPreviewSolve As Boolean = False)
        ' get MirrorPoint
        Dim ps = LotSpecXml.GetProjectSettings(lspecfile)

        Dim uidoc = New UIDocument(doc)

        ' Preset ALWAYS and MIRROR options, if not present
        Dim optselalways = From osTmp In OptSels Where osTmp.Code.ToLower = "ALWAYS".ToLower
        ' The code match ignores case, so an existing "always" selection counts and no duplicate
        ' ALWAYS is added.
        If optselalways.Count < 1 Then
            OptSels.Add(New OptSel("ALWAYS", "Always"))
        End If
        If Mirror Then
            Dim optselmirror = From osTmp In OptSels Where osTmp.Code.ToLower = "MIRROR".ToLower
            If optselmirror.Count < 1 Then
                OptSels.Add(New OptSel("MIRROR", ""))
            End If
        End If

        Dim fiLotSpec As New FileInfo(lspecfile)
        Dim SolveRoutines As New List(Of RevitSolveRoutine)
        ' Routines are read once and reused for all three phases; ExecuteSolveRoutines picks out
        ' each phase's subset.
        SolveRoutines = SettingTools.GetSolveRoutines(lspecfile)

        ' pre-solve Standard Routines
        If ExecRoutines AndAlso Not IsPreviewSolve Then
            ExecuteSolveRoutines(doc, fiLotSpec, OptSels, SolveRoutines, RevitSolveRoutine.SolveRoutinePhase.PreSolve)
        End If

        ' solve Project Settings
        Using tg As TransactionGroup = New TransactionGroup(doc, "Solve Project")
            ' The group collects the settings save and the solve transaction; Assimilate at the
            ' end merges them into a single "Solve Project" undo entry.
            tg.Start()

            ' save solved Project opt values
            SettingTools.SaveSolvedProjectOptions(doc, OptSels)

            ' we need a valid View to prevent cascade deletions
            ' when all Views would be deleted
            Dim SolveView = FindValidSolveView(doc, OptSels)
            ' Returns early: no solve transaction starts, and none of the later routines,
            ' mirroring or export run.
            If SolveView Is Nothing Then
                ShowCannotSolve()
                Exit Sub
            End If

            ' If any step throws, Commit is skipped and disposing the started transaction rolls
            ' back all of its changes. The error is logged, and the group is still assimilated.
            Using t As Transaction = New Transaction(doc, "Solve Project")
                Try
                    t.Start()

                    ProjectTools.DeleteAllOptionLabels(doc, Nothing)
                    ' MASTER SET
                    ProjectTools.DeleteMasterSetViews(doc, IsPreviewSolve)

                    ' SOLVE WORKSHARE OPTIONS
                    If doc.IsWorkshared Then
                        ' Workset options are only solved in workshared documents, because
                        ' worksets exist only there.
                        SolveWorksetOptions(doc, OptSels)
                    End If

                    ' SOLVE GLOBAL PARAMETER OPTIONs
                    SolveGlobalParameterOptions(doc, OptSels)

                    ' SOLVE FALSE SCOPE BOX OPTIONS
                    SolvePrimaryFalseScopeBoxOptions(doc, OptSels, Nothing)
                    ' The scope-box, transform and object solvers run in this order, each with the
                    ' same OptSels.
                    SolveFalseScopeBoxOptions(doc, OptSels, Nothing)

                    SolveTransformOptions(doc, OptSels)

                    SolveTrueScopeBoxOptions(doc, OptSels, Nothing, Nothing, False)

                    ' SOLVE OBJECT OPTIONS
                    SolveObjectOptions(doc, OptSels)

                    ' SOLVE PROPERTY OPTIONS
                    SolvePropertyOptions(doc, OptSels)

                    ' SOLVE TEXT OPTIONS
                    SolveTextOptions(doc, OptSels)

                    ' SOLVE BATCH PROPERTY OPTIONS
                    SolveBatchPropertyOptions(doc, OptSels)

                    ' Regenerating brings the geometry changed by the option solves up to date
                    ' before auto dimensions are placed against it.
                    doc.Regenerate()

                    ' add Auto dimensions
                    AddExtAutoDims(doc, OptSels)

                    ' create Option Sheets
                    Dim projectOptSels = LotSpecXml.GetOptSels(lspecfile, True)
                    ' Each option from the lspec file becomes one sheet, numbered by its code,
                    ' whether or not it is selected.
                    If projectOptSels IsNot Nothing Then
                        For Each os In projectOptSels
                            Dim sheet As ViewSheet = Nothing
                            Try
                                ' InvalidElementId creates the sheet without a title block. A
                                ' duplicate or invalid code throws when set as the sheet number.
                                ' That is caught per sheet: the half-made sheet is deleted and the
                                ' remaining sheets are still created.
                                sheet = ViewSheet.Create(doc, ElementId.InvalidElementId)
                                sheet.SheetNumber = os.Code
                                sheet.Name = os.Name
                                ' These parameters are looked up by name and only set when the
                                ' sheet has them, so projects without them still get sheets.
                                If sheet.GetParameters("Sheet Sort").Count > 0 Then sheet.GetParameters("Sheet Sort")(0).Set("OPTION SELECTIONS")
                                If sheet.GetParameters("Sheet Subsort").Count > 0 Then sheet.GetParameters("Sheet Subsort")(0).Set("STANDARD OPTIONS")
                                If sheet.GetParameters("IsOptionSelected").Count > 0 Then
                                    ' Unlike the ALWAYS check, this match is case-sensitive.
                                    ' Example: sheet "GAR2" gets IsOptionSelected 1 only if
                                    ' OptSels holds code "GAR2" exactly, and otherwise 0.
                                    Dim osel = From ostmp In OptSels Where ostmp.Code = os.Code
                                    If osel.Count > 0 Then
                                        sheet.GetParameters("IsOptionSelected")(0).Set(1)
                                    Else
                                        sheet.GetParameters("IsOptionSelected")(0).Set(0)
                                    End If
                                End If
                                If sheet.GetParameters("IsLotSpecOption").Count > 0 Then sheet.GetParameters("IsLotSpecOption")(0).Set(1)

                            Catch ex As Exception
                                If sheet IsNot Nothing Then doc.Delete(sheet.Id)
                                ' Marks the whole solve as failed on the shared log, but the loop
                                ' continues with the next option.
                                ExtApp.thisApp.sl.Failed = True
                                ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage(ex.StackTrace, "Unable to create Option Selection Sheet: " & os.Code))
                            End Try
                        Next
                    End If

                    t.Commit()
                Catch ex As Exception
                    ExtApp.thisApp.sl.Failed = True
                    ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage(ex.StackTrace, "Error solving project : " & ex.Message))
                End Try
            End Using

            tg.Assimilate()
        End Using

        ' post-solve Standard Routines
        If ExecRoutines AndAlso Not IsPreviewSolve Then
            ' Post-solve routines run after the group is closed, so their changes are not part of
            ' the "Solve Project" undo entry.
            ExecuteSolveRoutines(doc, fiLotSpec, OptSels, SolveRoutines, RevitSolveRoutine.SolveRoutinePhase.PostSolve_PreMirror)
        End If

        ' mirror project
        If Mirror Then
            ' Mirroring uses the project settings read from the lspec file at the start.
            MirrorProject(doc, ps)
        End If

        ' post mirror Standard Routines
        If ExecRoutines AndAlso Not IsPreviewSolve Then
            ExecuteSolveRoutines(doc, fiLotSpec, OptSels, SolveRoutines, RevitSolveRoutine.SolveRoutinePhase.PostSolve_PostMirror)
        End If

        ' export Solves
        If ost IsNot Nothing Then
            ' Export only happens when an option set is supplied; ExportViews and pf are passed
            ' through unchanged.
            ExportProjectViews(lspecfile, doc, ost, ExportViews, Mirror, pf)
        End If

    End Sub

    ' Apart from SolveProject, so that SolveProject runs where WPF does not (the tests).
    Private Sub ShowCannotSolve()
        MessageBox.Show("Cannot solve, all Views would be deleted.", "Cannot Solve", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    ''' <summary>
    ''' Runs the routines of one phase in ascending SortOrder. A routine runs when its rule is empty
    ''' or solves true for OptSels. Each routine's failure is logged and does not stop the ones
    ''' after it.
    ''' </summary>
    Public Sub ExecuteSolveRoutines(doc As Document, fiLotSpec As FileInfo, OptSels As List(Of OptSel), SolveRoutines As List(Of RevitSolveRoutine), phase As RevitSolveRoutine.SolveRoutinePhase)
        ' The UIDocument supplies the UI application that the Dynamo runner needs.
        Dim uidoc = New UIDocument(doc)

        ' Execute Solve Routines
        If SolveRoutines IsNot Nothing AndAlso SolveRoutines.Count > 0 Then
            Dim SortedSolveRoutines = From sr In SolveRoutines Where sr.Phase = phase Order By sr.SortOrder
            For Each sr In SortedSolveRoutines
                ' check routine rules and execute if rules are empty or Solved
                If String.IsNullOrEmpty(sr.Rule) Or OptionRule.SolveRule(OptSels, sr.Rule) Then
                    If sr.RoutineType = RevitSolveRoutine.SolveRoutineType.DynamoScript Then
                        ' dynamo script
                        Try
                            If sr.IsRelativePath Then
                                ' RoutinePath is overwritten on the routine object itself.
                                ' Repeating the combine later is harmless, because Path.Combine
                                ' returns the second path unchanged when it is already absolute.
                                sr.RoutinePath = Path.GetFullPath(Path.Combine(fiLotSpec.Directory.FullName, sr.RoutinePath))
                            End If
                            Dim rfr = ProjectTools.ExecuteDynamo(uidoc.Application, sr.RoutinePath)
                            ' A nonzero result from the Dynamo runner is treated as a failure and
                            ' logged without a stack trace.
                            If rfr <> 0 Then
                                ExtApp.thisApp.sl.Failed = True
                                ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage("", "Error executing post-solve Dynamo Solve Routine '" & sr.RoutinePath & "'"))
                            End If
                        Catch ex As Exception
                            ExtApp.thisApp.sl.Failed = True
                            ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage(ex.StackTrace, "Error executing post-solve Dynamo Solve Routine '" & sr.RoutinePath & "' : " & ex.Message))
                        End Try
                    ElseIf sr.RoutineType = RevitSolveRoutine.SolveRoutineType.ApplicationMacro OrElse sr.RoutineType = RevitSolveRoutine.SolveRoutineType.DocumentMacro Then
                        ' macro
                        Try
                            Dim mmgr As MacroManager
                            If sr.RoutineType = RevitSolveRoutine.SolveRoutineType.ApplicationMacro Then
                                ' Application macros are looked up on the Revit application, and
                                ' document macros on this document.
                                mmgr = MacroManager.GetMacroManager(doc.Application)
                            Else
                                mmgr = MacroManager.GetMacroManager(doc)
                            End If

                            ' RoutinePath holds "Module/Macro". For example, "Setup/Run" gives
                            ' module "Setup" and macro "Run". A path without a slash throws on
                            ' index 1, and the exception handler logs it.
                            Dim modName = sr.RoutinePath.Split("/"c)(0)
                            Dim macName = sr.RoutinePath.Split("/"c)(1)
                            ' Only the first module with a matching name is used. If none matches,
                            ' nothing runs and no failure is recorded.
                            For Each mm As MacroModule In mmgr
                                If mm.Name = modName Then
                                    Dim mac = mm.GetMacro(macName)
                                    mac.Execute()
                                    Exit For
                                End If
                            Next
                        Catch ex As Exception
                            ExtApp.thisApp.sl.Failed = True
                            ExtApp.thisApp.sl.LotSpecFailureMessages.Add(New LotSpec.Common.Models.FailureMessage(ex.StackTrace, "Error executing post-solve Macro Solve Routine '" & sr.RoutinePath & "' : " & ex.Message))
                        End Try
                    End If
                End If
            Next
        End If
    End Sub

End Module
