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
        Dim x As XDocument = LotSpecXml.GetXdoc(lspecFile)
        For Each rule In rules
            If allowEmpty AndAlso String.IsNullOrWhiteSpace(rule) Then Continue For
            Dim bad As String = New LotSpec.Common.Models.OptRule(x, rule).ValidRule(x)
            If bad IsNot Nothing Then
                MessageBox.Show(If(String.IsNullOrWhiteSpace(rule), "A condition has no rule.", "Invalid rule '" & rule & "' at '" & bad & "'."),
                                "LotSpec", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
        Next
        Return True
    End Function
End Module
End Namespace
