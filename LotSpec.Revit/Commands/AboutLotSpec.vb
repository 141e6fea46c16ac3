' Ribbon command handlers. Each class implements IExternalCommand, so Revit calls its Execute when
' the bound button is pressed, and every Return in them gives Result.Succeeded; problems are shown
' in message boxes rather than returned as failures. PurgeMasterSet and SolveHistory first check
' IsLotSpecAvailable, using element 0 of its result to decide whether to go on and element 1 as
' the text shown when they stop. Shared state lives on ExtApp.thisApp: commands show dockable
' panes by fixed ids, then call RefreshAll on the pane objects held there or hand off to its Show
' methods.
Option Explicit On

Imports System.ComponentModel
Imports System.Windows
Imports Autodesk.Revit
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

Imports LotSpec.Revit.Views

Namespace Commands
  ''' <summary>
  ''' Read-only mode fits here because the command only reads version info, shows a dialog and
  ''' toggles ribbon and pane visibility.
  ''' </summary>
  <Transaction(TransactionMode.ReadOnly)>
  Public Class AboutLotSpec
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Result Implements IExternalCommand.Execute
      Dim ver As String = ""

      ' Beta builds show the file version from the assembly's file metadata as is; release builds
      ' use the assembly version with its last component dropped.
      If My.Settings.IsBeta Then
        Dim assem As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim fvi As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(assem.Location())
        ver = fvi.FileVersion
      Else
        ver = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString
        ver = ver.Substring(0, ver.LastIndexOf("."))
      End If

      ' The dialog gets shared state from ExtApp.thisApp plus the version string computed above;
      ' its IsValid is read only after it closes.
      Dim frm As LotSpec.Common.Views.About = New LotSpec.Common.Views.About(ExtApp.thisApp.lv, ver, ExtApp.thisApp.QlmSettingsFilePath, ExtApp.thisApp.ReleaseNotesURL, True)
      frm.ShowDialog()

      ' When the dialog reports IsValid as False, every panel on the LotSpec ribbon tab is
      ' disabled and the options pane is hidden.
      If frm.IsValid = False Then
        Dim app As UIApplication = commandData.Application
        For Each rpan As RibbonPanel In app.GetRibbonPanels("LotSpec")
          rpan.Enabled = False
        Next


        ' Same pane id that EditOptions shows, so this hides the pane that command opens.
        Dim diPane As DockablePaneId = New DockablePaneId(New Guid("{7DC8BDC3-769B-4C09-98AE-CE480F222995}"))
        Dim dp As DockablePane = commandData.Application.GetDockablePane(diPane)

        dp.Hide()
      End If

      Return Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' Manual mode: Revit opens no transaction for this command, so any document change made while
  ''' saving needs a transaction started by the code it calls.
  ''' </summary>
  <Transaction(TransactionMode.Manual)>
  Public Class EditCloudModelSettings
    Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData,
                            ByRef message As String,
                            ByVal elements As Autodesk.Revit.DB.ElementSet) _
                            As Result _
                            Implements IExternalCommand.Execute

      Dim app As UIApplication = commandData.Application
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      Dim vi As Views.CloudModelSettings = New Views.CloudModelSettings()
      ' The dialog is pre-filled with the stored app-wide workspace location and the per-document
      ' folder read through LotSpecProjectFolderSchema, so cancelling leaves both as they were.
      vi.WorkspaceLocation = SettingTools.GetAppSetting("WorkspaceLocation")
      vi.ProjectFolder = SettingTools.GetGeneralProjectSetting(doc, MySchemas.LotSpecProjectFolderSchema())

      ' Owning the WPF window by Revit's main window keeps the dialog above Revit.
      Dim windowInteropHelper As New System.Windows.Interop.WindowInteropHelper(vi)
      windowInteropHelper.Owner = app.MainWindowHandle

      ' ShowDialog returns a nullable Boolean; only True saves, while False and Nothing both skip
      ' the save and the refresh.
      If vi.ShowDialog() Then
        'Save Settings
        Try
          ' Both saves share one Try, so if the app setting fails the project setting is not
          ' written; the error is shown and the options pane is refreshed anyway.
          SaveAppSetting("WorkspaceLocation", vi.WorkspaceLocation)
          SaveGeneralProjectSetting(doc, MySchemas.LotSpecProjectFolderSchema(), vi.ProjectFolder)
        Catch ex As Exception
          MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        ExtApp.thisApp.dpEditOptions.RefreshAll()
      End If

      Return Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' Read-only: it only shows and refreshes a pane.
  ''' </summary>
  <Transaction(TransactionMode.ReadOnly)>
  Public Class EditOptions
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Result Implements IExternalCommand.Execute

      ' The id must match the one the pane was registered under for GetDockablePane to find it.
      Dim diPane As DockablePaneId = New DockablePaneId(New Guid("{7DC8BDC3-769B-4C09-98AE-CE480F222995}"))
      Dim dp As DockablePane = commandData.Application.GetDockablePane(diPane)

      dp.Show()

      ' RefreshAll runs on every press, even when the pane was already visible.
      ExtApp.thisApp.dpEditOptions.RefreshAll()

      Return Result.Succeeded
    End Function
  End Class

  <Transaction(TransactionMode.Manual)>
  Public Class PurgeMasterSet
    Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Result Implements IExternalCommand.Execute

      Dim app As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
      Dim uidoc As Autodesk.Revit.UI.UIDocument = commandData.Application.ActiveUIDocument
      Dim uiApp As UIApplication = uidoc.Application
      Dim doc As Document = uidoc.Document

      ' The result is used as a pair: element 0 is tested against False and element 1 is the
      ' message shown when it is.
      Dim availability = IsLotSpecAvailable(doc)

      If availability(0) = False Then
        MessageBox.Show(availability(1), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
        Return Result.Succeeded
      End If

      Dim directory As IO.DirectoryInfo = LotSpecDefaults.GetProjectDir(doc)
      ' The window receives the document and does the purge work itself; this command only gates
      ' and shows it.
      Dim frm As Views.PurgeMasterSet = New Views.PurgeMasterSet(doc)

      Dim windowInteropHelper As New System.Windows.Interop.WindowInteropHelper(frm)
      windowInteropHelper.Owner = uiApp.MainWindowHandle

      frm.ShowDialog()

      Return Result.Succeeded
    End Function
  End Class

  <Transaction(TransactionMode.ReadOnly)>
  Public Class QuickSheets
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Result Implements IExternalCommand.Execute

      ' A different pane id from the options pane; RefreshAll on dpQuickSheets runs after every
      ' Show.
      Dim paneId As DockablePaneId = New DockablePaneId(New Guid("{f70319dd-3462-4f3b-b6c2-618ede4c1e83}"))
      Dim DP As DockablePane = commandData.Application.GetDockablePane(paneId)

      DP.Show()

      ExtApp.thisApp.dpQuickSheets.RefreshAll()

      Return Result.Succeeded
    End Function
  End Class

  <Transaction(TransactionMode.Manual)>
  Public Class ReloadProjectFileLinks
    Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Result Implements IExternalCommand.Execute

      Dim app As UIApplication = commandData.Application
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      ' The project files listed in the document's LotSpec XML decide which links get reloaded.
      Dim LotSpecXML = LotSpecDefaults.GetLotSpecXML(doc)
      Dim projectFiles = SettingTools.GetProjectFiles(LotSpecXML)

      ' Entries with no SolvedFileName take FileName, so the second match test below has a base
      ' name for every entry.
      For Each pf As Models.ProjectFile In projectFiles
        If String.IsNullOrEmpty(pf.SolvedFileName) Then
          pf.SolvedFileName = pf.FileName
        End If
      Next

      ' Collecting link types rather than instances reloads each linked file once, however many
      ' times it is placed.
      Dim fec As New FilteredElementCollector(doc)
      fec.OfClass(GetType(RevitLinkType))
      For Each RLT As Autodesk.Revit.DB.RevitLinkType In fec
        ' Only top-level links pointing at an external file are checked; nested links are skipped.
        If RLT.IsExternalFileReference AndAlso RLT.IsNestedLink = False Then
          Dim ls = ModelPathUtils.ConvertModelPathToUserVisiblePath((RLT.GetExternalFileReference.GetAbsolutePath))
          ' Case-insensitive match of the link's file name without extension against FileName, or
          ' against SolvedFileName with LotSpecDefaults.SolvedExtension appended; a link file
          ' LOT12.rvt matches an entry whose FileName is lot12 through the first test.
          Dim matchingFiles = projectFiles.Where(Function(pfTmp) pfTmp.FileName.ToLower = System.IO.Path.GetFileNameWithoutExtension(ls).ToLower OrElse
                                                (pfTmp.SolvedFileName & LotSpec.Common.LotSpecDefaults.SolvedExtension).ToLower = System.IO.Path.GetFileNameWithoutExtension(ls).ToLower)

          ' Each failure is reported on its own and the loop moves to the next link; a result
          ' other than LinkLoaded shows its LoadResult name, an exception shows only the path.
          If matchingFiles.Count > 0 Then
            Try
              Dim res = RLT.Reload()
              If res.LoadResult <> LinkLoadResultType.LinkLoaded Then
                MessageBox.Show($"Unable to reload {ls}." & vbNewLine & vbNewLine & res.LoadResult.ToString, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
              End If
            Catch ex As Exception
              MessageBox.Show($"Unable to reload {ls}.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End Try
          End If
        End If
      Next


      Return Result.Succeeded
    End Function
  End Class

  <Transaction(TransactionMode.Manual)>
  Public Class UpdateRelativeLinkPaths
    Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Result Implements IExternalCommand.Execute

      Dim app As UIApplication = commandData.Application
      Dim uidoc As UIDocument = app.ActiveUIDocument
      Dim rvtApp As Autodesk.Revit.ApplicationServices.Application = app.Application
      Dim doc As Document = uidoc.Document

      ' Works on a chosen .rvt file on disk, not the active document: that file's transmission
      ' data is read, edited and written back.
      Dim fileDialog As New Microsoft.Win32.OpenFileDialog()
      fileDialog.Filter = "Project Files (*.rvt)|*.rvt"
      If fileDialog.ShowDialog() = True Then
        Dim rvtLinkModelPath As ModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(fileDialog.FileName)
        Dim rvtTData As TransmissionData = TransmissionData.ReadTransmissionData(rvtLinkModelPath)
        Dim vssg As String = ""
        Try
          ' ReadTransmissionData gives Nothing for a file with no transmission data, which is
          ' reported instead of edited.
          If rvtTData IsNot Nothing Then
            Dim extRefIds As System.Collections.Generic.ICollection(Of ElementId) = rvtTData.GetAllExternalFileReferenceIds
            For Each extRefId As ElementId In extRefIds
              Dim extRef As ExternalFileReference = rvtTData.GetLastSavedReferenceData(extRefId)
              If extRef.ExternalFileReferenceType = ExternalFileReferenceType.RevitLink Then
                ' Only Revit links stored with a Relative path type are rewritten; other reference
                ' types and absolute links keep their data.
                If extRef.PathType = PathType.Relative Then
                  Dim ls = ModelPathUtils.ConvertModelPathToUserVisiblePath((extRef.GetAbsolutePath))
                  Dim newPath = LotSpec.Common.Tools.GetRelativePath(ls, fileDialog.FileName)
                  ' The new path, from Tools.GetRelativePath against the chosen file, stays
                  ' Relative, and the final True asks for the link to be loaded.
                  rvtTData.SetDesiredReferenceData(extRefId, New FilePath(newPath), PathType.Relative, True)
                End If
              End If
            Next
            ' Flagged as transmitted only after every reference is updated, just before the
            ' write-back.
            rvtTData.IsTransmitted = True

            TransmissionData.WriteTransmissionData(rvtLinkModelPath, rvtTData)
          Else
            MessageBox.Show("The document does not have any transmission data.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
          End If
        Catch ex As Exception
          MessageBox.Show(ex.Message, "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
      End If

      Return Result.Succeeded
    End Function
  End Class

  <Transaction(TransactionMode.ReadOnly)>
  Public Class OptionBrowser
    Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Result Implements IExternalCommand.Execute
      ' All display logic is in ExtApp.thisApp.ShowOptionBrowser; no availability check runs here.
      ExtApp.thisApp.ShowOptionBrowser(commandData.Application)

      Return Result.Succeeded
    End Function
  End Class

  <Transaction(TransactionMode.ReadOnly)>
  Public Class SolveHistory
    Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Result Implements IExternalCommand.Execute

      Dim app As UIApplication = commandData.Application
      Dim application As Autodesk.Revit.ApplicationServices.Application = commandData.Application.Application
      Dim document As Document = commandData.Application.ActiveUIDocument.Document

      ' Same pair-shaped check as PurgeMasterSet; the history is shown only when element 0 is not
      ' False.
      Dim availability = IsLotSpecAvailable(document)

      If availability(0) = False Then
        MessageBox.Show(availability(1), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
        Return Result.Succeeded
      End If

      ExtApp.thisApp.ShowSolveHistory(commandData.Application)

      Return Result.Succeeded
    End Function
  End Class

End Namespace
