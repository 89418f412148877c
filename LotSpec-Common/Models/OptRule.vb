Imports System.Xml.Linq

Namespace Models

    ''' <summary>
    ''' One token of an option rule: an option code, AND, OR, NOT, "(" or ")".
    ''' </summary>
    Public Class RulePart
        Public Sub New(text As String, displayText As String)
            Me.Text = text
            Me.DisplayText = displayText
        End Sub

        Friend ReadOnly Property Text As String
        Public ReadOnly Property DisplayText As String
    End Class

    ''' <summary>
    ''' A parsed option rule: option and group codes (plus ALWAYS and MIRROR) joined by AND, OR
    ''' and NOT, with parentheses. NOT binds tightest, then AND, then OR; keywords and codes are
    ''' matched without regard to case. Example: "A AND ( GAR2 OR NOT MIRROR )".
    ''' </summary>
    Public Class OptRule

        Private Shared ReadOnly Operators As String() = {"AND", "OR", "NOT", "(", ")"}
        Private Shared ReadOnly Keywords As String() = {"ALWAYS", "MIRROR"}

        Friend ReadOnly Property RuleParts As New List(Of RulePart)

        Private _pos As Integer
        Private _bad As RulePart
        Private _isTrue As Func(Of String, Boolean)

        Public Sub New(lspecFile As String, rule As String)
            Me.New(LotSpecXml.GetXdoc(lspecFile), rule)
        End Sub

        Public Sub New(xDoc As XDocument, rule As String)
            Dim codes = LotSpecXml.GetRuleCodes(xDoc)
            For Each tok In (" " & If(rule, "") & " ").Replace("(", " ( ").Replace(")", " ) ").Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim up = tok.ToUpper
                Dim display As String = tok
                If Operators.Contains(up) OrElse Keywords.Contains(up) Then
                    display = up
                ElseIf codes.ContainsKey(tok.ToLower) Then
                    display = codes(tok.ToLower)
                End If
                RuleParts.Add(New RulePart(tok, display))
            Next
        End Sub

        Public Function GetRuleString() As String
            Return String.Join(" ", RuleParts.Select(Function(p) p.DisplayText))
        End Function

        ''' <summary>
        ''' Returns the first part that makes the rule invalid (a code unknown to the spec file, or
        ''' a misplaced operator or parenthesis), or Nothing when the rule is valid.
        ''' </summary>
        Public Function ValidRule(lspecFile As String) As RulePart
            Return ValidRule(LotSpecXml.GetXdoc(lspecFile))
        End Function

        Public Function ValidRule(xDoc As XDocument) As RulePart
            Dim codes = LotSpecXml.GetRuleCodes(xDoc)
            Dim unknown As RulePart = Nothing
            Dim bad = Parse(Function(code)
                                If unknown Is Nothing AndAlso Not codes.ContainsKey(code.ToLower) AndAlso Not Keywords.Contains(code.ToUpper) Then
                                    unknown = RuleParts(_pos - 1)
                                End If
                                Return True
                            End Function, Nothing)
            If bad IsNot Nothing Then Return bad
            Return unknown
        End Function

        ''' <summary>
        ''' Evaluates the rule with the codes for which isTrue holds. An empty rule is True; an
        ''' invalid one is False.
        ''' </summary>
        Friend Function Evaluate(isTrue As Func(Of String, Boolean)) As Boolean
            Dim result As Boolean
            If Parse(isTrue, result) IsNot Nothing Then Return False
            Return result
        End Function

        Private Function Parse(isTrue As Func(Of String, Boolean), ByRef result As Boolean) As RulePart
            _pos = 0
            _bad = Nothing
            _isTrue = isTrue
            result = True
            If RuleParts.Count = 0 Then Return Nothing
            result = ParseOr()
            If _bad Is Nothing AndAlso _pos < RuleParts.Count Then _bad = RuleParts(_pos)
            Return _bad
        End Function

        Private Function Peek() As String
            If _pos < RuleParts.Count Then Return RuleParts(_pos).DisplayText
            Return Nothing
        End Function

        Private Function ParseOr() As Boolean
            Dim value = ParseAnd()
            While _bad Is Nothing AndAlso Peek() = "OR"
                _pos += 1
                value = ParseAnd() Or value
            End While
            Return value
        End Function

        Private Function ParseAnd() As Boolean
            Dim value = ParseNot()
            While _bad Is Nothing AndAlso Peek() = "AND"
                _pos += 1
                value = ParseNot() And value
            End While
            Return value
        End Function

        Private Function ParseNot() As Boolean
            If _bad IsNot Nothing Then Return False
            If _pos >= RuleParts.Count Then
                _bad = RuleParts(RuleParts.Count - 1)
                Return False
            End If
            Dim part = RuleParts(_pos)
            _pos += 1
            Select Case part.DisplayText
                Case "NOT"
                    Return Not ParseNot()
                Case "("
                    Dim value = ParseOr()
                    If _bad Is Nothing Then
                        If Peek() = ")" Then
                            _pos += 1
                        Else
                            _bad = If(_pos < RuleParts.Count, RuleParts(_pos), part)
                        End If
                    End If
                    Return value
                Case "AND", "OR", ")"
                    _bad = part
                    Return False
                Case Else
                    Return _isTrue(part.DisplayText)
            End Select
        End Function

    End Class

End Namespace
