Imports System.IO
Imports System.Windows
Imports Autodesk.Revit.DB

Namespace Views
    ''' <summary>
    ''' Lists what the master set keeps for option sets that lotspec.xml no longer defines: views and
    ''' sheets and Revit link types tagged with such a set (MasterSetData), views whose link is tagged
    ''' with one, the sets' folders under OPTION SETS and OPTION SETS XRAY and their X-RAY files
    ''' (&lt;project&gt;-&lt;set code&gt;.xml in OPTION SETS XRAY). The checked items are deleted
    ''' (elements in one transaction).
    ''' </summary>
    Partial Public Class PurgeMasterSet
        ''' <summary>
        ''' One row of the list; Kind is "Sheet", "View", "Revit Link", "Folder" or "File", and
        ''' Purge_Click deletes a row through whichever of ElementId or Folder is set.
        ''' </summary>
        Public Class PurgeItem
            ''' <summary>
            ''' Every found item starts checked, so Purge deletes the whole list unless the user
            ''' unchecks rows.
            ''' </summary>
            Public Property IsChecked As Boolean = True
            Public Property Kind As String
            Public Property OptionSetCode As String
            Public Property Name As String
            ''' <summary>
            ''' Set only for views, sheets and link types and left Nothing for folders and files,
            ''' which is how Purge_Click keeps those out of the Revit delete.
            ''' </summary>
            Public Property ElementId As ElementId
            ''' <summary>The folder, or for Kind "File" the file, to delete.</summary>
            Public Property Folder As String
        End Class

        Private ReadOnly doc As Document
        Public Property Items As ObservableCollection(Of PurgeItem)
        Public Property Status As String = ""

        Public Sub New(doc As Document)
            InitializeComponent()
            Me.doc = doc
            RefreshItems()
        End Sub

        Private Sub RefreshItems()
            Dim items As New List(Of PurgeItem)
            Dim lspec = LotSpecDefaults.GetLotSpecXML(doc)
            ' Without the file there is no list of defined sets, so nothing is offered: Items ends
            ' up empty and only Status explains why.
            If Not File.Exists(lspec) Then
                Status = "No 'lotspec.xml' for this project, so no option set can be told unused."
            Else
                ' Codes compare ignoring case and duplicates collapse, so a tag, folder or file of
                ' "a1" counts as the defined set "A1".
                Dim codes As New HashSet(Of String)(LotSpecXml.GetOptSets(lspec).Select(Function(s) s.Code), StringComparer.OrdinalIgnoreCase)
                Dim activeId = doc.ActiveView?.Id
                ' Views and sheets (tagged, or holding a tagged link), then link types, of a set that is no longer defined.
                For Each elem As Element In New FilteredElementCollector(doc).OfClass(GetType(View)).Cast(Of Element).
                        Concat(New FilteredElementCollector(doc).OfClass(GetType(RevitLinkType)).Cast(Of Element))
                    ' The active view is never listed, so the purge never tries to delete the view
                    ' open in Revit.
                    If activeId IsNot Nothing AndAlso elem.Id = activeId Then Continue For
                    Dim code = MasterSetTools.GetMasterSetCode(doc, elem)
                    ' In Visual Basic = "" is also true for Nothing, so elements with no master
                    ' set code are skipped along with those of defined sets.
                    If code = "" OrElse codes.Contains(code) Then Continue For
                    ' ViewSheet is tested first because a sheet is also a View; anything that is
                    ' neither came from the link type collector.
                    items.Add(New PurgeItem With {.Kind = If(TypeOf elem Is ViewSheet, "Sheet", If(TypeOf elem Is View, "View", "Revit Link")),
                                                  .OptionSetCode = code, .Name = elem.Name, .ElementId = elem.Id})
                Next
                ' Folders of sets that are no longer defined.
                Dim projectDir = LotSpecDefaults.GetProjectDir(doc).FullName
                For Each category In {LotSpecDefaults.OptionSetsCategory, LotSpecDefaults.OptionSetsXrayCategory}
                    Dim dir As New DirectoryInfo(Path.Combine(projectDir, category))
                    If Not dir.Exists Then Continue For
                    For Each setDir In dir.GetDirectories().Where(Function(d) Not codes.Contains(d.Name))
                        items.Add(New PurgeItem With {.Kind = "Folder", .OptionSetCode = setDir.Name, .Name = Path.Combine(category, setDir.Name), .Folder = setDir.FullName})
                    Next
                    ' The scan for loose files runs only for OPTION SETS XRAY.
                    If category <> LotSpecDefaults.OptionSetsXrayCategory Then Continue For
                    For Each export In dir.GetFiles("*-*.xml")
                        Dim name = Path.GetFileNameWithoutExtension(export.Name)
                        ' A file is kept when its name ends with a hyphen and a defined code: with
                        ' "A1" defined, "Lot7-a1.xml" stays and "Lot7-B2.xml" is listed.
                        If codes.Any(Function(c) name.EndsWith("-" & c, StringComparison.OrdinalIgnoreCase)) Then Continue For
                        ' The code shown is the text after the last hyphen, "B2" for "Lot7-B2";
                        ' Folder holds the file path, and Kind "File" makes Purge_Click use
                        ' File.Delete on it.
                        items.Add(New PurgeItem With {.Kind = "File", .OptionSetCode = name.Substring(name.LastIndexOf("-"c) + 1), .Name = Path.Combine(category, export.Name), .Folder = export.FullName})
                    Next
                Next
                Status = If(items.Count = 0, "Nothing unused was found.", items.Count & " unused item(s) of option sets that 'lotspec.xml' no longer defines.")
            End If
            ' Kind sorts as text, so rows run File, Folder, Revit Link, Sheet, View, then by code
            ' and name within each.
            Me.Items = New ObservableCollection(Of PurgeItem)(items.OrderBy(Function(i) i.Kind).ThenBy(Function(i) i.OptionSetCode).ThenBy(Function(i) i.Name))
            ' Clearing DataContext before setting it again makes every binding read the new Items
            ' and Status.
            DataContext = Nothing
            DataContext = Me
        End Sub

        Private Sub Purge_Click(sender As Object, e As RoutedEventArgs)
            Dim chosen = Items.Where(Function(i) i.IsChecked).ToList
            If chosen.Count = 0 Then Return
            If MessageBox.Show("Delete " & chosen.Count & " item(s)? Folders are deleted with their files.", "LotSpec", MessageBoxButton.OKCancel, MessageBoxImage.Warning) <> MessageBoxResult.OK Then Return
            Dim failed As New List(Of String)
            ' doc.Delete takes an ICollection, so every element id is gathered for one delete
            ' call.
            Dim ids As ICollection(Of ElementId) = chosen.Where(Function(i) i.ElementId IsNot Nothing).Select(Function(i) i.ElementId).ToList
            If ids.Count > 0 Then
                ' If Delete throws, the transaction is disposed uncommitted and Revit rolls it
                ' back, so no chosen element is deleted; the message is recorded and the folder
                ' and file deletions still run.
                Try
                    Using t As New Transaction(doc, "Purge Master Set")
                        t.Start()
                        doc.Delete(ids)
                        t.Commit()
                    End Using
                Catch ex As Exception
                    failed.Add(ex.Message)
                End Try
            End If
            For Each item In chosen.Where(Function(i) i.Folder IsNot Nothing)
                Try
                    If item.Kind = "File" Then File.Delete(item.Folder) Else Directory.Delete(item.Folder, True)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    failed.Add(item.Name & ": " & ex.Message)
                End Try
            Next
            ' Refreshing before the message means rows that could not be deleted are still listed
            ' while the user reads why.
            RefreshItems()
            If failed.Count > 0 Then MessageBox.Show("Not everything could be purged:" & vbCrLf & String.Join(vbCrLf, failed), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Sub
    End Class
End Namespace
