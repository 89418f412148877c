' Models option entries that tie a text rule to Revit elements, and finds an existing entry that a
' given entry duplicates. ObjectOptBase keeps a single element plus a list of elements. ObjectOpt
' adds the rule and a search that compares rules. When a document is given, the search also asks
' OptionLabelTools whether the two entries' elements belong together.
Imports System.Collections.ObjectModel
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Windows
Imports LotSpec.Common.Models


Namespace Models


    ' ********************************************************************************
    Public Class ObjectOptBase

        Inherits DependencyObject

        ' *  PROPERTY DECLARATIONS
        ' ********************************************************************************

        Public Shared ElemProperty As DependencyProperty =
            DependencyProperty.Register("Elem", GetType(Element), GetType(ObjectOptBase))

        ''' <summary>
        ''' The collection is created in the constructor, so Elems is not Nothing on a new object
        ''' unless a caller replaces it.
        ''' </summary>
        Public Shared ElemsProperty As DependencyProperty =
            DependencyProperty.Register("Elems", GetType(ObservableCollection(Of Element)), GetType(ObjectOptBase))


        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property Elem() As Element
            Get
                Return GetValue(ElemProperty)
            End Get
            Set(value As Element)
                SetValue(ElemProperty, value)
            End Set
        End Property

        Public Property Elems() As ObservableCollection(Of Element)
            Get
                Return GetValue(ElemsProperty)
            End Get
            Set(value As ObservableCollection(Of Element))
                SetValue(ElemsProperty, value)
            End Set
        End Property


        ' ********************************************************************************
        Public Sub New()
            Elems = New ObservableCollection(Of Element)
        End Sub

    End Class


    ' ********************************************************************************
    Public Class ObjectOpt

        Inherits ObjectOptBase
        ' Member selects a elements from the model

        ' *  PROPERTY DECLARATIONS
        ' ********************************************************************************

        Public Shared RuleProperty As DependencyProperty =
            DependencyProperty.Register("Rule", GetType(String), GetType(ObjectOpt))



        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property Rule() As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(value As String)
                SetValue(RuleProperty, value)
            End Set
        End Property

        ' ********************************************************************************
        Public Function FindDuplicate(DistinctOpts As List(Of ObjectOpt),
                                      Optional doc As Document = Nothing,
                                      Optional ps As ProjectSettings = Nothing) As ObjectOpt
            ' A default ProjectSettings is created when none is passed, so the label helper always
            ' receives one.
            If ps Is Nothing Then
                ps = New ProjectSettings()
            End If

            For Each opt As ObjectOpt In DistinctOpts
                ' Rules are compared as VB strings, so a Nothing rule matches an empty one.
                If opt.Rule = Rule Then
                    ' Without a document only the rule counts; for example, two entries with rule
                    ' "A" match whatever their elements are. With a document, a rule match also
                    ' needs the helper to accept this entry's Elem together with the candidate's
                    ' Elem.
                    If doc Is Nothing OrElse OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, opt.Elem) Then
                        ' Returns the first match in list order. Nothing means no duplicate was
                        ' found, which also happens for an empty list.
                        Return opt
                    End If
                End If
            Next
            Return Nothing
        End Function

        ' ********************************************************************************
        Public Sub New()
            MyBase.New()
            ' Rule starts empty so FindDuplicate can compare rules before any rule is set.
            Rule = ""
            Elems = New ObservableCollection(Of Element)
        End Sub

    End Class

End Namespace
