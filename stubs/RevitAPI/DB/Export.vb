' Stand-in for the Revit API (export and save options, model paths, external file references and
' transmission data). Options only carry their settings; Document.Export writes a file per call.
' Transmission data is read from a model file written by the stand-in (its link types) and kept
' per path once written; opening a model does not apply it.
Imports System.IO

Namespace Autodesk.Revit.DB
    Public Class ACADExportOptions
        Public Property LineScaling As LineScaling
    End Class

    Public Class DWGExportOptions
        Inherits ACADExportOptions

        ''' <summary>The options of the export setup with this name, or Nothing when the document has none.</summary>
        Public Shared Function GetPredefinedOptions(doc As Document, setupName As String) As DWGExportOptions
            If Not doc.Elements.Any(Function(e) e.Name = setupName) Then Return Nothing
            Return New DWGExportOptions()
        End Function
    End Class

    Public Class DWGImportOptions
        Public Property ThisViewOnly As Boolean
        Public Property Placement As ImportPlacement = ImportPlacement.Centered
    End Class

    ''' <summary>A DWG export setup of the document (its name is the setup name).</summary>
    Public Class ExportDWGSettings
        Inherits Element
    End Class

    Public Class DWFExportOptions
        Public Property MergedViews As Boolean
    End Class

    Public Class DWFXExportOptions
        Inherits DWFExportOptions
    End Class

    Public Class IFCExportOptions
        Public Property FileVersion As IFCVersion
        Public Property SpaceBoundaryLevel As Integer
        Public Property WallAndColumnSplitting As Boolean
        Public Property FilterViewId As ElementId

        ''' <summary>Checks the named option; the stand-in's export reads no named option, so it is not kept.</summary>
        Public Sub AddOption(name As String, value As String)
            If String.IsNullOrEmpty(name) OrElse value Is Nothing Then Throw New ArgumentException("An IFC option needs a name and a value.")
        End Sub
    End Class

    Public Class FBXExportOptions
    End Class

    Public Class SaveAsOptions
        Public Property OverwriteExistingFile As Boolean
    End Class

    Public Class ModelPath
        Friend ReadOnly Path As String

        Friend Sub New(path As String)
            Me.Path = path
        End Sub
    End Class

    Public Class FilePath
        Inherits ModelPath

        Public Sub New(path As String)
            MyBase.New(path)
        End Sub
    End Class

    Public Class ModelPathUtils
        Public Shared Function ConvertModelPathToUserVisiblePath(path As ModelPath) As String
            Return path.Path
        End Function

        Public Shared Function ConvertUserVisiblePathToModelPath(path As String) As ModelPath
            Return New FilePath(path)
        End Function
    End Class

    Public Class ExternalFileReference
        Private ReadOnly filePath As String
        Public ReadOnly Property ExternalFileReferenceType As ExternalFileReferenceType
        Public ReadOnly Property PathType As PathType

        Friend Sub New(filePath As String, type As ExternalFileReferenceType, pathType As PathType)
            Me.filePath = filePath
            ExternalFileReferenceType = type
            Me.PathType = pathType
        End Sub

        Public Function GetAbsolutePath() As ModelPath
            Return New ModelPath(filePath)
        End Function
    End Class

    ''' <summary>A model file's external references as last saved.</summary>
    Public Class TransmissionData
        Private Shared ReadOnly Written As New Dictionary(Of String, TransmissionData)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly lastSaved As New Dictionary(Of ElementId, ExternalFileReference)
        Private ReadOnly desired As New Dictionary(Of ElementId, ExternalFileReference)
        Public Property IsTransmitted As Boolean

        ''' <summary>Nothing when the file is not a model the stand-in wrote.</summary>
        Public Shared Function ReadTransmissionData(path As ModelPath) As TransmissionData
            SyncLock Written
                If Written.ContainsKey(path.Path) Then Return Written(path.Path)
            End SyncLock
            Dim model = Document.SavedModel(path.Path)
            If model Is Nothing Then Return Nothing
            Dim data As New TransmissionData
            For Each link In model.Elements.OfType(Of LinkTypeBase)().Where(Function(l) l.IsExternalFileReference())
                data.lastSaved(link.Id) = link.GetExternalFileReference()
            Next
            Return data
        End Function

        Public Shared Sub WriteTransmissionData(path As ModelPath, data As TransmissionData)
            If Not File.Exists(path.Path) Then Throw New FileNotFoundException("The model file does not exist.", path.Path)
            SyncLock Written
                Written(path.Path) = data
            End SyncLock
        End Sub

        Public Function GetAllExternalFileReferenceIds() As ICollection(Of ElementId)
            Return lastSaved.Keys.ToList()
        End Function

        Public Function GetLastSavedReferenceData(id As ElementId) As ExternalFileReference
            Return lastSaved(id)
        End Function

        ''' <summary>The data the reference takes when the model is next opened (WriteTransmissionData keeps it).</summary>
        Public Sub SetDesiredReferenceData(id As ElementId, path As ModelPath, pathType As PathType, shouldLoad As Boolean)
            If Not lastSaved.ContainsKey(id) Then Throw New ArgumentException("id is not an external file reference of the model.")
            desired(id) = New ExternalFileReference(path.Path, lastSaved(id).ExternalFileReferenceType, pathType)
        End Sub

        ''' <summary>The desired data set for id, else its last saved data.</summary>
        Public Function GetDesiredReferenceData(id As ElementId) As ExternalFileReference
            Dim r As ExternalFileReference = Nothing
            Return If(desired.TryGetValue(id, r), r, lastSaved(id))
        End Function
    End Class
End Namespace
