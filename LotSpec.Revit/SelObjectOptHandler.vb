' Carries out requests from the object-option selection dialog at ExtApp.thisApp.SelObjectOpt,
' which holds the option list Opts and the current option SelOpt. SelChanged prunes dead elements
' and emptied options, recounts elements, selects the current option's elements and relabels them,
' or closes the dialog when no option is left. RemoveOpt deletes the stored schema entity from
' each of the option's elements and moves those elements into a rule-less option. ShowEditDialog
' passes SelOpt to the edit dialog and closes this one. Model changes run inside transaction
' groups so that each request undoes as one step.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.ObjectModel
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

''' <summary>
''' Execute handles SelChanged, RemoveOpt and ShowEditDialog; None falls through to the final flag
''' reset.
''' </summary>
Public Enum SelObjectOptRequest
    SelChanged
    RemoveOpt
    ShowEditDialog
    None
End Enum

Public Class SelObjectOptHandler
    Implements IExternalEventHandler

    Public request As SelObjectOptRequest

    ''' <summary>
    ''' Schema of the entity that stores an object option on an element; RemoveOpt deletes it from
    ''' each of the removed option's elements.
    ''' </summary>
    Private schem = MySchemas.ObjectOptionSchema

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute

        Dim uidoc = app.ActiveUIDocument
        Dim doc = uidoc.Document

        If request = SelObjectOptRequest.SelChanged Then

            Using tg As New TransactionGroup(doc, "Select Object Option")

                tg.Start()

                ' A False result means the dialog was already closed, so no labels are drawn, yet
                ' the group is still assimilated.
                If RefreshSelection(uidoc) Then
                    ' Read after RefreshSelection, which may switch SelOpt when its option was emptied.
                    RefreshLabels(doc, ExtApp.thisApp.SelObjectOpt.SelOpt)
                End If

                tg.Assimilate()

            End Using

        ElseIf request = SelObjectOptRequest.RemoveOpt Then

            ' Held here because SelOpt is reassigned further down, while this option is the one
            ' being removed.
            Dim tmpopt = ExtApp.thisApp.SelObjectOpt.SelOpt

            Using tg As New TransactionGroup(doc, "Remove Object Option")

                tg.Start()

                Using t As New Transaction(uidoc.Document, "Remove Object Option")
                    t.Start()
                    For Each elem As Element In tmpopt.Elems
                        ' GetEntity returns an invalid entity when the element has none, so only
                        ' elements that actually carry the schema are changed.
                        If elem.IsValidObject AndAlso elem.GetEntity(schem).IsValid Then
                            elem.DeleteEntity(schem)
                        End If
                    Next
                    t.Commit()
                End Using

                ' The removed option's elements join the first other option with an empty Rule. If
                ' no such option exists, a new one is created with a copy of the element list.
                Dim tmpopts =
                    (From existingOpt In ExtApp.thisApp.SelObjectOpt.Opts
                     Where existingOpt IsNot tmpopt AndAlso String.IsNullOrEmpty(existingOpt.Rule)).ToList
                Dim opt As ObjectOpt
                ' Example: if Opts holds A with Rule "x" and B with an empty Rule, removing A
                ' appends A's elements to B. If B were absent, a new option with A's Elem would be
                ' added instead.
                If tmpopts.Count > 0 Then
                    opt = tmpopts(0)
                    For Each elem As Element In tmpopt.Elems
                        opt.Elems.Add(elem)
                    Next
                Else
                    opt = New ObjectOpt
                    opt.Elem = tmpopt.Elem
                    opt.Elems = New ObservableCollection(Of Element)(tmpopt.Elems.ToList)
                    ExtApp.thisApp.SelObjectOpt.Opts.Add(opt)
                End If

                ' SelOpt is moved to the receiving option before tmpopt leaves Opts, so it is
                ' never left on a removed option.
                ExtApp.thisApp.SelObjectOpt.SelOpt = opt
                ExtApp.thisApp.SelObjectOpt.Opts.Remove(tmpopt)

                Dim elemids As New List(Of ElementId)
                For Each elem As Element In opt.Elems
                    ' Elements that became invalid are kept in opt.Elems but left out of the
                    ' selection.
                    If elem.IsValidObject Then
                        elemids.Add(elem.Id)
                    End If
                Next
                uidoc.Selection.SetElementIds(elemids)

                RefreshLabels(doc, opt)

                tg.Assimilate()

            End Using

        ElseIf request = SelObjectOptRequest.ShowEditDialog Then

            ' The edit dialog is opened for the current option before this selection dialog
            ' closes.
            ExtApp.thisApp.ShowEditObjectOptDialog(app, ExtApp.thisApp.SelObjectOpt.SelOpt)

            ExtApp.thisApp.SelObjectOpt.WaitingForRevit = False
            ExtApp.thisApp.SelObjectOpt.Close()

        Else

        End If

        ' Clears the wait flag after every request whenever the dialog reference still exists.
        If ExtApp.thisApp.SelObjectOpt IsNot Nothing Then
            ExtApp.thisApp.SelObjectOpt.WaitingForRevit = False
        End If

    End Sub

    ''' <summary>
    ''' Removes all object-option labels in the active view, then adds labels for the one given
    ''' option.
    ''' </summary>
    Private Sub RefreshLabels(doc As Document,
                              SelOpt As ObjectOpt)

        Dim selopts As New List(Of ObjectOpt)
        selopts.Add(SelOpt)

        Using t As New Transaction(doc, "Refresh Option Labels")
            t.Start()
            ProjectTools.DeleteOptionLabels(doc, MySchemas.ObjectOptionLabelSchema(), doc.ActiveView)
            ProjectTools.AddObjectOptionLabels(doc, selopts)
            t.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Returns False only when pruning leaves Opts empty, after closing the dialog. Otherwise it
    ''' updates SelElemCount, falls back to the first option if SelOpt was emptied, selects that
    ''' option's elements and redraws the view.
    ''' </summary>
    Private Function RefreshSelection(uidoc As UIDocument) As Boolean

        Dim selobjopt = ExtApp.thisApp.SelObjectOpt
        Dim opts = selobjopt.Opts
        Dim selopt = selobjopt.SelOpt

        Dim emptyopts As New List(Of ObjectOptBase)
        For Each opt As ObjectOpt In opts
            ' Stale elements are collected first and removed afterwards, because removing from
            ' Elems while enumerating it throws.
            Dim staleElems As New List(Of Element)
            For Each elem As Element In opt.Elems
                If Not elem.IsValidObject OrElse elem.Location Is Nothing Then
                    ' Remove element if it is invalid or it does not have a location
                    staleElems.Add(elem)
                End If
            Next
            For Each elem As Element In staleElems
                opt.Elems.Remove(elem)
            Next
            If opt.Elems.Count < 1 Then
                emptyopts.Add(opt)
            End If
        Next
        ' Emptied options are removed in a second pass for the same reason: Opts is being
        ' enumerated in the loop above.
        For Each opt In emptyopts
            opts.Remove(opt)
        Next

        If opts.Count > 0 Then
            ' Example: two remaining options with 3 and 2 elements give a SelElemCount of 5.
            Dim elemCount As Integer = 0
            For Each opt As ObjectOptBase In opts
                elemCount += opt.Elems.Count
            Next
            selobjopt.SelElemCount = elemCount
        Else
            selobjopt.Close()
            Return False
        End If

        ' If SelOpt lost all its elements, the first remaining option becomes the current option.
        If selopt.Elems.Count < 1 Then
            selopt = opts(0)
            selobjopt.SelOpt = selopt
        End If

        Dim elemids As New List(Of ElementId)
        For Each elem As Element In selopt.Elems
            elemids.Add(elem.Id)
        Next
        uidoc.Selection.SetElementIds(elemids)

        ' Redraws the view so that the new selection shows at once.
        uidoc.RefreshActiveView()

        Return True

    End Function

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class
