' Holds one condition of a TextOpt as bindable dependency properties: a rule string, the prefix,
' text and suffix it applies, a ReplaceText flag, and a back-reference to the owning TextOpt.
' TextOpt.FindDuplicate compares these fields to decide whether two text options are equivalent.
Imports System.Windows

Namespace Models
Public Class TextOptCond
    Inherits DependencyObject

    Public Shared TextOptProperty As DependencyProperty = DependencyProperty.Register("TextOpt", GetType(TextOpt), GetType(TextOptCond))
    Public Property TextOpt As TextOpt
        Get
            Return GetValue(TextOptProperty)
        End Get
        Set(value As TextOpt)
            SetValue(TextOptProperty, value)
        End Set
    End Property
    Public Shared RuleProperty As DependencyProperty = DependencyProperty.Register("Rule", GetType(String), GetType(TextOptCond))
    Public Property Rule As String
        Get
            Return GetValue(RuleProperty)
        End Get
        Set(value As String)
            SetValue(RuleProperty, value)
        End Set
    End Property
    Public Shared PrefixProperty As DependencyProperty = DependencyProperty.Register("Prefix", GetType(String), GetType(TextOptCond))
    Public Property Prefix As String
        Get
            Return GetValue(PrefixProperty)
        End Get
        Set(value As String)
            SetValue(PrefixProperty, value)
        End Set
    End Property
    Public Shared TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(TextOptCond))
    Public Property Text As String
        Get
            Return GetValue(TextProperty)
        End Get
        Set(value As String)
            SetValue(TextProperty, value)
        End Set
    End Property
    Public Shared SuffixProperty As DependencyProperty = DependencyProperty.Register("Suffix", GetType(String), GetType(TextOptCond))
    Public Property Suffix As String
        Get
            Return GetValue(SuffixProperty)
        End Get
        Set(value As String)
            SetValue(SuffixProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Neither constructor sets this, so it starts at the Boolean default, False.
    ''' </summary>
    Public Shared ReplaceTextProperty As DependencyProperty = DependencyProperty.Register("ReplaceText", GetType(Boolean), GetType(TextOptCond))
    Public Property ReplaceText As Boolean
        Get
            Return GetValue(ReplaceTextProperty)
        End Get
        Set(value As Boolean)
            SetValue(ReplaceTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Leaves TextOpt as Nothing, so the owner has to be assigned separately. Strings start empty
    ''' so comparisons such as Rule.ToLower in FindDuplicate do not meet Nothing.
    ''' </summary>
    Sub New()
        Rule = ""
        Prefix = ""
        Text = ""
        Suffix = ""
    End Sub
    ''' <summary>
    ''' The TextOpt constructor calls this with Me, which gives each option's default condition an
    ''' empty rule and a link to its owner.
    ''' </summary>
    Sub New(opt As TextOpt, Optional r As String = "")
        Me.TextOpt = opt
        Rule = r
        Prefix = ""
        Text = ""
        Suffix = ""
    End Sub
End Class
End Namespace
