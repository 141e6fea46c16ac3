Namespace Models
    ''' <summary>
    ''' A rule checked against the codes of a lotspec.xml (see OptionRule for the language).
    ''' </summary>
    Public Class OptRule
        Private ReadOnly _rule As String
        ''' <summary>lotspec.xml's codes, read from the given document or file when GetRuleString first needs them.</summary>
        Private ReadOnly _codes As Lazy(Of Dictionary(Of String, String))

        Public Sub New(x As XDocument, rule As String)
            _rule = If(rule, "")
            _codes = New Lazy(Of Dictionary(Of String, String))(Function() LotSpecXml.GetCodes(x))
        End Sub

        Public Sub New(lspecFile As String, rule As String)
            _rule = If(rule, "")
            _codes = New Lazy(Of Dictionary(Of String, String))(Function() LotSpecXml.GetCodes(LotSpecXml.GetXdoc(lspecFile)))
        End Sub

        ''' <summary>
        ''' Nothing when the rule is well formed and uses only known codes; otherwise the first
        ''' invalid part (an unknown code, a misplaced word or parenthesis, "" for an empty rule).
        ''' </summary>
        Public Function ValidRule(x As XDocument) As String
            Dim known = LotSpecXml.GetCodes(x)
            Dim p As New RuleParser(_rule)
            p.Test = Function(code) known.ContainsKey(code) OrElse p.Fail(code)
            p.Parse()
            Return p.Bad
        End Function

        Public Function ValidRule(lspecFile As String) As String
            Return ValidRule(LotSpecXml.GetXdoc(lspecFile))
        End Function

        ''' <summary>
        ''' The rule in its standard spelling: words in capitals, codes as lotspec.xml spells them,
        ''' single blanks, e.g. "(a1 or  a2) and not b" gives "(A1 OR A2) AND NOT B".
        ''' </summary>
        Public Function GetRuleString() As String
            Dim sb As New Text.StringBuilder
            For Each token In RuleParser.Tokens(_rule)
                If sb.Length > 0 AndAlso token <> ")" AndAlso sb(sb.Length - 1) <> "("c Then sb.Append(" ")
                If RuleParser.IsWord(token) Then
                    sb.Append(token.ToUpperInvariant())
                ElseIf _codes.Value.ContainsKey(token) Then
                    sb.Append(_codes.Value(token))
                Else
                    sb.Append(token)
                End If
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace
