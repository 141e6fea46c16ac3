Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports LotSpec.Common

Namespace Commands
  ''' <summary>
  ''' With TransactionMode.Manual, Revit opens no transaction for the command. Every model change
  ''' must therefore happen between Start and Commit of the Transaction created inside Execute, and
  ''' each command class in this file that edits the model follows that pattern.
  ''' </summary>
  <Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual),
  Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)>
  Public Class AddPropertyOptionLabels : Implements IExternalCommand
    ''' <summary>
    ''' Passes False to ProjectTools; AddErrorOptionLabels makes the same kind of call with True,
    ''' and that flag is the only difference between the two.
    ''' </summary>
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      ' Only the document in the active window is read or changed; any other open documents are
      ' left alone.
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      ' Disposing a Revit transaction that was never committed rolls it back, so an exception
      ' inside ProjectTools leaves the model without partial label changes.
      Using T As New Transaction(doc, "Add Property Option Labels")
        ' Start has to come before the ProjectTools call, because Revit refuses model changes
        ' while no transaction is open in the document.
        T.Start()
        ProjectTools.AddAllPropertyOptionLabels(doc, False)
        ' Commit records all the label changes as a single undo step, listed under the transaction
        ' name given in the constructor above.
        T.Commit()
      End Using

      ' Revit rolls back a command's changes when Execute returns Failed or Cancelled, so
      ' returning Succeeded keeps the transaction committed above.
      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' Delete commands work on doc.ActiveView, while the matching add commands pass only the
  ''' document.
  ''' </summary>
  <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
Public Class DeletePropertyOptionLabels : Implements IExternalCommand
    ''' <summary>
    ''' The active view is read at the moment the command runs, so running it from a different view
    ''' can give a different result.
    ''' </summary>
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      ' The name passed here is the text the user sees in Revit's undo list for this deletion.
      Using T As New Transaction(doc, "Delete Property Option Labels")
        T.Start()

        ' The schema argument picks which kind of label is removed. Text, transform, exterior
        ' opening and scope box deletes make the same call with their own schema.
        ProjectTools.DeleteOptionLabels(doc, MySchemas.PropertyOptionLabelSchema, doc.ActiveView)
        ' Without this Commit, the Using block would dispose a transaction that is still open, and
        ' the deletions would be rolled back.
        T.Commit()
      End Using

      ' Reached only after the transaction has committed; an exception thrown inside the Using
      ' block propagates out of Execute before this line.
      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' Same shape as AddPropertyOptionLabels, but targets text option labels through their own
  ''' ProjectTools routine.
  ''' </summary>
  <Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual),
  Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)>
  Public Class AddTextOptionLabels : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      Using T As New Transaction(doc, "Add Text Option Labels")
        T.Start()
        ' False again, as in every add command in this file except AddErrorOptionLabels, which
        ' passes True.
        ProjectTools.AddAllTextOptionLabels(doc, False)
        T.Commit()
      End Using

      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' Matches DeletePropertyOptionLabels line for line apart from the transaction name and the
  ''' schema handed to ProjectTools.
  ''' </summary>
  <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
  Public Class DeleteTextOptionLabels : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      Using T As New Transaction(doc, "Delete Text Option Labels")
        T.Start()

        ' TextOptionLabelSchema is read from MySchemas when the command runs. The document and
        ' active view are the same arguments every single-kind delete passes.
        ProjectTools.DeleteOptionLabels(doc, MySchemas.TextOptionLabelSchema, doc.ActiveView)
        T.Commit()
      End Using

      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' Transform option labels follow the same add pattern: one transaction wrapping one ProjectTools
  ''' call.
  ''' </summary>
  <Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual),
Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)>
  Public Class AddTransformOptionLabels : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      Using T As New Transaction(doc, "Add Transform Option Labels")
        T.Start()
        ' A failure here is not caught, so the Using block disposes the uncommitted transaction
        ' and nothing from this call stays in the model.
        ProjectTools.AddAllTransformOptionLabels(doc, False)
        T.Commit()
      End Using

      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' Differs from the other delete commands only in its schema and transaction name.
  ''' </summary>
  <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
Public Class DeleteTransformOptionLabels : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      Using T As New Transaction(doc, "Delete Transform Option Labels")
        T.Start()

        ' One DeleteOptionLabels routine serves all five single-kind delete commands, so a change
        ' to its behaviour affects each of them.
        ProjectTools.DeleteOptionLabels(doc, MySchemas.TransformOptionLabelSchema, doc.ActiveView)
        T.Commit()
      End Using

      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' Adds the exterior opening auto-dimension labels, using the same single-transaction pattern as
  ''' the other add commands.
  ''' </summary>
  <Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual),
Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)>
  Public Class AddExtOpeningAutoDimLabels : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      ' The transaction name spells out Exterior Opening where the class name abbreviates it; only
      ' the name shown in the undo list is affected.
      Using T As New Transaction(doc, "Add Exterior Opening Auto Dim Labels")
        T.Start()
        ' The document is the only model input; any further choices about which openings get
        ' labels are made inside ProjectTools.
        ProjectTools.AddAllExtOpeningAutoDimLabels(doc, False)
        T.Commit()
      End Using

      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
