Imports LotSpec.Common.Models

''' <summary>
''' Adds, edits, copies, deletes and imports option groups and selections of a lotspec.xml (or of
''' a linked option file), asking the user through small dialogs.
''' </summary>
Public Module EditOptionTools

    Private Const Title As String = "LotSpec"

    ''' <summary>
    ''' Asks for a code and a name; False when cancelled or when the code is empty or, for a new
    ''' code, already used in the file.
    ''' </summary>
    Private Function AskCodeName(lspecFile As String, prompt As String, ByRef code As String, ByRef name As String) As Boolean
        Dim oldCode = code
        code = InputBox(prompt & " code:", Title, code).Trim
        If code = "" Then Return False
        If Not String.Equals(code, oldCode, StringComparison.OrdinalIgnoreCase) AndAlso LotSpecXml.GetRuleCodes(LotSpecXml.GetXdoc(lspecFile)).ContainsKey(code.ToLower) Then
            MessageBox.Show("The code '" & code & "' is already used.", Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If
        name = InputBox(prompt & " name:", Title, name).Trim
        Return True
    End Function

    Private Function Confirm(text As String) As Boolean
        Return MessageBox.Show(text, Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
    End Function

    Private Function IsOwnGroup(lspecFile As String, grp As OptGroup) As Boolean
        Return grp IsNot Nothing AndAlso LotSpecXml.GetOptGroups(lspecFile, Nothing, Nothing, False).Any(Function(g) String.Equals(g.Code, grp.Code, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function UniqueCode(lspecFile As String, code As String) As String
        Dim codes = LotSpecXml.GetRuleCodes(LotSpecXml.GetXdoc(lspecFile))
        Dim result = code & "-COPY"
        Dim i = 1
        While codes.ContainsKey(result.ToLower)
            i += 1
            result = code & "-COPY" & i
        End While
        Return result
    End Function

    ''' <summary>
    ''' Returns the edited group, or the group itself when cancelled.
    ''' </summary>
    Public Function EditOptGroup(grp As OptGroup, lspecFile As String) As OptGroup
        Dim code = grp.Code, name = grp.Name
        If Not AskCodeName(lspecFile, "Option Group", code, name) Then Return grp
        Dim edited As New OptGroup(code, name) With {.Description = grp.Description}
        LotSpecXml.SaveOptGroup(lspecFile, grp.Code, edited)
        Return edited
    End Function

    ''' <summary>
    ''' Returns the edited selection, or the selection itself when cancelled.
    ''' </summary>
    Public Function EditOptSel(sel As OptSel, lspecFile As String) As OptSel
        Dim code = sel.Code, name = sel.Name
        If Not AskCodeName(lspecFile, "Option", code, name) Then Return sel
        Dim edited As New OptSel(code, name) With {.Description = sel.Description, .OptGroup = sel.OptGroup}
        LotSpecXml.SaveOptSel(lspecFile, sel.OptGroup.Code, sel.Code, edited)
        Return edited
    End Function

    Public Function DelOptGroup(grp As OptGroup, lspecFile As String) As Boolean
        If Not Confirm("Delete the Option Group '" & grp.Name & "' and its Option Selections?") Then Return False
        LotSpecXml.DeleteOptGroup(lspecFile, grp.Code)
        Return True
    End Function

    Public Function DelOptSel(sel As OptSel, lspecFile As String) As Boolean
        If Not Confirm("Delete the Option Selection '" & sel.Name & "'?") Then Return False
        LotSpecXml.DeleteOptSel(lspecFile, sel.Code)
        Return True
    End Function

    Public Sub AddOptGroup(lspecFile As String)
        Dim code = "", name = ""
        If AskCodeName(lspecFile, "New Option Group", code, name) Then LotSpecXml.SaveOptGroup(lspecFile, "", New OptGroup(code, name))
    End Sub

    Public Sub AddOptSel(grp As OptGroup, lspecFile As String)
        If Not IsOwnGroup(lspecFile, grp) Then
            MessageBox.Show("Select an Option Group of this file.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Dim code = "", name = ""
        If AskCodeName(lspecFile, "New Option in '" & grp.Name & "'", code, name) Then LotSpecXml.SaveOptSel(lspecFile, grp.Code, "", New OptSel(code, name))
    End Sub

    ''' <summary>
    ''' Copies a group (linked ones included) into the file; the copy and its selections get
    ''' "-COPY" codes.
    ''' </summary>
    Public Sub CopyOptGroup(obj As Object, lspecFile As String)
        Dim grp As OptGroup = obj
        CopyGroupWith(lspecFile, grp, grp.OptSels)
    End Sub

    ''' <summary>
    ''' Copies a selection into its group; a selection of a linked group is copied into a copy of
    ''' that group.
    ''' </summary>
    Public Sub CopyOptSel(obj As Object, lspecFile As String)
        Dim sel As OptSel = obj
        If Not IsOwnGroup(lspecFile, sel.OptGroup) Then
            CopyGroupWith(lspecFile, sel.OptGroup, {sel})
            Exit Sub
        End If
        LotSpecXml.SaveOptSel(lspecFile, sel.OptGroup.Code, "", New OptSel(UniqueCode(lspecFile, sel.Code), sel.Name & " (Copy)") With {.Description = sel.Description})
    End Sub

    Private Sub CopyGroupWith(lspecFile As String, grp As OptGroup, sels As IEnumerable(Of OptSel))
        Dim code = UniqueCode(lspecFile, grp.Code)
        LotSpecXml.SaveOptGroup(lspecFile, "", New OptGroup(code, grp.Name & " (Copy)") With {.Description = grp.Description})
        For Each os In sels.ToList
            LotSpecXml.SaveOptSel(lspecFile, code, "", New OptSel(UniqueCode(lspecFile, os.Code), os.Name) With {.Description = os.Description})
        Next
    End Sub

    Private Function PickFile(title As String) As String
        Dim dlg As New Microsoft.Win32.OpenFileDialog With {.Filter = "xml files (*.xml)|*.xml", .Title = title}
        If dlg.ShowDialog() = True Then Return dlg.FileName
        Return Nothing
    End Function

    ''' <summary>
    ''' Imports from a chosen file the groups whose code is not among groups, and into the
    ''' existing groups the selections whose code the file does not use yet.
    ''' </summary>
    Public Sub ImportOpt(groups As List(Of OptGroup), lspecFile As String)
        Dim source = PickFile("Import Options")
        If source Is Nothing Then Exit Sub
        Dim count = 0
        For Each grp In LotSpecXml.GetOptGroups(source, Nothing, Nothing, False)
            Dim target = groups.FirstOrDefault(Function(g) String.Equals(g.Code, grp.Code, StringComparison.OrdinalIgnoreCase))
            If target Is Nothing Then
                LotSpecXml.SaveOptGroup(lspecFile, "", grp)
                target = grp
                count += 1
            End If
            Dim codes = LotSpecXml.GetRuleCodes(LotSpecXml.GetXdoc(lspecFile))
            For Each os In grp.OptSels.Where(Function(s) Not codes.ContainsKey(s.Code.ToLower))
                LotSpecXml.SaveOptSel(lspecFile, target.Code, "", os)
                count += 1
            Next
        Next
        MessageBox.Show(count & " Option Group(s) and Option(s) imported.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Imports from a chosen file the option sets whose code the file does not have yet.
    ''' </summary>
    Public Sub ImportOptSet(lspecFile As String)
        Dim source = PickFile("Import Option Sets")
        If source Is Nothing Then Exit Sub
        Dim existing = LotSpecXml.GetOptSets(lspecFile)
        Dim count = 0
        For Each os In LotSpecXml.GetOptSets(source).Where(Function(s) Not existing.Any(Function(e) String.Equals(e.Code, s.Code, StringComparison.OrdinalIgnoreCase)))
            LotSpecXml.AddOptSet(lspecFile, os)
            count += 1
        Next
        MessageBox.Show(count & " Option Set(s) imported.", Title, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

End Module
