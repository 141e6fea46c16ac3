Imports System.Runtime.CompilerServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit

' ExtApp.thisApp and the stand-in's session, selection and TaskDialog records are process-wide.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A test's own temp folder, deleted after it.</summary>
Public MustInherit Class TempFolderTest
    Implements IDisposable

    Protected ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "lotspec-" & Guid.NewGuid().ToString("N"))

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
    End Sub
End Class

''' <summary>
''' A project in a temp folder, built in memory through the Revit stand-in, with its lotspec.xml
''' (groups LOT: A1, A2 and GAR: G2, G3) beside it. Shared by the tests that run the add-in's code.
''' </summary>
Public MustInherit Class ModelTest
    Inherits TempFolderTest

    ' Built-in parameters the stand-in does not name: Comments, a scope box's name, a reference plane's scope box.
    Protected Const Comments As BuiltInParameter = CType(-1010106, BuiltInParameter)
    Protected Const ScopeBoxName As BuiltInParameter = CType(-1012205, BuiltInParameter)
    Protected Const PlaneScopeBox As BuiltInParameter = CType(-1012201, BuiltInParameter)

    Protected ReadOnly doc As New Document(Path.Combine(dir, "Master.rvt"))
    Protected ReadOnly sel As Autodesk.Revit.UI.Selection.Selection = New UIDocument(doc).Selection
    Protected ReadOnly lspec As String = Path.Combine(dir, "lotspec.xml")

    Protected Sub New()
        Directory.CreateDirectory(dir)
        Call New XDocument(New XElement("LotSpec",
            New XElement("OptionGroups",
                New XElement("OptionGroup", New XAttribute("Code", "LOT"), New XAttribute("Name", "Lot"),
                    New XElement("Option", New XAttribute("Code", "A1"), New XAttribute("Name", "Lot A1")),
                    New XElement("Option", New XAttribute("Code", "A2"), New XAttribute("Name", "Lot A2"))),
                New XElement("OptionGroup", New XAttribute("Code", "GAR"), New XAttribute("Name", "Garage"),
                    New XElement("Option", New XAttribute("Code", "G2"), New XAttribute("Name", "Garage 2")),
                    New XElement("Option", New XAttribute("Code", "G3"), New XAttribute("Name", "Garage 3")))),
            New XElement("OptionSets",
                New XElement("OptionSet", New XAttribute("Code", "S1"), New XAttribute("Name", "Set 1"), New XAttribute("Default", "true"),
                    New XElement("Option", New XAttribute("Code", "A1"))),
                New XElement("OptionSet", New XAttribute("Code", "S2"), New XAttribute("Name", "Set 2"),
                    New XElement("Option", New XAttribute("Code", "A2")))))).Save(lspec)
    End Sub

    Public Overrides Sub Dispose()
        ExtApp.thisApp = Nothing
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Sets ExtApp.thisApp as OnStartup does once the licence passes, with a new SolveLog in sl.
    ''' ExtApp's constructor loads WPF, which does not run here, so the instance is made without it.
    ''' </summary>
    Protected Sub StartApp()
        ExtApp.thisApp = CType(RuntimeHelpers.GetUninitializedObject(GetType(ExtApp)), ExtApp)
        ExtApp.thisApp.sl = New Models.SolveLog(SolveRequest.None)
    End Sub

    ''' <summary>Attaches ExtApp.CheckWarnings to the application's FailuresProcessing, as OnStartup does.</summary>
    Protected Sub AttachCheckWarnings()
        Dim ca As New Autodesk.Revit.ApplicationServices.ControlledApplication(doc.Application)
        Dim check = GetType(ExtApp).GetMethod("CheckWarnings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        AddHandler ca.FailuresProcessing, CType(check.CreateDelegate(GetType(EventHandler(Of Events.FailuresProcessingEventArgs)), ExtApp.thisApp), EventHandler(Of Events.FailuresProcessingEventArgs))
    End Sub

    Protected Sub Edit(change As Action)
        Using t As New Transaction(doc, "Test")
            t.Start()
            change()
            t.Commit()
        End Using
    End Sub

    Protected Function Add(Of T As Element)(e As T) As T
        Edit(Sub() doc.AddElement(e))
        Return e
    End Function

    Protected Function AddBox(cat As BuiltInCategory, x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Element
        Dim e As New Element With {.Box = New BoundingBoxXYZ With {.Min = New XYZ(x0, y0, 0), .Max = New XYZ(x1, y1, 10)}}
        e.SetCategory(cat)
        Return Add(e)
    End Function

    Protected Function AddPlane(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As ReferencePlane
        Return Add(New ReferencePlane With {.BubbleEnd = New XYZ(x0, y0, 0), .FreeEnd = New XYZ(x1, y1, 0)})
    End Function

    ''' <summary>Saves an object option with rule on elems (added first if new), as the Object Option window does; gives the first.</summary>
    Protected Function Tagged(Of T As Element)(rule As String, ParamArray elems As T()) As T
        Dim opt As New Models.ObjectOpt With {.Rule = rule}
        For Each e In elems
            If e.Document Is Nothing Then Add(e)
            opt.Elems.Add(e)
        Next
        ProjectTools.SaveObjectOptions(doc, opt)
        Return elems(0)
    End Function

    Protected Function Run(cmd As IExternalCommand) As Result
        Return cmd.Execute(New ExternalCommandData(New UIApplication(doc)), "", Nothing)
    End Function
End Class
