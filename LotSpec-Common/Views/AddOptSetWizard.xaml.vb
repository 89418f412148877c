Imports System.Collections.ObjectModel
Imports LotSpec.Common.Models

Namespace Views

    ''' <summary>
    ''' Adds an option set for every combination of one ticked option from each group that has
    ''' ticked options. Codes are joined with "." and names with ", " (A + 2CF gives "A.2CF",
    ''' "Elevation A, 2 Car Front Garage"). Sets whose code already exists are skipped.
    ''' </summary>
    Public Class AddOptSetWizard

        Public Property lspecFile As String

        ''' <summary>
        ''' This is a dependency property, so bindings made through DataContext = Me follow a
        ''' replacement of the whole collection.
        ''' </summary>
        Public Shared ReadOnly tmpOptGroupsProperty As DependencyProperty =
            DependencyProperty.Register("tmpOptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(AddOptSetWizard))
        Public Property tmpOptGroups As ObservableCollection(Of OptGroup)
            Get
                Return CType(GetValue(tmpOptGroupsProperty), ObservableCollection(Of OptGroup))
            End Get
            Set(value As ObservableCollection(Of OptGroup))
                SetValue(tmpOptGroupsProperty, value)
            End Set
        End Property

        Public Sub New()
            InitializeComponent()
            DataContext = Me
        End Sub

        Private Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
            ' Each tick re-evaluates the group selections and rebuilds the preview list from
            ' scratch.
            EvalSelections.EvalOptions(sender, tmpOptGroups, False)
            lbOptSets.ItemsSource = BuildOptSets()
        End Sub

        Private Function BuildOptSets() As List(Of OptSet)
            ' The list is seeded with one empty set, so the first ticked group's options each
            ' become a single-selection set.
            Dim sets As New List(Of OptSet) From {New OptSet("", "")}
            ' This builds the product of the groups. After each group the list holds the previous
            ' count times that group's ticked count, so 2 elevations and 3 garages give 6 sets.
            ' Groups with nothing ticked are skipped rather than multiplying by zero.
            For Each grp In tmpOptGroups.Where(Function(g) g.GetSelOpts.Any)
                Dim combined As New List(Of OptSet)
                For Each ost In sets
                    For Each sel In grp.GetSelOpts
                        ' An empty parent code or name means no separator is added, so "A" then
                        ' "2CF" gives "A.2CF", not ".A.2CF".
                        Dim ns As New OptSet(If(ost.Code = "", sel.Code, ost.Code & "." & sel.Code), If(ost.Name = "", sel.Name, ost.Name & ", " & sel.Name))
                        ' Each new set gets a copy of its parent's selections, so sibling sets
                        ' never share one collection.
                        ns.OptSels = New ObservableCollection(Of OptSel)(ost.OptSels)
                        ns.OptSels.Add(sel)
                        combined.Add(ns)
                    Next
                Next
                sets = combined
            Next
            ' This drops the empty seed when no group has a tick, so no set without selections is
            ' offered.
            Return sets.Where(Function(os) os.OptSels.Count > 0).ToList
        End Function

        Private Sub Create_Click(sender As Object, e As RoutedEventArgs)
            ' Existing codes are read once before any set is added and compared
            ' case-insensitively.
            Dim existing As New HashSet(Of String)(LotSpecXml.GetOptSets(lspecFile).Select(Function(os) os.Code), StringComparer.OrdinalIgnoreCase)
            Dim skipped As Integer = 0
            For Each ost In BuildOptSets()
                If existing.Contains(ost.Code) Then
                    skipped += 1
                Else
                    LotSpecXml.AddOptSet(lspecFile, ost)
                End If
            Next
            ' The dialog closes with True even when every set was skipped.
            If skipped > 0 Then MessageBox.Show(skipped & " option set(s) already existed and were skipped.", "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
            DialogResult = True
        End Sub
    End Class

End Namespace
