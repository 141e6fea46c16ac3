Imports LotSpec.Common
Imports LotSpec.Common.Models

''' <summary>
''' These tests cover the shared option model: solving and checking rules, and reading and writing
''' lotspec.xml and the per-user file, each in the test's own temp folder.
''' </summary>
Public Class CommonTests
    Inherits TempFolderTest

    Private ReadOnly lspec As String = Path.Combine(dir, "lotspec.xml")

    ''' <summary>A new lotspec.xml with two groups and a default option set, as a user would write it.</summary>
    Private Function NewProject() As String
        ' The additions below rely on the new file's root already having OptionGroups and
        ' OptionSets elements.
        LotSpecXml.CreateNewFileIfDontExist(lspec)
        Dim x = XDocument.Load(lspec)
        x.Root.Element("OptionGroups").Add(
            <OptionGroup Code="LOT" Name="Lot"><Option Code="A1" Name="Lot A1"/><Option Code="A2" Name="Lot A2"/></OptionGroup>,
            <OptionGroup Code="GAR" Name="Garage"><Option Code="GAR2" Name="2-Car"/><Option Code="GAR3" Name="3-Car"/></OptionGroup>)
        ' STD holds a lower-case a1 and an unknown GONE on purpose. The reading tests expect a1 to
        ' come back as A1 and GONE to be dropped.
        x.Root.Element("OptionSets").Add(
            <OptionSet Code="STD" Name="Standard" Default="true"><Option Code="a1"/><Option Code="GAR2"/><Option Code="GONE"/></OptionSet>,
            <OptionSet Code="BIG" Name="Big"><Option Code="A2"/><Option Code="GAR3"/></OptionSet>)
        x.Save(lspec)
        Return lspec
    End Function

    <Fact>
    Public Sub SolveRuleCombinesCodes()
        ' The first selection belongs to group LOT, GAR2 has no group, and ALWAYS is simply
        ' another selected code.
        Dim lot As New OptGroup("LOT", "Lot")
        Dim sels As New List(Of OptSel) From {New OptSel("A1", "Lot A1") With {.OptGroup = lot}, New OptSel("GAR2", ""), New OptSel("ALWAYS", "Always")}
        ' Each of these rules must hold. Case is ignored, AND binds tighter than OR (so B1 AND A1
        ' OR GAR2 is false OR true), and a group code such as LOT holds when one of its options is
        ' selected.
        For Each holds In {"A1", "a1 and GAR2", "B1 OR GAR2", "NOT B1", "(B1 OR A1) AND NOT GAR3", "B1 AND A1 OR GAR2", "LOT", "ALWAYS"}
            Assert.True(OptionRule.SolveRule(sels, holds), holds)
        Next
        ' Each of these must give False. Unknown codes are false, and a dangling operator, an
        ' unclosed bracket, two codes with no operator between them, an empty string or Nothing
        ' evaluate to False instead of throwing.
        For Each fails In {"A1 AND B1", "NOT (A1 OR B1)", "B1 AND (A1 OR GAR2)", "MIRROR", "A1 AND", "(A1", "A1 GAR2", "", Nothing}
            Assert.False(OptionRule.SolveRule(sels, fails), fails)
        Next
    End Sub

    <Fact>
    Public Sub ValidRuleReportsInvalidPartAndRuleStringIsNormalised()
        Dim x = LotSpecXml.GetXdoc(NewProject())
        ' ValidRule gives Nothing for a good rule and otherwise the first part it rejects. It
        ' accepts either the loaded XDocument or the file path.
        Assert.Null(New OptRule(x, "A1 AND NOT (GAR3 OR LOT) OR ALWAYS").ValidRule(x))
        Assert.Equal("ZZ", New OptRule(lspec, "A1 AND (ZZ OR A2)").ValidRule(lspec))
        Assert.Equal("AND", New OptRule(x, "A1 AND").ValidRule(x))
        ' An unclosed bracket reports "(", a stray closing bracket reports ")", and a blank rule
        ' reports an empty string.
        Assert.Equal("(", New OptRule(x, "(A1 OR A2").ValidRule(x))
        Assert.Equal(")", New OptRule(x, "A1)").ValidRule(x))
        Assert.Equal("", New OptRule(x, " ").ValidRule(x))
        ' GetRuleString upper-cases known codes and operators and fixes the spacing around
        ' brackets, but leaves the unknown gar9 as typed.
        Assert.Equal("(A1 OR A2) AND NOT gar9", New OptRule(lspec, "(a1 or  a2)and not gar9").GetRuleString())
    End Sub

    <Fact>
    Public Sub LotSpecXmlIsCreatedAndReadBack()
        ' Only the path matters here: lotspec.xml is expected beside the model file.
        Dim doc As New Autodesk.Revit.DB.Document With {.PathName = Path.Combine(dir, "Lot12.rvt")}
        Assert.Equal(lspec, LotSpecDefaults.GetLotSpecXML(doc))
        NewProject()

        Dim ps = LotSpecXml.GetProjectSettings(lspec)
        ' A new file gives an empty XrayDatabase rather than Nothing.
        Assert.Equal("", ps.XrayDatabase)
        ps.IsRotatedPlan = True
        ps.CenterLabelMaxObjectExtents = 2.5
        ps.XrayDatabase = "x.db"
        LotSpecXml.SaveProjectSettings(lspec, ps)
        Dim ps2 = LotSpecXml.GetProjectSettings(lspec)
        ' Reading again builds a new object, so the values checked below come from the saved file.
        Assert.NotSame(ps, ps2)
        Assert.True(ps2.IsRotatedPlan)
        Assert.Equal(2.5, ps2.CenterLabelMaxObjectExtents)
        Assert.Equal("x.db", ps2.XrayDatabase)
        Assert.Equal(2, LotSpecXml.GetOptGroups(lspec, Nothing, Nothing, False).Count)

        Dim sets = LotSpecXml.GetOptSets(lspec)
        Assert.Equal({"STD", "BIG"}, sets.Select(Function(s) s.Code))
        ' a1 comes back as A1, and GONE is left out because no group defines it.
        Assert.Equal({"A1", "GAR2"}, sets(0).OptSels.Select(Function(o) o.Code))
        Assert.Equal("GAR", sets(0).OptSels(1).OptGroup.Code)
        Assert.Equal({"A1", "GAR2"}, LotSpecXml.GetDefaultOptSetOptSels(lspec, True).Select(Function(o) o.Code))

        Dim groups = LotSpecXml.GetOptGroups(lspec, Nothing, Nothing, True)
        Assert.Equal({"LOT", "GAR"}, groups.Select(Function(g) g.Code))
        ' With no set passed, the default set STD marks A1 as selected in LOT.
        Assert.Equal({"A1"}, groups(0).GetSelOpts().Select(Function(o) o.Code))
        ' Passing BIG instead marks GAR3 in the second group.
        Assert.Equal({"GAR3"}, LotSpecXml.GetOptGroups(lspec, sets(1), Nothing, True)(1).GetSelOpts().Select(Function(o) o.Code))

        Assert.Equal(4, LotSpecXml.GetOptSels(lspec, True).Count)
        ' Lookup ignores case and fills in the name and group; an unknown code gives Nothing.
        Dim a2 = LotSpecXml.GetOptSel(lspec, New OptSel("a2", ""), True)
        Assert.Equal(("A2", "Lot A2", "LOT"), (a2.Code, a2.Name, a2.OptGroup.Code))
        Assert.Null(LotSpecXml.GetOptSel(lspec, New OptSel("ZZ", ""), True))
    End Sub

    <Fact>
    Public Sub UserSelectionsAndSolveSettingsAreRestored()
        NewProject()
        ' The per-user file sits beside lotspec.xml, and a setting that was never saved reads as
        ' False.
        Dim userFile = lspec.Replace("lotspec.xml", "lotspec-tester.xml")
        Assert.False(LotSpecXml.GetUserSolveSetting(userFile, "Mirror"))

        Dim groups = LotSpecXml.GetOptGroups(lspec, Nothing, Nothing, True)
        ' ALWAYS is saved too, but no group defines it, so it does not appear among the options
        ' loaded back.
        LotSpecXml.SaveUserOptSels(userFile, New List(Of OptSel) From {New OptSel("A2", ""), New OptSel("GAR3", ""), New OptSel("ALWAYS", "Always")})
        LotSpecXml.SaveUserSolveSetting(userFile, "Mirror", True)
        LotSpecXml.SaveUserSolveSetting(userFile, "ExportIFC", False)
        ' Saving the same key a second time replaces the first value.
        LotSpecXml.SaveUserSolveSetting(userFile, "ExportIFC", True)

        EvalSelections.LoadUserOptSels(userFile, groups)
        Assert.Equal({"A2", "GAR3"}, groups.SelectMany(Function(g) g.GetSelOpts()).Select(Function(o) o.Code))
        Assert.True(LotSpecXml.GetUserSolveSetting(userFile, "Mirror"))
        Assert.True(LotSpecXml.GetUserSolveSetting(userFile, "ExportIFC"))
        Assert.False(LotSpecXml.GetUserSolveSetting(userFile, "ExportFBX"))
    End Sub
End Class
