Imports System.Text.RegularExpressions
Imports LotSpec.Common.Models

''' <summary>
''' The rule language: option codes of lotspec.xml joined by NOT, AND, OR (binding in that order)
''' and grouped by parentheses, e.g. "(A1 OR A2) AND NOT GARAGE3". Words and codes are read
''' without regard to case. A group code holds when one of the group's options is picked.
''' </summary>
Public Module OptionRule
    ''' <summary>
    ''' True when the rule holds for the selection. An empty or malformed rule never holds; callers
    ''' that treat an empty rule as "always" check for it themselves.
    ''' </summary>
    Public Function SolveRule(OptSels As IEnumerable(Of OptSel), rule As String) As Boolean
        Dim sels = If(OptSels, New List(Of OptSel))
        Dim p As New RuleParser(rule)
        p.Test = Function(code) sels.Any(Function(os) SameCode(os.Code, code) OrElse (os.OptGroup IsNot Nothing AndAlso SameCode(os.OptGroup.Code, code)))
        Return p.Parse()
    End Function

    Friend Function SameCode(a As String, b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function
End Module

''' <summary>
''' Recursive-descent reader of one rule. It reads every part (no short cut), so Bad ends up
''' holding the first invalid part: an unexpected word or parenthesis, a code Test rejects through
''' Fail, or "" for an empty rule.
''' </summary>
Friend Class RuleParser
    Private ReadOnly t As List(Of String)
    Private pos As Integer
    Public Test As Func(Of String, Boolean)
    Public Bad As String

    Public Sub New(rule As String)
        t = Tokens(rule)
    End Sub

    ''' <summary>Codes and words split at blanks; each parenthesis is a token of its own.</summary>
    Public Shared Function Tokens(rule As String) As List(Of String)
        Return Regex.Matches(If(rule, ""), "[()]|[^\s()]+").Cast(Of Match)().Select(Function(m) m.Value).ToList()
    End Function

    Public Shared Function IsWord(token As String) As Boolean
        Dim u = token.ToUpperInvariant()
        Return u = "AND" OrElse u = "OR" OrElse u = "NOT"
    End Function

    ''' <summary>True when the whole rule is well formed and holds.</summary>
    Public Function Parse() As Boolean
        If t.Count = 0 Then Return Fail("")
        Dim r = ParseOr()
        If pos < t.Count Then Fail(t(pos))
        Return r AndAlso Bad Is Nothing
    End Function

    Public Function Fail(part As String) As Boolean
        If Bad Is Nothing Then Bad = part
        Return False
    End Function

    Private Function ParseOr() As Boolean
        Dim r = ParseAnd()
        While Peek() = "OR"
            pos += 1
            r = ParseAnd() Or r
        End While
        Return r
    End Function

    Private Function ParseAnd() As Boolean
        Dim r = ParseNot()
        While Peek() = "AND"
            pos += 1
            r = ParseNot() And r
        End While
        Return r
    End Function

    Private Function ParseNot() As Boolean
        If Peek() <> "NOT" Then Return ParseAtom()
        pos += 1
        Return Not ParseNot()
    End Function

    Private Function ParseAtom() As Boolean
        ' The rule ended where a code was expected: the last word is the invalid part.
        If pos >= t.Count Then Return Fail(t(t.Count - 1))
        Dim token = t(pos)
        pos += 1
        If token = "(" Then
            Dim r = ParseOr()
            If Peek() = ")" Then pos += 1 Else Fail("(")
            Return r
        End If
        If token = ")" OrElse IsWord(token) Then Return Fail(token)
        Return Test(token)
    End Function

    Private Function Peek() As String
        Return If(pos < t.Count, t(pos).ToUpperInvariant(), "")
    End Function
End Class
