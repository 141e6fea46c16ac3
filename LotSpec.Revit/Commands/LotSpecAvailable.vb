' Decides whether LotSpec ribbon buttons are enabled: each class implements
' IExternalCommandAvailability, which Revit queries to enable or grey out the button bound to it.
' Most classes start from the shared IsAvailable check, then add conditions on the active view or
' on editor and progress fields held by ExtApp.thisApp, keeping the button off while any such
' field is set. A few repeat only part of that check so cloud, local or otherwise excluded
' documents are allowed. Each check returns False as soon as one condition fails, with null guards
' placed before anything that reads the document.
Option Explicit On
Option Strict On

Imports Autodesk.Revit
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExternalService
Imports Autodesk.Revit.UI

Namespace Commands
  Public Module LotSpecAvailable
    ''' <summary>
    ''' True only for a saved project document, not a family, in the active UI, for which
    ''' GetSolvedProjectOptions returns Nothing.
    ''' </summary>
    Public Function IsAvailable(ui As UIApplication) As Boolean
      Dim uidoc As Autodesk.Revit.UI.UIDocument = ui.ActiveUIDocument

      ' No active document, such as when nothing is open; testing this first keeps later lines
      ' from reading through Nothing.
      If uidoc Is Nothing Then Return False

      Dim doc As Autodesk.Revit.DB.Document = uidoc.Document

      ' OwnerFamily is set only in family documents, so this rules out the family editor.
      If Not (doc.OwnerFamily Is Nothing) Then Return False

      ' An empty PathName means the project has never been saved.
      If String.IsNullOrEmpty(doc.PathName) Then Return False

      ' A document for which GetSolvedProjectOptions returns anything is excluded from every
      ' button gated through IsAvailable.
      If GetSolvedProjectOptions(doc) IsNot Nothing Then Return False

      Return True
    End Function
  End Module

  ''' <summary>
  ''' Enabled only for saved project documents stored in the cloud; ManageLinkPathsAvailability
  ''' covers the opposite case.
  ''' </summary>
  Public Class CloudModelSettingsAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      Dim uidoc As Autodesk.Revit.UI.UIDocument = ui.ActiveUIDocument

      If uidoc Is Nothing Then Return False

      Dim doc As Autodesk.Revit.DB.Document = uidoc.Document

      If Not (doc.OwnerFamily Is Nothing) Then Return False

      If Not doc.IsModelInCloud Then Return False

      If String.IsNullOrEmpty(doc.PathName) Then Return False

      Return True
    End Function
  End Class

  Public Class ManageLinkPathsAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      Dim uidoc As Autodesk.Revit.UI.UIDocument = ui.ActiveUIDocument

      If uidoc Is Nothing Then Return False

      Dim doc As Autodesk.Revit.DB.Document = uidoc.Document

      If Not (doc.OwnerFamily Is Nothing) Then Return False

      ' Local models only; unlike the other checks there is no PathName test, so an unsaved
      ' project still enables the button.
      If doc.IsModelInCloud Then Return False

      Return True
    End Function
  End Class

  ''' <summary>
  ''' Same as IsAvailable without the GetSolvedProjectOptions test, so the button stays on in
  ''' documents that test excludes.
  ''' </summary>
  Public Class SettingsAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      Dim uidoc As Autodesk.Revit.UI.UIDocument = ui.ActiveUIDocument

      If uidoc Is Nothing Then Return False

      Dim doc As Autodesk.Revit.DB.Document = uidoc.Document

      If Not (doc.OwnerFamily Is Nothing) Then Return False

      If String.IsNullOrEmpty(doc.PathName) Then Return False

      Return True
    End Function
  End Class

  ''' <summary>
  ''' Wraps IsAvailable for buttons that need nothing more.
  ''' </summary>
  Public Class LotSpecAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      Return True
    End Function
  End Class

  Public Class IntAutoDimAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      ' Returns False in every context, so the bound button is always disabled.
      Return False
    End Function
  End Class

  Public Class ExtOpeningAutoDimAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      ' The button stays off while EditExtOpeningAutoDim holds a value; the Object, Transform,
      ' Property and Text option checks below follow the same pattern with their own fields.
      If Not ExtApp.thisApp.EditExtOpeningAutoDim Is Nothing Then Return False

      Return True
    End Function
  End Class
  Public Class ObjectOptionAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      If Not ExtApp.thisApp.EditObjectOpt Is Nothing Then Return False

      Return True
    End Function
  End Class

  Public Class TransformOptionAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      If Not ExtApp.thisApp.EditTransformOpt Is Nothing Then Return False

      Return True
    End Function
  End Class

  Public Class PropertyOptionAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      If Not ExtApp.thisApp.EditPropertyOpt Is Nothing Then Return False

      Return True
    End Function
  End Class

  Public Class TextOptionAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      If Not ExtApp.thisApp.EditTextOpt Is Nothing Then Return False

      Return True
    End Function
  End Class

  Public Class InPlaceOptionLabelsAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      ' ActiveUIDocument is not Nothing here because IsAvailable has already passed.
      Dim vi As Autodesk.Revit.DB.View = ui.ActiveUIDocument.ActiveView

      ' Accepts 3D, drafting, plan, section and sheet views; any other view class turns the button
      ' off.
      If TypeOf (vi) Is Autodesk.Revit.DB.View3D OrElse
        TypeOf (vi) Is Autodesk.Revit.DB.ViewDrafting OrElse
        TypeOf (vi) Is Autodesk.Revit.DB.ViewPlan OrElse
        TypeOf (vi) Is Autodesk.Revit.DB.ViewSection OrElse
        TypeOf (vi) Is Autodesk.Revit.DB.ViewSheet Then
        Return True
      Else
        Return False
      End If
    End Function
  End Class

  Public Class LocationOptionAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      ' Location, scope box and displace-label buttons all need a plan view as the active view.
      If TypeOf (ui.ActiveUIDocument.ActiveView) Is Autodesk.Revit.DB.ViewPlan Then Return True

      Return False
    End Function
  End Class

  Public Class ScopeBoxOptionAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      ' The editor field is tested before the view, so an open scope box edit disables this button
      ' in every view.
      If Not ExtApp.thisApp.EditScopeBoxOpt Is Nothing Then Return False

      If TypeOf (ui.ActiveUIDocument.ActiveView) Is Autodesk.Revit.DB.ViewPlan Then Return True

      Return False
    End Function
  End Class

  Public Class DisplaceOptionLabelsAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      If TypeOf (ui.ActiveUIDocument.ActiveView) Is Autodesk.Revit.DB.ViewPlan Then Return True

      Return False
    End Function
  End Class

  Public Class SolveViewAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      ' Off during a scope box edit, a project solve or an option-set solve.
      If Not ExtApp.thisApp.EditScopeBoxOpt Is Nothing Then Return False

      If Not ExtApp.thisApp.SolveProjectProgress Is Nothing Then Return False

      If Not ExtApp.thisApp.SolveOptionSetsProgress Is Nothing Then Return False

      ' TryCast yields Nothing for any view that is not a plan, which turns the button off.
      Dim vp As ViewPlan = TryCast(ui.ActiveUIDocument.ActiveView, Autodesk.Revit.DB.ViewPlan)
      If vp Is Nothing Then Return False

      Return True
    End Function
  End Class

  Public Class SolveProjectAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      ' When the project or system browser has focus the active view is that browser, so the
      ' button stays off until a model view is active.
      If ui.ActiveUIDocument.ActiveView.ViewType = ViewType.ProjectBrowser OrElse ui.ActiveUIDocument.ActiveView.ViewType = ViewType.SystemBrowser Then Return False

      If Not ExtApp.thisApp.EditScopeBoxOpt Is Nothing Then Return False

      ' A scope box edit or any of the three solve progress fields being set blocks a new project
      ' solve.
      If Not ExtApp.thisApp.SolveProjectProgress Is Nothing Then Return False

      If Not ExtApp.thisApp.SolveMultipleProjectsProgress Is Nothing Then Return False

      If Not ExtApp.thisApp.SolveOptionSetsProgress Is Nothing Then Return False

      Return True
    End Function
  End Class

  Public Class SolvePreviewAvailability
    Implements Autodesk.Revit.UI.IExternalCommandAvailability
    Public Function IsCommandAvailable(ui As UIApplication, cs As CategorySet) As Boolean Implements Autodesk.Revit.UI.IExternalCommandAvailability.IsCommandAvailable
      If Not LotSpecAvailable.IsAvailable(ui) Then Return False

      Dim uidoc As Autodesk.Revit.UI.UIDocument = ui.ActiveUIDocument
      If uidoc Is Nothing Then Return False

      Dim doc As Autodesk.Revit.DB.Document = uidoc.Document
      ' Workshared documents are excluded here; neither SolveViewAvailability nor
      ' SolveProjectAvailability has this test.
      If doc.IsWorkshared Then Return False

      If ui.ActiveUIDocument.ActiveView.ViewType = ViewType.ProjectBrowser OrElse ui.ActiveUIDocument.ActiveView.ViewType = ViewType.SystemBrowser Then Return False

      If Not ExtApp.thisApp.EditScopeBoxOpt Is Nothing Then Return False

      If Not ExtApp.thisApp.SolveProjectProgress Is Nothing Then Return False

      If Not ExtApp.thisApp.SolveOptionSetsProgress Is Nothing Then Return False

      Return True
    End Function
  End Class
End Namespace
