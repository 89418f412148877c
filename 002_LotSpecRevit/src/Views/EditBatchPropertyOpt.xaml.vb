' Hosts a modal WPF editor for a batch property option: the window binds to itself, exposes an
' editable option in EditOpt and compares it against OriginalOpt, a public field holding the
' baseline. Relay commands add and remove property conditions and filters on EditOpt. The OK
' command's CanExecute decides whether anything changed and validates every condition and filter,
' writing the first problem into ErrorMessage. OK rewrites each rule through OptRule and closes
' with DialogResult True, Cancel closes with False. A separate user control appends conditions to
' whichever filter is its data context.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls

Namespace Views
Partial Public Class EditBatchPropertyOpt
    Inherits Window
    ''' <summary>
    ''' String handed to every OptRule built here, both when checking rules and when rewriting them
    ''' on OK.
    ''' </summary>
    Public lspecFile As String

    ''' <summary>
    ''' IsDirty and IsValid record the outcome of the most recent OkCommand_CanExecute evaluation.
    ''' </summary>
    Private IsDirty As Boolean = False
    Private IsValid As Boolean = False
    Public OriginalOpt As LotSpec.Revit.Models.BatchPropertyOpt
    Public doc As Autodesk.Revit.DB.Document


    ''' <summary>
    ''' The registered names must match the CLR wrapper property names so that XAML bindings and the
    ''' wrappers address the same value.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditBatchPropertyOpt))
    Public Shared ReadOnly EditOptProperty As DependencyProperty = DependencyProperty.Register("EditOpt", GetType(Models.BatchPropertyOpt), GetType(EditBatchPropertyOpt))

    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Property EditOpt As Models.BatchPropertyOpt
        Get
            Return GetValue(EditOptProperty)
        End Get
        Set(value As Models.BatchPropertyOpt)
            SetValue(EditOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each read builds a fresh RelayCommand, so bindings get a new instance every time the getter
    ''' is evaluated.
    ''' </summary>
    Public ReadOnly Property AddCondCommand() As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
        End Get
    End Property

    Private Function AddCondCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub AddCondCommand_Execute()
        ' A new condition starts with an empty rule and belongs to EditOpt's PropertyOpt;
        ' Properties must hold at least one entry because index 0 is read as the default
        ' selection.
        Dim newCond = New Models.PropertyOptCond(EditOpt.PropertyOpt, "")
        newCond.SelProperty = EditOpt.PropertyOpt.Properties(0)
        EditOpt.PropertyOpt.Conditions.Add(newCond)
        ' Selecting the new condition makes it the current one in EditOpt's PropertyOpt.
        EditOpt.PropertyOpt.SelCond = newCond
    End Sub

    Public ReadOnly Property DelCondCommand() As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf DelCondCommand_Execute, AddressOf DelCondCommand_CanExecute)
        End Get
    End Property

    Private Function DelCondCommand_CanExecute(obj As Object) As Boolean
        ' Delete is enabled only while at least one condition exists.
        If EditOpt.PropertyOpt.Conditions.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The condition to remove arrives as the command parameter rather than from SelCond.
    ''' </summary>
    Private Sub DelCondCommand_Execute(ByVal cond As Models.PropertyOptCond)
        EditOpt.PropertyOpt.Conditions.Remove(cond)
    End Sub

    Public ReadOnly Property AddFilterCommand() As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf AddFilterCommand_Execute, AddressOf AddFilterCommand_CanExecute)
        End Get
    End Property

    Private Function AddFilterCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub AddFilterCommand_Execute()
        ' A new filter is linked to EditOpt and seeded with one empty condition, so it never
        ' starts with zero conditions; its display is refreshed before it becomes the selected
        ' filter.
        Dim newBpof = New Models.BatchPropertyOptFilter(EditOpt)
        newBpof.Conditions.Add(New Models.BatchPropertyOptFilterCond(newBpof))
        EditOpt.Filters.Add(newBpof)
        newBpof.UpdateFilterDisplay(Nothing)
        EditOpt.SelFilter = newBpof
    End Sub

    Public ReadOnly Property DelFilterCommand() As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf DelFilterCommand_Execute, AddressOf DelFilterCommand_CanExecute)
        End Get
    End Property

    Private Function DelFilterCommand_CanExecute(obj As Object) As Boolean
        If EditOpt.Filters.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The filter to remove arrives as the command parameter.
    ''' </summary>
    Private Sub DelFilterCommand_Execute(ByVal bpof As Models.BatchPropertyOptFilter)
        EditOpt.Filters.Remove(bpof)
    End Sub

    Public ReadOnly Property OkCommand() As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Besides enabling OK, this records dirty and valid state and sets ErrorMessage on every
    ''' evaluation; returning False both for an unchanged edit and for an invalid one keeps OK
    ''' disabled in both cases.
    ''' </summary>
    Private Function OkCommand_CanExecute() As Boolean
        ' Test if no values have changed
        If EditOpt.PropertyOpt.Conditions.Count < 1 Then
            ' An edit with no conditions counts as unchanged when the original held exactly one
            ' condition with an empty rule.
            If OriginalOpt.PropertyOpt.Conditions.Count = 1 Then
                If String.IsNullOrEmpty(OriginalOpt.PropertyOpt.Conditions(0).Rule) Then
                    IsDirty = False
                    IsValid = True
                    ErrorMessage = ""
                    Return False
                End If
            End If
        End If


        Dim PropertyConditionsAreDirty = False
        ' Conditions are compared index by index only when both lists have the same length; when
        ' the counts differ, this comparison is skipped and validation runs directly.
        If EditOpt.PropertyOpt.Conditions.Count = OriginalOpt.PropertyOpt.Conditions.Count Then
            For index As Integer = 0 To EditOpt.PropertyOpt.Conditions.Count - 1
                ' Rules are compared case-insensitively after trimming, so " Width " and "width"
                ' count as equal.
                If Not (EditOpt.PropertyOpt.Conditions(index).Rule.ToLower.Trim = OriginalOpt.PropertyOpt.Conditions(index).Rule.ToLower.Trim) Then
                    PropertyConditionsAreDirty = True
                    Exit For
                End If

                ' Ids are compared by IntegerValue when both exist; one present and one missing
                ' counts as a change, while both missing counts as equal.
                If EditOpt.PropertyOpt.Conditions(index).ParameterId IsNot Nothing AndAlso OriginalOpt.PropertyOpt.Conditions(index).ParameterId IsNot Nothing Then
                    If Not (EditOpt.PropertyOpt.Conditions(index).ParameterId.IntegerValue = OriginalOpt.PropertyOpt.Conditions(index).ParameterId.IntegerValue) Then
                        PropertyConditionsAreDirty = True
                        Exit For
                    End If
                ElseIf EditOpt.PropertyOpt.Conditions(index).ParameterId Is Nothing And OriginalOpt.PropertyOpt.Conditions(index).ParameterId IsNot Nothing Or
                EditOpt.PropertyOpt.Conditions(index).ParameterId IsNot Nothing And OriginalOpt.PropertyOpt.Conditions(index).ParameterId Is Nothing Then
                    PropertyConditionsAreDirty = True
                    Exit For
                End If

                If EditOpt.PropertyOpt.Conditions(index).ElementId IsNot Nothing AndAlso OriginalOpt.PropertyOpt.Conditions(index).ElementId IsNot Nothing Then
                    If Not (EditOpt.PropertyOpt.Conditions(index).ElementId.IntegerValue = OriginalOpt.PropertyOpt.Conditions(index).ElementId.IntegerValue) Then
                        PropertyConditionsAreDirty = True
                        Exit For
                    End If
                ElseIf EditOpt.PropertyOpt.Conditions(index).ElementId Is Nothing And OriginalOpt.PropertyOpt.Conditions(index).ElementId IsNot Nothing Or
                EditOpt.PropertyOpt.Conditions(index).ElementId IsNot Nothing And OriginalOpt.PropertyOpt.Conditions(index).ElementId Is Nothing Then
                    PropertyConditionsAreDirty = True
                    Exit For
                End If

                If Not (EditOpt.PropertyOpt.Conditions(index).OptValue = OriginalOpt.PropertyOpt.Conditions(index).OptValue) Then
                    PropertyConditionsAreDirty = True
                    Exit For
                End If
            Next
            ' No differing field in any position means nothing changed, so OK stays disabled
            ' without running validation.
            If Not PropertyConditionsAreDirty Then
                IsDirty = False
                IsValid = True
                ErrorMessage = ""
                Return False
            End If
            IsDirty = True
        End If

        ' Test if values have been removed resulting in invalid script
        For Each cond As Models.PropertyOptCond In EditOpt.PropertyOpt.Conditions
            ' Validation stops at the first failing condition, so ErrorMessage only ever describes
            ' one problem.
            If String.IsNullOrEmpty(cond.Rule) Then
                IsValid = False
                ErrorMessage = "'Rule' cannot be empty."
                Return False
            End If

            Dim optRule As New Common.Models.OptRule(lspecFile, cond.Rule)
            ' ValidRule returns the offending rule part, or Nothing when the rule parses.
            Dim tempRulepart = optRule.ValidRule(lspecFile)
            If tempRulepart IsNot Nothing Then
                IsValid = False
                ErrorMessage = "Rule error near ' " & tempRulepart.DisplayText & " '"
                Return False
            End If

            If cond.SelProperty Is Nothing OrElse cond.SelProperty.Parameter Is Nothing Then
                IsValid = False
                ErrorMessage = "Please select a Property."
                Return False
            End If
            ' Reads as: an ElementId-stored parameter needs a selected element value, and any
            ' other storage type needs a non-empty OptValue. For example, a text parameter with
            ' OptValue "" fails, while an ElementId parameter with SelElemValue set passes
            ' whatever OptValue holds.
            If Not (cond.SelProperty.Parameter.StorageType <> Autodesk.Revit.DB.StorageType.ElementId OrElse cond.SelElemValue IsNot Nothing) OrElse cond.SelProperty.Parameter.StorageType <> Autodesk.Revit.DB.StorageType.ElementId AndAlso String.IsNullOrEmpty(cond.OptValue) Then
                IsValid = False
                ErrorMessage = "Please specify optional Property value."
                Return False
            End If

        Next

        ' Every filter condition must have a property with a parameter and a value under the same
        ' storage-type rule used for property conditions; a filter with no conditions passes
        ' unchecked.
        For Each filter As Models.BatchPropertyOptFilter In EditOpt.Filters

            For Each filterCond As Models.BatchPropertyOptFilterCond In filter.Conditions
                If Not (filterCond.SelProperty Is Nothing) AndAlso Not (filterCond.SelProperty.Parameter Is Nothing) Then

                    If Not (filterCond.SelProperty.Parameter.StorageType <> Autodesk.Revit.DB.StorageType.ElementId OrElse filterCond.SelElemValue IsNot Nothing) OrElse filterCond.SelProperty.Parameter.StorageType <> Autodesk.Revit.DB.StorageType.ElementId AndAlso String.IsNullOrEmpty(filterCond.OptValue) Then
                        IsValid = False
                        ErrorMessage = "Please specify filter value."
                        Return False
                    End If
                Else
                    IsValid = False
                    ErrorMessage = "Please select filter Property."
                    Return False

                End If

            Next
        Next

        ' Reaching this point is the only way OK becomes enabled.
        IsValid = True
        ErrorMessage = ""
        Return True
    End Function

    Private Sub OkCommand_Execute()
        For Each cond As Models.PropertyOptCond In EditOpt.PropertyOpt.Conditions
            ' Each rule is passed through OptRule and replaced by its GetRuleString form before
            ' the dialog returns.
            Dim tempOptRule = New Common.Models.OptRule(lspecFile, cond.Rule)
            cond.Rule = tempOptRule.GetRuleString

        Next
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand() As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute() As Boolean
        Return True
    End Function

    Private Sub CancelCommand_Execute()
        Me.DialogResult = False
        Me.Close()
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        EditOpt = New Models.BatchPropertyOpt
        OriginalOpt = New Models.BatchPropertyOpt
        ' The baseline starts with an empty PropertyOpt so that OkCommand_CanExecute can read its
        ' Conditions before another baseline is assigned.
        OriginalOpt.PropertyOpt = New Models.PropertyOpt(Nothing)
        ' Binding to the window itself lets XAML reach EditOpt, ErrorMessage and the command
        ' properties directly.
        Me.DataContext = Me

    End Sub
End Class

''' <summary>
''' User control whose DataContext must be a BatchPropertyOptFilter, since AddCondCommand_Execute
''' casts it and uses the result without a null check.
''' </summary>
Public Class BatchPropertyOptFilterCtrl
    Inherits UserControl

    Public ReadOnly Property AddCondCommand() As System.Windows.Input.ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
        End Get
    End Property

    Private Function AddCondCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub AddCondCommand_Execute()
        Dim filter As LotSpec.Revit.Models.BatchPropertyOptFilter = TryCast(Me.DataContext, LotSpec.Revit.Models.BatchPropertyOptFilter)
        ' The new condition is linked to its filter and added empty; refreshing the filter display
        ' afterwards keeps its summary in step with the condition list.
        Dim newFilter As New LotSpec.Revit.Models.BatchPropertyOptFilterCond(filter)
        filter.Conditions.Add(newFilter)
        filter.UpdateFilterDisplay(Nothing)
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

    End Sub
End Class
End Namespace
