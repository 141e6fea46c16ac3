' Carries out requests from the text-option selection dialog at ExtApp.thisApp.SelTextOpt, whose
' Opts list and current SelOpt it reads and rewrites. SelChanged drops invalid or location-less
' elements and any option left empty, then updates the element total, selects the current option's
' elements and relabels it. If nothing survives, the dialog is closed instead. RemoveOpt strips
' the text-option entity from the option's elements and hands them to an option whose first
' condition has no rule, creating one if needed. ShowEditDialog opens the text edit dialog for
' SelOpt and closes this dialog.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.ObjectModel
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports LotSpec.Revit.Models

''' <summary>
''' Only SelChanged, RemoveOpt and ShowEditDialog trigger work in Execute; None just reaches the
''' flag reset.
''' </summary>
Public Enum SelTextOptRequest
    SelChanged
    RemoveOpt
    ShowEditDialog
    None
End Enum

Public Class SelTextOptHandler
    Implements IExternalEventHandler

    Public request As SelTextOptRequest

    ''' <summary>
    ''' Schema of the entity that holds a text option on an element; it is the entity deleted during
    ''' RemoveOpt.
    ''' </summary>
    Private schem = MySchemas.TextOptionSchema

    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute

        Dim uidoc = app.ActiveUIDocument
        Dim doc = uidoc.Document

        If request = SelTextOptRequest.SelChanged Then

            Using tg As New TransactionGroup(doc, "Select Text Option")

                tg.Start()

                ' When RefreshSelection returns False, the dialog has been closed and labelling is
                ' skipped, but the group is still assimilated.
                If RefreshSelection(uidoc) Then
                    ' Read after RefreshSelection, which may switch SelOpt when its option was emptied.
                    RefreshLabels(doc, ExtApp.thisApp.SelTextOpt.SelOpt)
                End If

                tg.Assimilate()

            End Using

        ElseIf request = SelTextOptRequest.RemoveOpt Then

            ' Kept before SelOpt is replaced below, since this is the option being removed.
            Dim tmpopt = ExtApp.thisApp.SelTextOpt.SelOpt

            Using tg As New TransactionGroup(doc, "Remove Text Option")

                tg.Start()

                Using st As New Transaction(uidoc.Document, "Remove Text Option")
                    st.Start()
                    For Each elem As Element In tmpopt.Elems
                        ' Elements lacking a stored entity return an invalid one from GetEntity
                        ' and are left untouched.
                        If elem.IsValidObject AndAlso elem.GetEntity(schem).IsValid Then
                            elem.DeleteEntity(schem)
                        End If
                    Next
                    st.Commit()
                End Using

                ' The first other option whose first condition has an empty Rule receives the
                ' elements. AndAlso checks Count first, so an option with no conditions is
                ' skipped instead of indexing Conditions(0).
                Dim tmpopts =
                    (From existingOpt In ExtApp.thisApp.SelTextOpt.Opts
                     Where existingOpt IsNot tmpopt AndAlso existingOpt.Conditions.Count > 0 AndAlso
                           String.IsNullOrEmpty(existingOpt.Conditions(0).Rule)).ToList
                Dim opt As TextOpt
                ' Example: removing A while B has Conditions(0).Rule empty appends A's elements to
                ' B. If only options with a filled first rule or no conditions remain, a new
                ' TextOpt holding a copy of A's elements is added.
                If tmpopts.Count > 0 Then
                    opt = tmpopts(0)
                    For Each elem As Element In tmpopt.Elems
                        opt.Elems.Add(elem)
                    Next
                Else
                    ' Built with Nothing as its constructor argument, so it has a fresh rule-less
                    ' state; Elem and Elems are then copied from the removed option.
                    opt = New TextOpt(Nothing)
                    opt.Elem = tmpopt.Elem
                    opt.Elems = New ObservableCollection(Of Element)(tmpopt.Elems.ToList)
                    ExtApp.thisApp.SelTextOpt.Opts.Add(opt)
                End If
                ' SelOpt is switched to the receiving option before tmpopt is removed from Opts.
                ExtApp.thisApp.SelTextOpt.SelOpt = opt
                ExtApp.thisApp.SelTextOpt.Opts.Remove(tmpopt)

                Dim elemids As New List(Of ElementId)
                For Each elem As Element In opt.Elems
                    ' Invalid elements stay in the option's list but are not passed to the
                    ' selection.
                    If elem.IsValidObject Then
                        elemids.Add(elem.Id)
                    End If
                Next
                uidoc.Selection.SetElementIds(elemids)

                RefreshLabels(doc, opt)

                tg.Assimilate()

            End Using

        ElseIf request = SelTextOptRequest.ShowEditDialog Then

            ' The text edit dialog receives the current option before this dialog is closed.
            ExtApp.thisApp.ShowEditTextOptDialog(app, ExtApp.thisApp.SelTextOpt.SelOpt)

            ExtApp.thisApp.SelTextOpt.WaitingForRevit = False
            ExtApp.thisApp.SelTextOpt.Close()

        Else

        End If

        ' Runs for every request so the wait flag is cleared while the dialog reference exists.
        If ExtApp.thisApp.SelTextOpt IsNot Nothing Then
            ExtApp.thisApp.SelTextOpt.WaitingForRevit = False
        End If

    End Sub

    ''' <summary>
    ''' Deletes all text-option labels in the active view, then labels only the given option.
    ''' </summary>
    Private Sub RefreshLabels(doc As Document,
                              SelOpt As TextOpt)

        Dim selopts As New List(Of TextOpt)
        selopts.Add(SelOpt)

        Using t As New Transaction(doc, "Refresh Option Labels")
            t.Start()
            ProjectTools.DeleteOptionLabels(doc, MySchemas.TextOptionLabelSchema(), doc.ActiveView)
            ProjectTools.AddTextOptionLabels(doc, selopts)
            t.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Returns False only when every option ends up empty, after closing the dialog. Otherwise it
    ''' updates SelElemCount and ensures SelOpt has elements, falling back to the first option. It
    ''' then selects those elements and redraws the view.
    ''' </summary>
    Private Function RefreshSelection(uidoc As UIDocument) As Boolean

        Dim seltextopt = ExtApp.thisApp.SelTextOpt
        Dim opts = seltextopt.Opts
        Dim selopt = seltextopt.SelOpt

        Dim emptyopts As New List(Of ObjectOptBase)
        For Each opt As TextOpt In opts
            ' Removals are deferred to a second loop because changing Elems during its own
            ' enumeration throws.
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
        ' Emptied options are removed only after the enumeration of Opts above has finished.
        For Each opt In emptyopts
            opts.Remove(opt)
        Next

        If opts.Count > 0 Then
            ' Example: options left with 4 and 1 elements set SelElemCount to 5.
            Dim elemCount As Integer = 0
            For Each opt As ObjectOptBase In opts
                elemCount += opt.Elems.Count
            Next
            seltextopt.SelElemCount = elemCount
        Else
            seltextopt.Close()
            Return False
        End If

        ' An emptied SelOpt is replaced by the first surviving option, and the dialog's SelOpt is
        ' updated to match.
        If selopt.Elems.Count < 1 Then
            selopt = opts(0)
            seltextopt.SelOpt = selopt
        End If

        Dim elemids As New List(Of ElementId)
        For Each elem As Element In selopt.Elems
            elemids.Add(elem.Id)
        Next
        uidoc.Selection.SetElementIds(elemids)

        ' Redraws the active view so that the changed selection is visible immediately.
        uidoc.RefreshActiveView()

        Return True

    End Function

    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return Nothing
    End Function

End Class
