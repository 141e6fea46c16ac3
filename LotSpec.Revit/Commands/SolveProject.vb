' Solves the active Revit project as a LotSpec external command. It checks that solving is allowed
' and works out a project name, then makes sure the LotSpec project list has a record for that
' name. It then shows the solve dialog, saves the model and copies the source file into a solved
' folder, naming the copy by the record whose option rule the chosen options satisfy. The copy,
' the options and the export flags are passed to the extension app's progress routine. Every exit
' returns Succeeded, and once the dialog exists each path clears its DataContext before returning.
Imports System.IO
Imports System.Windows
Imports System.Windows.Interop
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Views
Imports LotSpec.Revit.Models

Namespace Commands
  <Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual),
  Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)>
  Public Class SolveProject : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim uiApp As UIApplication = commandData.Application
      Dim app As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document
      Dim lspecFile = LotSpecDefaults.GetLotSpecXML(doc)

      ' The result is indexed: item 0 is the pass flag and item 1 is the message shown when
      ' solving is refused.
      Dim isSolveAvailable = SettingTools.IsSolveAvailable(doc, lspecFile)
      If isSolveAvailable(0) = False Then
        System.Windows.MessageBox.Show(isSolveAvailable(1), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
        Return Autodesk.Revit.UI.Result.Succeeded
      End If

      Dim selOpts As List(Of OptSel)
      Dim projectName As String = ""

      ' Cloud models take the document title, and workshared files take the central file's name so
      ' that every local copy maps to one record. Other files take their own file name.
      If doc.IsModelInCloud Then
        projectName = doc.Title
      ElseIf doc.IsWorkshared Then 'Get the associated Central document
        Dim central = ModelPathUtils.ConvertModelPathToUserVisiblePath(doc.GetWorksharingCentralModelPath)
        ' The paths are compared case-insensitively, and solving from the central itself is
        ' refused.
        If doc.PathName.ToLower = central.ToLower Then
          System.Windows.MessageBox.Show("Cannot solve direclty from a Central file. Please open a Local copy or use Solve Multi-Project.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
          Return Autodesk.Revit.UI.Result.Succeeded
        End If
        projectName = Path.GetFileNameWithoutExtension(central)
      Else
        projectName = Path.GetFileNameWithoutExtension(doc.PathName)
      End If

      'add this project to the project file list if not there already
      Dim projFiles = SettingTools.GetProjectFiles(lspecFile)
      ' The name match ignores case, so "Lot1" and "LOT1" count as the same record and no
      ' duplicate is added.
      Dim solveProj = From pf In projFiles
                      Where pf.FileName.ToLower() = projectName.ToLower()
      If solveProj.Count < 1 Then
        SettingTools.AddProjectFile(lspecFile, New Models.ProjectFile("", projectName, "", "", System.Guid.NewGuid().ToString()))
      End If

      Dim solveProjWin As LotSpec.Revit.Views.SolveProject = SolveDialog.NewSolveWindow(doc, lspecFile)

      ' Setting the owner to Revit's main window keeps the modal dialog tied to Revit.
      Dim helper As New WindowInteropHelper(solveProjWin)
      helper.Owner = uiApp.MainWindowHandle

      ' ShowDialog returns a nullable Boolean, so only an explicit True goes on, and Cancel falls
      ' through to the final cleanup.
      If solveProjWin.ShowDialog() = True Then
        selOpts = SolveDialog.SelOpts(solveProjWin)

        'save current doc to be safe
        If doc.IsModelInCloud AndAlso doc.IsWorkshared = False Then
          doc.SaveCloudModel()
        Else
          If Not doc.IsReadOnlyFile Then doc.Save()
        End If

        'get proper cache file
        Dim srcFile = ""

        ' A cloud model is copied from its local cache file. If no cache file is found yet, the
        ' model is saved once and the lookup is retried before giving up.
        If doc.IsModelInCloud Then
          srcFile = ProjectTools.GetLocalCacheFile(app)

          If String.IsNullOrEmpty(srcFile) Then
            'save file to cache
            If doc.IsModelInCloud AndAlso doc.IsWorkshared = False Then
              doc.SaveCloudModel()
            Else
              If Not doc.IsReadOnlyFile Then doc.Save()
            End If

            srcFile = ProjectTools.GetLocalCacheFile(app)

            If String.IsNullOrEmpty(srcFile) Then
              Dim td As New TaskDialog("Local Revit project file not found.")
              td.MainInstruction = "Unable to locate local Revit project file. Please try manually saving project before solving."
              td.MainContent = "This may occur when solving a Cloud Model immediately after opening."
              td.MainIcon = TaskDialogIcon.TaskDialogIconWarning
              td.CommonButtons = TaskDialogCommonButtons.Ok
              td.Show()

              solveProjWin.DataContext = Nothing
              Return Autodesk.Revit.UI.Result.Succeeded
            End If
          End If
        Else
          srcFile = doc.PathName
        End If

        'make a copy of the file 
        Dim lspecFileInfo = New FileInfo(lspecFile)
        ' The solved folder sits beside the lspec file, and Create leaves an existing folder
        ' unchanged.
        Dim solvedDir = New DirectoryInfo(lspecFileInfo.DirectoryName & "\" & LotSpec.Common.LotSpecDefaults.SolvedCategory)
        solvedDir.Create()

        Dim solvedName As String = ""

        If doc.IsModelInCloud Then
          solvedName = doc.Title
        Else
          ' Records are scanned in list order, and the first one with a matching name whose rule
          ' is empty or satisfied by the chosen options wins. Its SolvedFileName is used if set,
          ' otherwise its FileName. For example, if "A" with an unsatisfied rule comes before "A"
          ' with no rule, the second record is used.
          For Each pf In SettingTools.GetProjectFiles(lspecFile)
            If pf.FileName.ToLower() = projectName.ToLower() Then
              If String.IsNullOrEmpty(pf.Rule) Then
                If String.IsNullOrEmpty(pf.SolvedFileName) = True Then
                  solvedName = pf.FileName
                Else
                  solvedName = pf.SolvedFileName
                End If

                Exit For
              ElseIf OptionRule.SolveRule(selOpts, pf.Rule) Then
                If String.IsNullOrEmpty(pf.SolvedFileName) = True Then
                  solvedName = pf.FileName
                Else
                  solvedName = pf.SolvedFileName
                End If

                Exit For
              End If
            End If
          Next

          If String.IsNullOrEmpty(solvedName) Then
            MessageBox.Show("No project file record found for '" & projectName & "' with selected options.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)

            solveProjWin.DataContext = Nothing
            Return Autodesk.Revit.UI.Result.Succeeded
          End If

        End If

        ' The target path is the solved folder, then "\", then the solved name, then
        ' SolvedExtension, then ".rvt".
        Dim newRvt = New FileInfo(solvedDir.FullName & "\" & solvedName & LotSpec.Common.LotSpecDefaults.SolvedExtension & ".rvt")

        Try
          Dim srcRvtFile = New FileInfo(srcFile)
          ' Overwrite is True, so solving again replaces the earlier copy. Any copy error is shown
          ' and the command stops.
          srcRvtFile.CopyTo(newRvt.FullName, True)
        Catch ex As Exception
          MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)

          solveProjWin.DataContext = Nothing
          Return Autodesk.Revit.UI.Result.Succeeded
        End Try

        Try
          'Save Opt Set selections and export options in user - overwrite if existstting file
          SolveDialog.SaveChoices(solveProjWin, selOpts)

          ' The export, mirror and routine flags are read from the closed dialog's properties and
          ' passed straight to the progress routine.
          ExtApp.thisApp.ShowSolveProjectProgress(commandData.Application, lspecFile, newRvt.FullName, selOpts, solveProjWin.ExportIFC, solveProjWin.ExportXray, solveProjWin.Mirror, solveProjWin.ExecuteRoutines)
        Catch ex As Exception
          MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)

          solveProjWin.DataContext = Nothing
          Return Autodesk.Revit.UI.Result.Succeeded
        End Try
      End If

      ' Clearing DataContext detaches the dialog from its bound data, just as the early exits do.
      solveProjWin.DataContext = Nothing
      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

End Namespace
