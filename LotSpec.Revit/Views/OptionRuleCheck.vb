Imports System.Windows

Namespace Views
''' <summary>
''' Rule check the option editors run before they save or return OK.
''' </summary>
Friend Module OptionRuleCheck
    ''' <summary>
    ''' True when every rule is valid against lotspec.xml's codes. Otherwise the first invalid rule
    ''' is shown and False returned. Empty rules pass only with allowEmpty.
    ''' </summary>
    Friend Function RulesValid(lspecFile As String, rules As IEnumerable(Of String), allowEmpty As Boolean) As Boolean
        Dim bad = FirstInvalidRule(lspecFile, rules, allowEmpty)
        If bad Is Nothing Then Return True
        MessageBox.Show(If(String.IsNullOrWhiteSpace(bad.Item1), "A condition has no rule.", "Invalid rule '" & bad.Item1 & "' at '" & bad.Item2 & "'."),
                        "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Return False
    End Function

    ''' <summary>
    ''' The first rule that is not valid against lotspec.xml's codes, with where it fails; Nothing
    ''' when all are valid. Empty rules are skipped with allowEmpty.
    ''' </summary>
    Friend Function FirstInvalidRule(lspecFile As String, rules As IEnumerable(Of String), allowEmpty As Boolean) As Tuple(Of String, String)
        Dim xdoc As XDocument = LotSpecXml.GetXdoc(lspecFile)
        For Each rule In rules
            If allowEmpty AndAlso String.IsNullOrWhiteSpace(rule) Then Continue For
            Dim bad As String = New LotSpec.Common.Models.OptRule(xdoc, rule).ValidRule(xdoc)
            If bad IsNot Nothing Then Return Tuple.Create(rule, bad)
        Next
        Return Nothing
    End Function
End Module
End Namespace
