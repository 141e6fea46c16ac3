' Stand-in for the Revit API (Autodesk.Revit.DB.Document): Revit is the host program and is not rebuilt.
' An in-memory element store with ids, deletion, transactions (changes outside a started
' transaction throw) and a small file model: Save writes a file that names a saved copy of the
' model, so copying that file and opening the copy gives a document with the same elements and ids.
Imports System.IO
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB.Events

Namespace Autodesk.Revit.DB
    Public Class Document
        Private Const FileMark As String = "LotSpec Revit stand-in model "
        Private Shared ReadOnly SavedModels As New Dictionary(Of String, Document)

        Private mCreate As Creation.Document
        Private ReadOnly episode As String = Guid.NewGuid().ToString()
        Private nextId As Integer = 1
        Private ReadOnly live As New SortedDictionary(Of Integer, Element)
        Private ReadOnly everAdded As New Dictionary(Of Integer, Element)
        Private defaultTypes As New Dictionary(Of ElementTypeGroup, ElementId)
        Friend Categories As New Dictionary(Of Integer, Category)
        Friend Worksets As New List(Of Workset)
        Friend OpenTransaction As Transaction
        Friend DocMacros As Macros.MacroManager
        Friend ReadOnly Warnings As New List(Of FailureMessage)

        Public Property PathName As String = ""
        Public Property IsModelInCloud As Boolean = False
        Public Property IsReadOnlyFile As Boolean
        ''' <summary>Stand-in: the central model's path; a document with one is workshared.</summary>
        Public Property CentralPath As String = ""
        Public Property OwnerFamily As Family
        Public Property ActiveView As View
        Public ReadOnly Property Application As Application
        Public ReadOnly Property Settings As Settings
        Public ReadOnly Property IsValidObject As Boolean = True

        ''' <summary>Stand-in: a new project document (with its ProjectInfo element) open in app.</summary>
        Public Sub New(Optional pathName As String = "", Optional app As Application = Nothing)
            Me.PathName = pathName
            Application = If(app, New Application())
            Application.Documents.Items.Add(Me)
            Settings = New Settings(Me)
            Attach(New ProjectInfo(), nextId, Nothing)
        End Sub

        ''' <summary>The file name of PathName without its extension.</summary>
        Public ReadOnly Property Title As String
            Get
                ' Revit's Title can keep the extension, depending on the Windows file-extension
                ' setting; Path.GetFileNameWithoutExtension here always strips it.
                Return Path.GetFileNameWithoutExtension(PathName)
            End Get
        End Property

        Public ReadOnly Property IsWorkshared As Boolean
            Get
                Return Not String.IsNullOrEmpty(CentralPath)
            End Get
        End Property

        Public ReadOnly Property ProjectInformation As ProjectInfo
            Get
                Return live.Values.OfType(Of ProjectInfo)().FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property Create As Creation.Document
            Get
                If mCreate Is Nothing Then mCreate = New Creation.Document(Me)
                Return mCreate
            End Get
        End Property

        Friend ReadOnly Property Elements As IEnumerable(Of Element)
            Get
                Return live.Values
            End Get
        End Property

#Region "Element store"
        Friend Sub EnsureModifiable()
            If Not IsValidObject Then Throw New InvalidOperationException("The document is closed.")
            If OpenTransaction Is Nothing Then Throw New InvalidOperationException("Attempt to modify the model outside of a transaction.")
        End Sub

        ''' <summary>Stand-in: adds an element (needs a started transaction) and returns its new id.</summary>
        Public Function AddElement(e As Element) As ElementId
            EnsureModifiable()
            If e.Document IsNot Nothing Then Throw New InvalidOperationException("The element is already in a document.")
            Return Attach(e, nextId, Nothing)
        End Function

        Private Function Attach(e As Element, id As Integer, uid As String) As ElementId
            e.Attach(Me, New ElementId(id), If(uid, episode & "-" & id.ToString("x8")))
            live(id) = e
            everAdded(id) = e
            nextId = Math.Max(nextId, id + 1)
            Return e.Id
        End Function

        Public Function GetElement(id As ElementId) As Element
            Dim e As Element = Nothing
            If id IsNot Nothing Then live.TryGetValue(id.IntegerValue, e)
            Return e
        End Function

        Public Function GetElement(ref As Reference) As Element
            Return GetElement(ref.ElementId)
        End Function

        Public Function GetElement(uniqueId As String) As Element
            Return live.Values.FirstOrDefault(Function(e) e.UniqueId = uniqueId)
        End Function

        Public Function Delete(id As ElementId) As ICollection(Of ElementId)
            Return Delete(New List(Of ElementId) From {id})
        End Function

        ''' <summary>Deletes the elements, those owned by deleted views and the instances of deleted types; returns every deleted id.</summary>
        Public Function Delete(ids As ICollection(Of ElementId)) As ICollection(Of ElementId)
            EnsureModifiable()
            If ids.Any(Function(i) GetElement(i) Is Nothing) Then Throw New ArgumentException("An element to delete does not exist in the document.")
            Dim deleted As New List(Of ElementId)
            Dim todo As New Queue(Of ElementId)(ids)
            Do While todo.Count > 0
                Dim e = GetElement(todo.Dequeue())
                If e Is Nothing Then Continue Do
                live.Remove(e.Id.IntegerValue)
                e.SetValid(False)
                deleted.Add(e.Id)
                ' Revit also deletes other dependents, such as hosted elements, tags and
                ' dimensions on deleted references. This stub cascades only to elements owned by a
                ' deleted view and to instances of a deleted type, repeating this for each element
                ' it deletes.
                For Each owned In live.Values.Where(Function(x) x.OwnerViewId = e.Id OrElse x.typeId = e.Id).ToList()
                    todo.Enqueue(owned.Id)
                Next
            Loop
            Return deleted
        End Function

        ''' <summary>Links a DWG file: a new CAD link type for it and an instance, owned by the view when ThisViewOnly.</summary>
        Public Function Link(file As String, options As DWGImportOptions, pDBView As View, ByRef linkedId As ElementId) As Boolean
            If Not IO.File.Exists(file) Then Throw New FileNotFoundException("The given file does not exist.", file)
            If options IsNot Nothing AndAlso options.ThisViewOnly AndAlso pDBView Is Nothing Then Throw New ArgumentNullException(NameOf(pDBView))
            ' Only ThisViewOnly is read from the options. Revit also applies placement, units,
            ' layers and colors, which this stub ignores.
            Dim t As New CADLinkType With {.LinkPath = file, .Name = Path.GetFileName(file)}
            AddElement(t)
            Dim ii As New ImportInstance With {.typeId = t.Id}
            If options IsNot Nothing AndAlso options.ThisViewOnly Then ii.OwnerViewId = pDBView.Id
            linkedId = AddElement(ii)
            Return True
        End Function

        Public Sub Regenerate()
            ' Revit recomputes geometry and parameters here; this stub only checks that a
            ' transaction is open and changes nothing.
            EnsureModifiable()
        End Sub

        Public Function GetDefaultElementTypeId(group As ElementTypeGroup) As ElementId
            Dim id As ElementId = Nothing
            Return If(defaultTypes.TryGetValue(group, id), id, ElementId.InvalidElementId)
        End Function

        Public Sub SetDefaultElementTypeId(group As ElementTypeGroup, id As ElementId)
            EnsureModifiable()
            ' Revit rejects an id that is not a valid type for the group; this stub stores any id.
            defaultTypes(group) = id
        End Sub

        ''' <summary>Posts a failure to the started transaction; it is processed when that transaction commits.</summary>
        Public Sub PostFailure(message As FailureMessage)
            EnsureModifiable()
            OpenTransaction.Failures.Add(message)
        End Sub

        ''' <summary>The warnings that committed transactions kept.</summary>
        Public Function GetWarnings() As IList(Of FailureMessage)
            Return Warnings.ToList()
        End Function

        Friend Function TakeSnapshot() As Dictionary(Of Integer, Element)
            Return live.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.Snapshot())
        End Function

        ''' <summary>Puts the store back as it was: changed elements get their old state, new ones become invalid.</summary>
        Friend Sub RestoreSnapshot(saved As Dictionary(Of Integer, Element))
            live.Clear()
            For Each kv In everAdded
                Dim s As Element = Nothing
                If saved.TryGetValue(kv.Key, s) Then
                    kv.Value.Restore(s)
                    live(kv.Key) = kv.Value
                Else
                    kv.Value.SetValid(False)
                End If
            Next
        End Sub
#End Region

#Region "Files"
        Public Function GetWorksharingCentralModelPath() As ModelPath
            Return If(IsWorkshared, New ModelPath(CentralPath), Nothing)
        End Function

        Public Sub Save()
            If String.IsNullOrEmpty(PathName) Then Throw New InvalidOperationException("The document has never been saved; use SaveAs.")
            If IsReadOnlyFile Then Throw New InvalidOperationException("The document is read-only.")
            WriteModel(PathName)
            ' Revit raises DocumentSaving before writing and DocumentSaved after; this stub raises
            ' only DocumentSaved, after writing the token file.
            Application.Controlled.OnDocumentSaved(New DocumentSavedEventArgs(Me))
        End Sub

        Public Sub SaveAs(filePath As String, options As SaveAsOptions)
            If File.Exists(filePath) AndAlso Not options.OverwriteExistingFile Then Throw New InvalidOperationException("The file already exists.")
            PathName = filePath
            WriteModel(filePath)
            ' Only DocumentSavedAs is raised here; Revit raises DocumentSavingAs first.
            Application.Controlled.OnDocumentSavedAs(New DocumentSavedAsEventArgs(Me))
        End Sub

        Public Sub SaveCloudModel()
            If Not IsModelInCloud Then Throw New InvalidOperationException("The document is not a cloud model.")
            If OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("A transaction is open.")
            ' Nothing is uploaded or written. Where Revit saves the model to the cloud, this stub
            ' only raises DocumentSaved.
            Application.Controlled.OnDocumentSaved(New DocumentSavedEventArgs(Me))
        End Sub

        Public Function Close(saveModified As Boolean) As Boolean
            ' Revit refuses to close the active document; this stub closes any document. When
            ' saveModified is True, Save's checks run first, so a never-saved or read-only
            ' document throws before it is removed.
            If saveModified Then Save()
            Application.Documents.Items.Remove(Me)
            _IsValidObject = False
            Return True
        End Function

        Private Sub WriteModel(filePath As String)
            If OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("A transaction is open.")
            Dim token = Guid.NewGuid().ToString()
            SyncLock SavedModels
                SavedModels(token) = CopyAs(filePath, New Application())
            End SyncLock
            File.WriteAllText(filePath, FileMark & token)
        End Sub

        ''' <summary>The saved model a stand-in file names, or Nothing when the file is not one.</summary>
        Friend Shared Function SavedModel(filePath As String) As Document
            If Not File.Exists(filePath) Then Return Nothing
            Dim text = File.ReadAllText(filePath)
            Dim d As Document = Nothing
            SyncLock SavedModels
                If text.StartsWith(FileMark) Then SavedModels.TryGetValue(text.Substring(FileMark.Length), d)
            End SyncLock
            Return d
        End Function

        ''' <summary>Opens a file written by Save/SaveAs (or a copy of one) as a new document in app.</summary>
        Friend Shared Function Open(filePath As String, app As Application) As Document
            Dim saved = SavedModel(filePath)
            If saved Is Nothing Then Throw New FileNotFoundException("Not a model file written by the stand-in.", filePath)
            Return saved.CopyAs(filePath, app)
        End Function

        ''' <summary>A copy of the whole model (same ids and unique ids) under another path.</summary>
        Private Function CopyAs(filePath As String, app As Application) As Document
            Dim d As New Document(filePath, app)
            d.live.Clear()
            d.everAdded.Clear()
            For Each e In live.Values
                d.Attach(e.CopyTo(d), e.Id.IntegerValue, e.UniqueId)
            Next
            d.nextId = nextId
            d.Categories = New Dictionary(Of Integer, Category)(Categories)
            d.defaultTypes = New Dictionary(Of ElementTypeGroup, ElementId)(defaultTypes)
            d.Worksets = New List(Of Workset)(Worksets)
            d.DocMacros = DocMacros
            d.CentralPath = CentralPath
            d.IsModelInCloud = IsModelInCloud
            Return d
        End Function

        ''' <summary>Writes one file per export call, listing the exported view ids.</summary>
        Private Function ExportFile(folder As String, name As String, ext As String, viewIds As IEnumerable(Of ElementId)) As Boolean
            ' Each Export writes a plain text file listing the view ids, one per line, where Revit
            ' writes a file in the real format. The options are ignored, apart from IFC's
            ' FilterViewId. The format's extension is appended when name lacks it.
            If Not name.EndsWith(ext, StringComparison.OrdinalIgnoreCase) Then name &= ext
            File.WriteAllLines(Path.Combine(folder, name), viewIds.Select(Function(i) i.ToString()))
            Return True
        End Function

        Public Function Export(folder As String, name As String, views As ICollection(Of ElementId), options As DWGExportOptions) As Boolean
            Return ExportFile(folder, name, ".dwg", views)
        End Function

        Public Function Export(folder As String, name As String, views As ViewSet, options As DWFExportOptions) As Boolean
            Return ExportFile(folder, name, ".dwf", views.ViewIds())
        End Function

        Public Function Export(folder As String, name As String, views As ViewSet, options As DWFXExportOptions) As Boolean
            Return ExportFile(folder, name, ".dwfx", views.ViewIds())
        End Function

        Public Function Export(folder As String, name As String, views As ViewSet, options As FBXExportOptions) As Boolean
            Return ExportFile(folder, name, ".fbx", views.ViewIds())
        End Function

        Public Function Export(folder As String, name As String, options As IFCExportOptions) As Boolean
            Return ExportFile(folder, name, ".ifc", {If(options.FilterViewId, ElementId.InvalidElementId)})
        End Function
#End Region
    End Class

    ''' <summary>The documents open in an application.</summary>
    Public Class DocumentSet
        Implements IEnumerable

        Friend ReadOnly Items As New List(Of Document)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>The elements handed to external commands; the add-in only names the type.</summary>
    Public Class ElementSet
    End Class

    Public Class ViewSet
        Implements IEnumerable

        Private ReadOnly items As New List(Of View)

        Public Sub Insert(v As View)
            items.Add(v)
        End Sub

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return items.Count = 0
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function

        Friend Function Copy() As ViewSet
            Dim c As New ViewSet()
            c.items.AddRange(items)
            Return c
        End Function

        Friend Function ViewIds() As IEnumerable(Of ElementId)
            Return items.Select(Function(v) v.Id)
        End Function
    End Class
End Namespace
