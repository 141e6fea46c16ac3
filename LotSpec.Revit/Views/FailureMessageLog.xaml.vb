Imports LotSpec.Revit.Models

Namespace Views
''' <summary>
''' Modal list of the Revit failure messages a solve or a settings save collected.
''' </summary>
Public Class FailureMessageLog
    Public Sub New(msgs As List(Of FailureMessageModel))
        InitializeComponent()
        dgMessages.ItemsSource = msgs.Select(Function(m) New With {m.Severity, m.Description, .Resolution = m.DefaultResolution,
                                                                   .Elements = String.Join(", ", m.FailingElementIds.Select(Function(i) i.IntegerValue))}).ToList
    End Sub
End Class
End Namespace
