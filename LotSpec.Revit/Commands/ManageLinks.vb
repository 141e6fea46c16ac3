' Opens the link-management window for the active document as a modal dialog owned by Revit's main
' window, and reports success once it closes. Manual transaction mode means this command opens no
' transaction itself. The window starts its own transactions around the link edits it makes.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Helpers
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports IWin32Window = System.Windows.Forms.IWin32Window

Namespace Commands
    <Transaction(TransactionMode.Manual),
    Regeneration(RegenerationOption.Manual)>
    Public Class ManageLinks
        Implements IExternalCommand

        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute

            Dim _app As Application = commandData.Application.Application
            Dim _uidoc As UIDocument = commandData.Application.ActiveUIDocument
            Dim _uiapp As UIApplication = _uidoc.Application
            Dim _doc As Document = _uidoc.Document

            Dim win = New Views.ManageLinks(_doc)
            Dim helper = New WindowInteropHelper(win)
            ' Handing the WPF window Revit's native main-window handle as its owner keeps the
            ' dialog tied to, and in front of, Revit.
            helper.Owner = _uiapp.MainWindowHandle
            ' ShowDialog blocks until the window closes, so every link edit happens inside this
            ' command's execution.
            win.ShowDialog()

            ' Succeeded is returned whatever was done in the dialog.
            Return Result.Succeeded

        End Function
    End Class
End Namespace