Public Class DeleteExtOpeningAutoDimLabels : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      Using T As New Transaction(doc, "Delete Exterior Opening Auto Dim Labels")
        T.Start()

        ' ExtOpeningAutoDimLabelSchema picks this label kind, and the call is scoped to the active
        ' view like the other deletes.
        ProjectTools.DeleteOptionLabels(doc, MySchemas.ExtOpeningAutoDimLabelSchema, doc.ActiveView)
        T.Commit()
      End Using

      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' The combined add command; it also looks up the project's lotspec.xml before opening its
  ''' transaction.
  ''' </summary>
  <Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual),
Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)>
  Public Class AddAllOptionLabels : Implements IExternalCommand
    ''' <summary>
    ''' Adds every label kind in one transaction, so a failure part way through undoes all of them
    ''' together.
    ''' </summary>
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document
      ' GetLotSpecXML derives the settings file location from the document, so it needs doc from
      ' the line above.
      Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(doc)
      Dim projectSettings = LotSpecXml.GetProjectSettings(lspecFile)

      Using T As New Transaction(doc, "Add All Option Labels")
        T.Start()
        ' A single ProjectTools call covers every label kind. This command does not call the
        ' single-kind add routines one by one itself.
        ProjectTools.AddAllOptionLabels(doc, False)
        ' Committing once lets the user undo every label kind added by this command with a single
        ' undo.
        T.Commit()
      End Using

      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' The combined delete command. Like the single-kind deletes, it opens its own transaction and
  ''' passes the active view.
  ''' </summary>
  <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
  Public Class DeleteAllOptionLabels : Implements IExternalCommand
    ''' <summary>
    ''' Needs no schema, unlike the single-kind delete commands, and is still limited to the active
    ''' view.
    ''' </summary>
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      Using T As New Transaction(doc, "Delete All Option Labels")
        T.Start()

        ' No schema is passed, so ProjectTools alone decides which label kinds count as option
        ' labels to remove.
        ProjectTools.DeleteAllOptionLabels(doc, doc.ActiveView)
        T.Commit()
      End Using

      ' Reached only when the delete transaction committed; otherwise the exception leaves Execute
      ' first.
      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' Reuses the combined add routine with a different flag, so the label kinds it touches are the
  ''' ones AddAllOptionLabels handles.
  ''' </summary>
  <Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual),
Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)>
  Public Class AddErrorOptionLabels : Implements IExternalCommand
    ''' <summary>
    ''' Same as AddAllOptionLabels except for the True flag passed to ProjectTools.
    ''' </summary>
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document
      ' The settings file is located the same way as in AddAllOptionLabels, from the active
      ' document.
      Dim lspecFile As String = LotSpecDefaults.GetLotSpecXML(doc)
      Dim projectSettings = LotSpecXml.GetProjectSettings(lspecFile)

      ' The distinct transaction name lets the user tell this run apart from Add All Option Labels
      ' in the undo list.
      Using T As New Transaction(doc, "Add Error Option Labels")
        T.Start()

        ' True is the only value that differs from the AddAllOptionLabels command, which passes
        ' False.
        ProjectTools.AddAllOptionLabels(doc, True)
        ' As in the other commands, committing here is what keeps the labels once Execute returns
        ' Succeeded.
        T.Commit()
      End Using

      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  <Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual),
Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)>
  Public Class AddEditLocationOption : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  <Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual),
Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)>
  Public Class AddLocationOptionLabels : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      Using T As New Transaction(doc, "Add Location Option Labels")
        T.Start()
        T.Commit()
      End Using

      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
  Public Class DeleteLocationOptionLabels : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      Using T As New Transaction(doc, "Delete Location Option Labels")
        T.Start()
        T.Commit()
      End Using

      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' Opens no transaction of its own and only hands the UI application to the dialog, so any model
  ''' edits from the dialog must start their own transaction.
  ''' </summary>
  <Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual),
Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)>
  Public Class AddEditScopeBoxOption : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      ' The dialog is reached through the shared ExtApp.thisApp instance rather than created here.
      ExtApp.thisApp.ShowScopeBoxOptDialog(commandData.Application)

      ' Succeeded is returned whatever happens in the dialog, since nothing from the call is
      ' checked here.
      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  ''' <summary>
  ''' Scope box labels use the same add pattern, with AddEditScopeBoxOption providing the dialog for
  ''' their options.
  ''' </summary>
  <Autodesk.Revit.Attributes.Transaction(TransactionMode.Manual),
Autodesk.Revit.Attributes.Regeneration(RegenerationOption.Manual)>
  Public Class AddScopeBoxOptionLabels : Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      ' Adds scope box labels across the document; DeleteScopeBoxOptionLabels removes them only
      ' from the active view.
      Using T As New Transaction(doc, "Add Scope Box Option Labels")
        T.Start()
        ' Passes only the document, with False as the other single-kind add commands do.
        ProjectTools.AddAllScopeBoxOptionLabels(doc, False)
        ' The commit keeps the new scope box labels and makes them one undo step under the name
        ' given above.
        T.Commit()
      End Using

      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

  <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
Public Class DeleteScopeBoxOptionLabels : Implements IExternalCommand
    ''' <summary>
    ''' The active view here is read at invocation time, so switching views before running it
    ''' changes which labels are affected.
    ''' </summary>
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
      Dim doc As Document = commandData.Application.ActiveUIDocument.Document

      Using T As New Transaction(doc, "Delete Scope Box Option Labels")
        T.Start()

        ' ScopeBoxOptionLabelSchema selects scope box labels for the shared DeleteOptionLabels
        ' routine.
        ProjectTools.DeleteOptionLabels(doc, MySchemas.ScopeBoxOptionLabelSchema, doc.ActiveView)
        T.Commit()
      End Using

      ' Like the rest of the file, this command reports Succeeded only after its transaction has
      ' committed.
      Return Autodesk.Revit.UI.Result.Succeeded
    End Function
  End Class

End Namespace
