' Stand-in for the Revit API (Autodesk.Revit.ApplicationServices.Application and
' ControlledApplication): the open documents, the events documents raise, and opening model files
' written by the stand-in (Document.Save / SaveAs).
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events

Namespace Autodesk.Revit.ApplicationServices
    Public Class Application
        Public ReadOnly Property Documents As New DocumentSet
        ''' <summary>Revit's shortest allowed curve length, in feet.</summary>
        Public ReadOnly Property ShortCurveTolerance As Double = Curve.ShortCurveTolerance
        Public Property RecordingJournalFilename As String = ""
        ''' <summary>Where this application's documents raise their events.</summary>
        Friend Controlled As ControlledApplication
        Friend AppMacros As Macros.MacroManager

        Public Sub New()
            Controlled = New ControlledApplication(Me)
        End Sub

        ''' <summary>The open document with this path, or the model file opened as a new document.</summary>
        Public Function OpenDocumentFile(filePath As String) As Document
            Dim open = Documents.Items.FirstOrDefault(Function(d) String.Equals(d.PathName, filePath, StringComparison.OrdinalIgnoreCase))
            Return If(open, Document.Open(filePath, Me))
        End Function
    End Class

    ''' <summary>The application as add-ins see it at startup: its events.</summary>
    Public Class ControlledApplication
        Friend ReadOnly App As Application

        Public Event DocumentSaved As EventHandler(Of DocumentSavedEventArgs)
        Public Event DocumentSavedAs As EventHandler(Of DocumentSavedAsEventArgs)
        Public Event FailuresProcessing As EventHandler(Of FailuresProcessingEventArgs)

        ''' <summary>Stand-in: the start-up view of app; app's documents raise their events on the newest one.</summary>
        Public Sub New(app As Application)
            Me.App = app
            app.Controlled = Me
        End Sub

        Friend Sub OnDocumentSaved(e As DocumentSavedEventArgs)
            RaiseEvent DocumentSaved(App, e)
        End Sub

        Friend Sub OnDocumentSavedAs(e As DocumentSavedAsEventArgs)
            RaiseEvent DocumentSavedAs(App, e)
        End Sub

        Friend Sub OnFailuresProcessing(e As FailuresProcessingEventArgs)
            RaiseEvent FailuresProcessing(App, e)
        End Sub
    End Class
End Namespace
