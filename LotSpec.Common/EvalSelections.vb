Imports LotSpec.Common.Models

''' <summary>
''' Puts remembered picks back into the option groups of the solve window.
''' </summary>
Public Module EvalSelections
    ''' <summary>
    ''' Selects exactly the options the user picked last time (LotSpecXml.SaveUserOptSels). Without
    ''' saved picks the groups keep their current selection.
    ''' </summary>
    Public Sub LoadUserOptSels(userLspecFile As String, groups As List(Of OptGroup))
        Dim sel = LotSpecXml.GetXdoc(userLspecFile).Root.Element("Selections")
        If sel Is Nothing Then Return
        SelectOpts(groups, sel.Elements("Option").Select(Function(e) CStr(e.Attribute("Code"))))
    End Sub

    Friend Sub SelectOpts(groups As IEnumerable(Of OptGroup), codes As IEnumerable(Of String))
        Dim picked As New HashSet(Of String)(codes, StringComparer.OrdinalIgnoreCase)
        For Each o In groups.SelectMany(Function(g) g.OptSels)
            o.IsSelected = picked.Contains(o.Code)
        Next
    End Sub
End Module
