Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml.Linq
Imports LotSpec.Common.Models

''' <summary>
''' Reads and writes lotspec.xml and the per-user lotspec-&lt;user&gt;.xml. lotspec.xml has root
''' LotSpec with the sections ProjectSettings (attributes), OptGroups (OptGroup Code/Name/
''' Description holding OptSel Code/Name/Description), OptSets (OptSet Code/Name/Description,
''' Default="true" on the default set, holding OptSel Code), OptionLinks (OptionLink FilePath/Rule;
''' the linked file has the same OptGroups section), ProjectFiles and SolveRoutines (SettingTools).
''' The user file has root LotSpecUser with SolveSettings (attributes), OptSels/OptSel Code,
''' FileSels/File GUID, OptSetSels/OptSet Code and OptSetFileSels/File GUID. Codes are matched
''' without regard to case.
''' </summary>
Public Module LotSpecXml

#Region "Document"

    ''' <summary>
    ''' A missing file or an empty path gives an in-memory document with an empty LotSpec root, so
    ''' readers see empty sections instead of failing. SetBaseUri records where the file was loaded
    ''' from; DocDir needs it to resolve relative option link paths, and an in-memory document has
    ''' no base URI.
    ''' </summary>
    Public Function GetXdoc(path As String) As XDocument
        If Not String.IsNullOrEmpty(path) AndAlso File.Exists(path) Then Return XDocument.Load(path, LoadOptions.SetBaseUri)
        Return New XDocument(New XElement("LotSpec"))
    End Function

    ''' <summary>
    ''' Within this module every caller passes True, so the files are written indented.
    ''' </summary>
    Public Sub SaveXdoc(xDoc As XDocument, path As String, indent As Boolean)
        xDoc.Save(path, If(indent, SaveOptions.None, SaveOptions.DisableFormatting))
    End Sub

    ''' <summary>
    ''' An existing file is left untouched; the new file has only the LotSpec root, and Section adds
    ''' each section the first time it is written.
    ''' </summary>
    Public Sub CreateNewFileIfDontExist(path As String)
        If Not File.Exists(path) Then SaveXdoc(New XDocument(New XElement("LotSpec")), path, True)
    End Sub

    ''' <summary>
    ''' True when the root of the file has the named section; with create, a missing section is
    ''' added to an existing file.
    ''' </summary>
    Public Function ValRootElem(path As String, elementName As String, create As Boolean) As Boolean
        ' The existence check comes first because GetXdoc would otherwise hand back an in-memory
        ' document, and with create a new file would be written at path.
        If Not File.Exists(path) Then Return False
        Dim xDoc = GetXdoc(path)
        If xDoc.Root.Element(elementName) IsNot Nothing Then Return True
        If Not create Then Return False
        xDoc.Root.Add(New XElement(elementName))
        SaveXdoc(xDoc, path, True)
        Return True
    End Function

    ''' <summary>
    ''' Adding a missing section changes only the in-memory document. Inside Update the save
    ''' follows, so the first write to a file without, for example, OptSets creates that section; a
    ''' delete through FindSetElems creates it too.
    ''' </summary>
    Private Function Section(xDoc As XDocument, name As String) As XElement
        Dim el = xDoc.Root.Element(name)
        If el Is Nothing Then
            el = New XElement(name)
            xDoc.Root.Add(el)
        End If
        Return el
    End Function

    ''' <summary>
    ''' CStr of a missing XAttribute is Nothing, which If turns into "", so callers can call ToLower
    ''' and compare without null checks; a missing attribute and an empty one read the same.
    ''' </summary>
    Private Function Att(el As XElement, name As String) As String
        Return If(CStr(el.Attribute(name)), "")
    End Function

    ''' <summary>
    ''' Ordinal and case-insensitive, so "gar2" matches "GAR2"; two Nothing values are equal, but
    ''' Nothing and "" are not.
    ''' </summary>
    Private Function SameCode(a As String, b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Edits the file at path: loads it (or a new document), runs edit and saves.
    ''' </summary>
    Private Sub Update(path As String, edit As Action(Of XDocument))
        ' Each edit reloads the file from disk, so it never works on a stale copy a caller may
        ' hold. When the file is missing, the edit runs on a new LotSpec document and the save
        ' creates the file.
        Dim xDoc = GetXdoc(path)
        edit(xDoc)
        SaveXdoc(xDoc, path, True)
    End Sub

#End Region

#Region "Option Groups and Selections"

    ''' <summary>
    ''' For a document loaded from C:\Plans\lotspec.xml the base URI's local path gives C:\Plans. A
    ''' document built in memory gives "", and Path.Combine then uses a link path exactly as stored.
    ''' </summary>
    Private Function DocDir(xDoc As XDocument) As String
        If xDoc Is Nothing OrElse String.IsNullOrEmpty(xDoc.BaseUri) Then Return ""
        Return Path.GetDirectoryName(New Uri(xDoc.BaseUri).LocalPath)
    End Function

    ''' <summary>
    ''' Default codes come from every OptSet flagged Default="true" in this file, in lower case, and
    ''' are applied to own and linked groups alike. Own groups come first, then each linked file in
    ''' link order. Only the OptGroups of a linked file are read, so its own option links are not
    ''' followed, and a link whose file is missing is skipped without notice.
    ''' </summary>
    Private Function ReadGroups(xDoc As XDocument, includeLinked As Boolean) As List(Of OptGroup)
        Dim groups As New List(Of OptGroup)
        If xDoc Is Nothing OrElse xDoc.Root Is Nothing Then Return groups
        Dim defaults = xDoc.Root.Elements("OptSets").Elements("OptSet").Where(Function(e) Att(e, "Default").ToLower = "true").
            Elements("OptSel").Select(Function(e) Att(e, "Code").ToLower).ToList
        groups.AddRange(ReadGroupElems(xDoc, False, defaults))
        If includeLinked Then
            For Each ol In ReadLinks(xDoc)
                ' Path.Combine returns FilePath itself when it is rooted, so absolute link paths
                ' work as stored and relative ones resolve against this file's folder.
                Dim linkPath = Path.Combine(DocDir(xDoc), ol.FilePath)
                If File.Exists(linkPath) Then groups.AddRange(ReadGroupElems(GetXdoc(linkPath), True, defaults))
            Next
        End If
        Return groups
    End Function

    ''' <summary>
    ''' Each selection gets a reference to its group object and the linked flag. IsDefault compares
    ''' lower-cased codes, so a default written as "GAR2" marks a selection coded "gar2".
    ''' </summary>
    Private Function ReadGroupElems(xDoc As XDocument, linked As Boolean, defaults As List(Of String)) As List(Of OptGroup)
        Dim groups As New List(Of OptGroup)
        For Each ge In xDoc.Root.Elements("OptGroups").Elements("OptGroup")
            Dim grp As New OptGroup(Att(ge, "Code"), Att(ge, "Name")) With {.Description = Att(ge, "Description"), .IsLinked = linked}
            For Each se In ge.Elements("OptSel")
                grp.OptSels.Add(New OptSel(Att(se, "Code"), Att(se, "Name")) With {
                    .Description = Att(se, "Description"), .OptGroup = grp, .IsLinked = linked, .IsDefault = defaults.Contains(Att(se, "Code").ToLower)})
            Next
            groups.Add(grp)
        Next
        Return groups
    End Function

    ''' <summary>
    ''' The codes a rule may name (group and selection codes, linked ones included), keyed by
    ''' lower case.
    ''' </summary>
    Friend Function GetRuleCodes(xDoc As XDocument) As Dictionary(Of String, String)
        ' Lower-case keys make the lookup case-insensitive. When a group and a selection share a
        ' code apart from case, the spelling read last is kept as the value. Empty codes are
        ' skipped. EditOptionTools uses this map to reject a code already used in this file or any
        ' linked file.
        Dim codes As New Dictionary(Of String, String)
        For Each grp In ReadGroups(xDoc, True)
            For Each code In {grp.Code}.Concat(grp.OptSels.Select(Function(s) s.Code))
                If Not String.IsNullOrEmpty(code) Then codes(code.ToLower) = code
            Next
        Next
        Return codes
    End Function

    ''' <summary>
    ''' The option groups of the file (and, with includeLinked, of its option links). Selections
    ''' whose code is in preselect are selected.
    ''' </summary>
    Public Function GetOptGroups(lspecFile As String, preselect As List(Of OptSel), unused As Object, includeLinked As Boolean) As ObservableCollection(Of OptGroup)
        ' With preselect Nothing, selection states stay as constructed. With any list, even an
        ' empty one, every selection is set, so an empty list clears them all. A group is then
        ' selected when any of its selections is, the same rule EvalSelections.EvalOptions
        ' applies. Edits to the returned collection are not written back to the file.
        Dim groups = ReadGroups(GetXdoc(lspecFile), includeLinked)
        If preselect IsNot Nothing Then
            For Each grp In groups
                For Each os In grp.OptSels
                    os.IsSelected = preselect.Any(Function(p) SameCode(p.Code, os.Code))
                Next
                grp.IsSelected = grp.OptSels.Any(Function(os) os.IsSelected)
            Next
        End If
        Return New ObservableCollection(Of OptGroup)(groups)
    End Function

    ''' <summary>
    ''' Flattened in read order: selections of this file first, then those of linked files.
    ''' </summary>
    Public Function GetOptSels(lspecFile As String, includeLinked As Boolean) As ObservableCollection(Of OptSel)
        Return New ObservableCollection(Of OptSel)(ReadGroups(GetXdoc(lspecFile), includeLinked).SelectMany(Function(g) g.OptSels))
    End Function

    ''' <summary>
    ''' Takes the first code match, so a selection of this file wins over a linked one with the same
    ''' code; Nothing when no code matches.
    ''' </summary>
    Public Function GetOptSel(lspecFile As String, key As OptSel, includeLinked As Boolean) As OptSel
        Return GetOptSels(lspecFile, includeLinked).FirstOrDefault(Function(os) SameCode(os.Code, key.Code))
    End Function

    ''' <summary>
    ''' Adds the group when originalCode is empty, otherwise rewrites the group with that code.
    ''' Its selections are kept.
    ''' </summary>
    Public Sub SaveOptGroup(lspecFile As String, originalCode As String, grp As OptGroup)
        ' With an empty originalCode the predicate is false for every element, so a new group is
        ' appended; an originalCode that matches nothing also appends. Only the three attributes
        ' are set, so the group's OptSel children stay in place. Code uniqueness is not checked
        ' here; EditOptionTools.AskCodeName does that first.
        Update(lspecFile, Sub(xDoc)
                              Dim ge = Section(xDoc, "OptGroups").Elements("OptGroup").FirstOrDefault(Function(e) Not String.IsNullOrEmpty(originalCode) AndAlso SameCode(Att(e, "Code"), originalCode))
                              If ge Is Nothing Then
                                  ge = New XElement("OptGroup")
                                  Section(xDoc, "OptGroups").Add(ge)
                              End If
                              ge.SetAttributeValue("Code", grp.Code)
                              ge.SetAttributeValue("Name", grp.Name)
                              ge.SetAttributeValue("Description", If(grp.Description, ""))
                          End Sub)
    End Sub

    ''' <summary>
    ''' The group's selections go with it. Option sets that list those selection codes keep them,
    ''' and ReadSets then marks those sets disabled.
    ''' </summary>
    Public Sub DeleteOptGroup(lspecFile As String, code As String)
        Update(lspecFile, Sub(xDoc) xDoc.Root.Elements("OptGroups").Elements("OptGroup").Where(Function(e) SameCode(Att(e, "Code"), code)).Remove())
    End Sub

    ''' <summary>
    ''' Adds the selection to the group groupCode when originalCode is empty, otherwise rewrites
    ''' the selection with that code.
    ''' </summary>
    Public Sub SaveOptSel(lspecFile As String, groupCode As String, originalCode As String, sel As OptSel)
        ' Exit Sub leaves only the lambda: when groupCode is not a group of this file, for example
        ' a group from a linked file, the unchanged document is still saved.
        ' EditOptionTools.AddOptSel checks IsOwnGroup for that reason. An existing selection is
        ' looked up only inside the matched group.
        Update(lspecFile, Sub(xDoc)
                              Dim ge = Section(xDoc, "OptGroups").Elements("OptGroup").FirstOrDefault(Function(e) SameCode(Att(e, "Code"), groupCode))
                              If ge Is Nothing Then Exit Sub
                              Dim se = ge.Elements("OptSel").FirstOrDefault(Function(e) Not String.IsNullOrEmpty(originalCode) AndAlso SameCode(Att(e, "Code"), originalCode))
                              If se Is Nothing Then
                                  se = New XElement("OptSel")
                                  ge.Add(se)
                              End If
                              se.SetAttributeValue("Code", sel.Code)
                              se.SetAttributeValue("Name", sel.Name)
                              se.SetAttributeValue("Description", If(sel.Description, ""))
                          End Sub)
    End Sub

    ''' <summary>
    ''' Removes matching selections from every group in this file. Option set entries are left in
    ''' place, which is why GetOptSetsContaining can still find the sets afterwards.
    ''' </summary>
    Public Sub DeleteOptSel(lspecFile As String, code As String)
        Update(lspecFile, Sub(xDoc) xDoc.Root.Elements("OptGroups").Elements("OptGroup").Elements("OptSel").Where(Function(e) SameCode(Att(e, "Code"), code)).Remove())
    End Sub

#End Region

#Region "Option Sets"

    ''' <summary>
    ''' Each code stored in a set is resolved against the group selections, including linked ones
    ''' when asked. An unresolved code is dropped and sets IsEnabled to False. For example, a set
    ''' listing A and B, where B has been deleted, yields OptSels {A} and IsEnabled False. Sets are
    ''' read only from this file's OptSets, never from linked files.
    ''' </summary>
    Private Function ReadSets(xDoc As XDocument, includeLinked As Boolean) As List(Of OptSet)
        Dim sels = ReadGroups(xDoc, includeLinked).SelectMany(Function(g) g.OptSels).ToList
        Dim sets As New List(Of OptSet)
        For Each se In xDoc.Root.Elements("OptSets").Elements("OptSet")
            Dim os As New OptSet(Att(se, "Code"), Att(se, "Name")) With {.Description = Att(se, "Description")}
            For Each code In se.Elements("OptSel").Select(Function(e) Att(e, "Code"))
                Dim sel = sels.FirstOrDefault(Function(s) SameCode(s.Code, code))
                If sel Is Nothing Then
                    os.IsEnabled = False
                Else
                    os.OptSels.Add(sel)
                End If
            Next
            sets.Add(os)
        Next
        Return sets
    End Function

    Public Function GetOptSets(lspecFile As String) As ObservableCollection(Of OptSet)
        Return GetOptSets(GetXdoc(lspecFile))
    End Function

    ''' <summary>
    ''' Lets a caller that already loaded the document avoid a second load. A document without a
    ''' base URI cannot resolve relative links, so their selections count as unresolved.
    ''' </summary>
    Public Function GetOptSets(xDoc As XDocument) As ObservableCollection(Of OptSet)
        Return New ObservableCollection(Of OptSet)(ReadSets(xDoc, True))
    End Function

    ''' <summary>
    ''' The set with the code of key, or Nothing when the file has none.
    ''' </summary>
    Public Function GetOptSet(lspecFile As String, key As OptSet, includeLinked As Boolean) As OptSet
        Return GetOptSet(GetXdoc(lspecFile), key, includeLinked)
    End Function

    ''' <summary>
    ''' All sets are rebuilt on each call; the lookup uses key.Code alone.
    ''' </summary>
    Public Function GetOptSet(xDoc As XDocument, key As OptSet, includeLinked As Boolean) As OptSet
        Return ReadSets(xDoc, includeLinked).FirstOrDefault(Function(os) SameCode(os.Code, key.Code))
    End Function

    ''' <summary>
    ''' The selections of the default option set (the set marked Default="true"), or an empty list.
    ''' </summary>
    Public Function GetDefaultOptSetOptSels(lspecFile As String, includeLinked As Boolean) As List(Of OptSel)
        ' Only the first flagged set is used here, while ReadGroups marks IsDefault from every
        ' flagged set. A new OptSet carrying just the code is enough because GetOptSet matches on
        ' Code alone.
        Dim xDoc = GetXdoc(lspecFile)
        Dim def = xDoc.Root.Elements("OptSets").Elements("OptSet").FirstOrDefault(Function(e) Att(e, "Default").ToLower = "true")
        If def Is Nothing Then Return New List(Of OptSel)
        Return GetOptSet(xDoc, New OptSet(Att(def, "Code")), includeLinked).OptSels.ToList
    End Function

    ''' <summary>
    ''' Matched on the codes written in each set, so it still finds the sets of a selection that
    ''' was just deleted (the options palette deletes first, then offers these sets).
    ''' </summary>
    Public Function GetOptSetsContaining(lspecFile As String, sel As OptSel) As IEnumerable(Of OptSet)
        ' A set that lists the selection twice is returned once, because the filter runs over the
        ' sets. Sets containing a selection that was just deleted come back with IsEnabled False
        ' from ReadSets.
        Dim xDoc = GetXdoc(lspecFile)
        Dim codes = xDoc.Root.Elements("OptSets").Elements("OptSet").Where(Function(se) se.Elements("OptSel").Any(Function(e) SameCode(Att(e, "Code"), sel.Code))).Select(Function(se) Att(se, "Code")).ToList
        Return GetOptSets(xDoc).Where(Function(os) codes.Any(Function(c) SameCode(c, os.Code))).ToList
    End Function

    ''' <summary>
    ''' All OptSel children are replaced by the set's current selections in order, storing only
    ''' their codes. Other attributes such as Default are not touched, so an edited default set
    ''' keeps its flag, while an element from AddOptSet has none.
    ''' </summary>
    Private Sub WriteOptSet(se As XElement, os As OptSet)
        se.SetAttributeValue("Code", os.Code)
        se.SetAttributeValue("Name", If(os.Name, ""))
        se.SetAttributeValue("Description", If(os.Description, ""))
        se.Elements("OptSel").Remove()
        For Each sel In os.OptSels
            se.Add(New XElement("OptSel", New XAttribute("Code", sel.Code)))
        Next
    End Sub

    ''' <summary>
    ''' ToList takes a snapshot before callers remove or rewrite the elements, so changing the tree
    ''' does not disturb a live query.
    ''' </summary>
    Private Function FindSetElems(xDoc As XDocument, code As String) As IEnumerable(Of XElement)
        Return Section(xDoc, "OptSets").Elements("OptSet").Where(Function(e) SameCode(Att(e, "Code"), code)).ToList
    End Function

    ''' <summary>
    ''' The code is not checked against existing sets; EditOptionTools.ImportOptSet filters out
    ''' known codes before calling this.
    ''' </summary>
    Public Sub AddOptSet(lspecFile As String, os As OptSet)
        Update(lspecFile, Sub(xDoc)
                              Dim se As New XElement("OptSet")
                              WriteOptSet(se, os)
                              Section(xDoc, "OptSets").Add(se)
                          End Sub)
    End Sub

    ''' <summary>
    ''' The lookup uses original.Code, so the edit may rename the set. Every element with that code
    ''' is rewritten, so duplicates all take the edited values.
    ''' </summary>
    Public Sub EditOptSet(lspecFile As String, original As OptSet, edited As OptSet)
        Update(lspecFile, Sub(xDoc)
                              For Each se In FindSetElems(xDoc, original.Code)
                                  WriteOptSet(se, edited)
                              Next
                          End Sub)
    End Sub

    Public Sub DelOptSet(lspecFile As String, os As OptSet)
        Update(lspecFile, Sub(xDoc) FindSetElems(xDoc, os.Code).Remove())
    End Sub

    ''' <summary>
    ''' All removals happen in one load and save, whereas calling DelOptSet for each set would
    ''' reload and save the file once per set.
    ''' </summary>
    Public Sub DelOptSets(lspecFile As String, sets As IEnumerable(Of OptSet))
        Update(lspecFile, Sub(xDoc)
                              For Each os In sets
                                  FindSetElems(xDoc, os.Code).Remove()
                              Next
                          End Sub)
    End Sub

#End Region

#Region "Find and Replace"

    ''' <summary>
    ''' Renames a selection code inside every option set.
    ''' </summary>
    Public Sub FindReplaceOptSet(lspecFile As String, oldSel As OptSel, newSel As OptSel)
        ' Only set membership codes change; FindReplaceOptSelRules handles the rules. Setting an
        ' attribute does not change the tree's structure, so enumerating while writing is fine.
        Update(lspecFile, Sub(xDoc)
                              For Each se In Section(xDoc, "OptSets").Elements("OptSet").Elements("OptSel").Where(Function(e) SameCode(Att(e, "Code"), oldSel.Code))
                                  se.SetAttributeValue("Code", newSel.Code)
                              Next
                          End Sub)
    End Sub

    ''' <summary>
    ''' Replaces the code (as a whole token) in the rules of the project files, solve routines and
    ''' option links.
    ''' </summary>
    Public Sub FindReplaceOptSelRules(lspecFile As String, oldSel As OptSel, newSel As OptSel)
        ' Elements.Elements reaches only the items directly inside each root section, such as
        ' ProjectFiles entries and OptionLink elements. Deeper elements, and rules inside linked
        ' files, are not visited.
        Update(lspecFile, Sub(xDoc)
                              For Each el In xDoc.Root.Elements.Elements.Where(Function(e) e.Attribute("Rule") IsNot Nothing)
                                  el.SetAttributeValue("Rule", ReplaceRuleCode(Att(el, "Rule"), oldSel.Code, newSel.Code))
                              Next
                          End Sub)
    End Sub

    ''' <summary>
    ''' Parts are compared whole, so a part A10 is left alone when A1 is replaced. A rule without a
    ''' match is returned as written. A changed rule is rebuilt from DisplayText joined by single
    ''' spaces, so its spacing can differ from the original.
    ''' </summary>
    Friend Function ReplaceRuleCode(rule As String, oldCode As String, newCode As String) As String
        Dim parts = New OptRule(CType(Nothing, XDocument), rule).RuleParts
        If Not parts.Any(Function(p) SameCode(p.Text, oldCode)) Then Return rule
        Return String.Join(" ", parts.Select(Function(p) If(SameCode(p.Text, oldCode), newCode, p.DisplayText)))
    End Function

#End Region

#Region "Project Settings"

    ''' <summary>
    ''' A missing section returns the ProjectSettings defaults. Each number falls back to its
    ''' current default when missing or unparseable, and invariant culture reads "1.5" the same
    ''' under any locale. Booleans are true only for "true" in any case, so "1" or "yes" read as
    ''' False.
    ''' </summary>
    Public Function GetProjectSettings(lspecFile As String) As ProjectSettings
        Dim ps As New ProjectSettings
        Dim el = GetXdoc(lspecFile).Root.Element("ProjectSettings")
        If el Is Nothing Then Return ps
        Dim num = Function(n As String, d As Double) As Double
                      Dim v As Double
                      Return If(Double.TryParse(Att(el, n), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v), v, d)
                  End Function
        ps.IsRotatedPlan = Att(el, "IsRotatedPlan").ToLower = "true"
        ps.CenterLabelMaxObjectExtents = num("CenterLabelMaxObjectExtents", ps.CenterLabelMaxObjectExtents)
        ps.GroupLabelsMaxObjectDistance = num("GroupLabelsMaxObjectDistance", ps.GroupLabelsMaxObjectDistance)
        ps.IgnoreWarningsWithoutResolutions = Att(el, "IgnoreWarningsWithoutResolutions").ToLower = "true"
        ps.ReloadLinkedDrawingsAfterSolve = Att(el, "ReloadLinkedDrawingsAfterSolve").ToLower = "true"
        ps.XrayDatabase = Att(el, "XrayDatabase")
        Return ps
    End Function

    ''' <summary>
    ''' SetAttributeValue formats Double and Boolean values culture-independently ("true"/"false"),
    ''' matching how GetProjectSettings parses them. XrayDatabase is written as "" when Nothing,
    ''' since a Nothing value would remove the attribute.
    ''' </summary>
    Public Sub SaveProjectSettings(lspecFile As String, ps As ProjectSettings)
        Update(lspecFile, Sub(xDoc)
                              Dim el = Section(xDoc, "ProjectSettings")
                              el.SetAttributeValue("IsRotatedPlan", ps.IsRotatedPlan)
                              el.SetAttributeValue("CenterLabelMaxObjectExtents", ps.CenterLabelMaxObjectExtents)
                              el.SetAttributeValue("GroupLabelsMaxObjectDistance", ps.GroupLabelsMaxObjectDistance)
                              el.SetAttributeValue("IgnoreWarningsWithoutResolutions", ps.IgnoreWarningsWithoutResolutions)
                              el.SetAttributeValue("ReloadLinkedDrawingsAfterSolve", ps.ReloadLinkedDrawingsAfterSolve)
                              el.SetAttributeValue("XrayDatabase", If(ps.XrayDatabase, ""))
                          End Sub)
    End Sub

#End Region

#Region "Option Links"

    ''' <summary>
    ''' A missing FilePath reads as "". Path.Combine then yields the document folder itself, which
    ''' File.Exists rejects, so ReadGroups skips that link.
    ''' </summary>
    Private Function ReadLinks(xDoc As XDocument) As List(Of OptionLink)
        Return xDoc.Root.Elements("OptionLinks").Elements("OptionLink").Select(Function(e) New OptionLink(Att(e, "FilePath"), Att(e, "Rule"))).ToList
    End Function

    Public Function GetOptionLinks(lspecFile As String) As IEnumerable(Of OptionLink)
        Return ReadLinks(GetXdoc(lspecFile))
    End Function

    ''' <summary>
    ''' The link to linkFilePath held by the file, or a new link to it.
    ''' </summary>
    Public Function GetOptionLink(lspecFile As String, linkFilePath As String) As OptionLink
        ' Paths are compared ignoring case. The fallback link is not written to the file.
        Return If(GetOptionLinks(lspecFile).FirstOrDefault(Function(ol) SameCode(ol.FilePath, linkFilePath)), New OptionLink(linkFilePath, ""))
    End Function

    ''' <summary>
    ''' Writes an option file with no groups at path and returns a link to it.
    ''' </summary>
    Public Function CreateNewOptionLinkFile(path As String) As OptionLink
        ' An existing file at path is overwritten. The returned link keeps path as given, so an
        ' absolute path stays absolute when AddOptionLink stores it.
        SaveXdoc(New XDocument(New XElement("LotSpec", New XElement("OptGroups"))), path, True)
        Return New OptionLink(path, "")
    End Function

    Public Sub AddOptionLink(lspecFile As String, ol As OptionLink)
        Update(lspecFile, Sub(xDoc)
                              Dim links = Section(xDoc, "OptionLinks")
                              ' Exit Sub leaves only the lambda: a duplicate path adds nothing,
                              ' but the file is still saved, with OptionLinks created if it was
                              ' missing.
                              If links.Elements.Any(Function(e) SameCode(Att(e, "FilePath"), ol.FilePath)) Then Exit Sub
                              links.Add(New XElement("OptionLink", New XAttribute("FilePath", ol.FilePath), New XAttribute("Rule", If(ol.Rule, ""))))
                          End Sub)
    End Sub

    ''' <summary>
    ''' Every link with the original path is rewritten. The edited path is not checked against the
    ''' other links.
    ''' </summary>
    Public Sub EditOptionLink(lspecFile As String, original As OptionLink, edited As OptionLink)
        Update(lspecFile, Sub(xDoc)
                              For Each e In Section(xDoc, "OptionLinks").Elements.Where(Function(x) SameCode(Att(x, "FilePath"), original.FilePath))
                                  e.SetAttributeValue("FilePath", edited.FilePath)
                                  e.SetAttributeValue("Rule", If(edited.Rule, ""))
                              Next
                          End Sub)
    End Sub

    Public Sub DelOptionLink(lspecFile As String, ol As OptionLink)
        Update(lspecFile, Sub(xDoc) Section(xDoc, "OptionLinks").Elements.Where(Function(x) SameCode(Att(x, "FilePath"), ol.FilePath)).Remove())
    End Sub

#End Region

#Region "User File"

    ''' <summary>
    ''' No base URI is kept because the user file holds no relative paths. A missing file gives an
    ''' empty LotSpecUser root, so every list reads empty and every solve setting reads False.
    ''' </summary>
    Private Function GetUserXdoc(userFile As String) As XDocument
        If Not String.IsNullOrEmpty(userFile) AndAlso File.Exists(userFile) Then Return XDocument.Load(userFile)
        Return New XDocument(New XElement("LotSpecUser"))
    End Function

    ''' <summary>
    ''' Children are taken whatever their element name, and lists of the same name are merged. A
    ''' missing attribute yields "".
    ''' </summary>
    Private Function GetUserList(userFile As String, listName As String, attName As String) As List(Of String)
        Return GetUserXdoc(userFile).Root.Elements(listName).Elements.Select(Function(e) Att(e, attName)).ToList
    End Function

    ''' <summary>
    ''' Any existing lists of that name are dropped and one is written in their place, so the values
    ''' replace the old ones rather than merge. An empty values writes an empty list element. Other
    ''' sections are kept, and a missing file is created.
    ''' </summary>
    Private Sub SaveUserList(userFile As String, listName As String, itemName As String, attName As String, values As IEnumerable(Of String))
        Dim xDoc = GetUserXdoc(userFile)
        xDoc.Root.Elements(listName).Remove()
        xDoc.Root.Add(New XElement(listName, values.Select(Function(v) New XElement(itemName, New XAttribute(attName, v)))))
        SaveXdoc(xDoc, userFile, True)
    End Sub

    ''' <summary>
    ''' The attribute name must match key exactly; a missing file, section or attribute gives False.
    ''' </summary>
    Public Function GetUserSolveSetting(userFile As String, key As String) As Boolean
        Dim el = GetUserXdoc(userFile).Root.Element("SolveSettings")
        Return el IsNot Nothing AndAlso Att(el, key).ToLower = "true"
    End Function

    ''' <summary>
    ''' The Boolean is written as "true"/"false", which GetUserSolveSetting reads back.
    ''' </summary>
    Public Sub SaveUserSolveSetting(userFile As String, key As String, value As Boolean)
        Dim xDoc = GetUserXdoc(userFile)
        Section(xDoc, "SolveSettings").SetAttributeValue(key, value)
        SaveXdoc(xDoc, userFile, True)
    End Sub

    Public Function GetUserFileSels(userFile As String) As IEnumerable(Of String)
        Return GetUserList(userFile, "FileSels", "GUID")
    End Function

    Public Sub SaveUserFileSels(userFile As String, guids As List(Of String))
        SaveUserList(userFile, "FileSels", "File", "GUID", guids)
    End Sub

    ''' <summary>
    ''' The saved selection codes; EvalSelections.LoadUserOptSels applies them to option groups.
    ''' </summary>
    Public Function GetUserOptSels(userFile As String) As List(Of String)
        Return GetUserList(userFile, "OptSels", "Code")
    End Function

    ''' <summary>
    ''' Only codes are stored; EvalSelections.LoadUserOptSels matches them ignoring case.
    ''' </summary>
    Public Sub SaveUserOptSels(userFile As String, sels As List(Of OptSel))
        SaveUserList(userFile, "OptSels", "OptSel", "Code", sels.Select(Function(s) s.Code))
    End Sub

    Public Function GetUserOptSetSels(userFile As String) As List(Of OptSet)
        ' Each OptSet carries only its code; GetOptSet can still resolve it against the lotspec
        ' file because it matches on Code alone.
        Return GetUserList(userFile, "OptSetSels", "Code").Select(Function(c) New OptSet(c)).ToList
    End Function

    Public Sub SaveUserOptSetSels(userFile As String, sets As List(Of OptSet))
        SaveUserList(userFile, "OptSetSels", "OptSet", "Code", sets.Select(Function(s) s.Code))
    End Sub

    Public Function GetUserOptSetFileSels(userFile As String) As List(Of String)
        Return GetUserList(userFile, "OptSetFileSels", "GUID")
    End Function

    Public Sub SaveUserOptSetFileSels(userFile As String, guids As List(Of String))
        SaveUserList(userFile, "OptSetFileSels", "File", "GUID", guids)
    End Sub

#End Region

End Module
