' Reads and writes LotSpec settings kept in two stores. One is the lotspec.xml file, whose
' ProjectFiles and SolveRoutines lists are edited with LINQ to XML. The other is extensible
' storage entities attached to the project information element, views, sheets, wall types and view
' sheet sets. Each XML editor loads the file, changes one element found by its GUID attribute,
' saves through LotSpecXml.SaveXdoc and reports errors in a message box. Each storage saver runs
' its own Transaction and deletes the old entity before writing a new one, so stored entities
' mirror the models passed in. Getters build ViewModel, ViewGroup and similar models that the
' matching savers take back, and the routines at the end decide whether solving or creating
' lotspec.xml may go ahead.
Imports System.Collections.ObjectModel
Imports System.Configuration
Imports System.IO
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Models

''' <summary>
''' The module holds no fields, so every call reads the file or document afresh, and models returned
''' earlier go stale once another call saves.
''' </summary>
Public Module SettingTools

#Region "lotspec.xml File"

#Region "Project File"

    ''' <summary>
    ''' Returns the entries under ProjectFiles, sorted by SolveOrder and then FileName. Any
    ''' exception, such as a missing attribute or a malformed file, yields an empty list instead of
    ''' an error, so callers cannot tell a broken file from an empty one.
    ''' </summary>
    Public Function GetProjectFiles(path As String) As List(Of ProjectFile)
        Dim projDir As DirectoryInfo = LotSpecDefaults.GetProjectDir(path)
        Dim ProjectFiles As New List(Of ProjectFile)

        Try
            ' The third argument is False here and in the edit and delete routines, and True only
            ' in the two add routines. When the check fails, the empty list built above is
            ' returned.
            If LotSpecXml.ValRootElem(path, "ProjectFiles", False) Then
                Dim xDoc As XDocument = XDocument.Load(path)

                ' The final sort at the return decides the order, but this query still reads
                ' FileName on every element, so an element lacking that attribute throws here and
                ' the whole read falls to the catch.
                Dim projFileElems = xDoc.Root.Element("ProjectFiles").Elements.OrderBy(Function(xelem) xelem.Attribute("FileName").Value)
                ' Count enumerates the ordered query. A ProjectFiles element with no children
                ' therefore returns the empty list before any ProjectFile is built.
                If projFileElems.Count < 1 Then
                    Return ProjectFiles
                End If

                For Each pfElem In projFileElems
                    ' All five attributes must be present, because .Value on a missing attribute
                    ' throws and the catch then returns an empty list. The constructor receives
                    ' the raw attribute strings.
                    Dim pf As New ProjectFile(pfElem.Attribute("SolveOrder").Value, pfElem.Attribute("FileName").Value, pfElem.Attribute("SolvedFileName").Value, pfElem.Attribute("Rule").Value, pfElem.Attribute("GUID").Value)
                    ' Only files with a rule get a tooltip. A rule text "X" gives the tooltip
                    ' "Solve If : X".
                    If Not String.IsNullOrEmpty(pf.Rule) Then pf.ToolTip = "Solve If : " & pf.Rule

                    ProjectFiles.Add(pf)
                Next
            End If
        Catch ex As Exception
            Return New List(Of ProjectFile)
        End Try
        ' Order example: entries (SolveOrder 2, "b"), (1, "c") and (1, "a") come back as (1, "a"),
        ' (1, "c"), (2, "b").
        Return ProjectFiles.OrderBy(Function(pf) pf.SolveOrder).ThenBy(Function(pf) pf.FileName).ToList
    End Function

    ''' <summary>
    ''' Appends one ProjectFile element carrying the model's five values, including the GUID that
    ''' later edits and deletes search by. Duplicates are not checked, so adding the same model
    ''' twice leaves two elements with one GUID, and those routines then act only on the first.
    ''' </summary>
    Public Sub AddProjectFile(path As String, pf As ProjectFile)
        Try
            ' A False result from ValRootElem ends the call silently, without the message box that
            ' exceptions produce.
            If Not LotSpecXml.ValRootElem(path, "ProjectFiles", True) Then Exit Sub

            Dim xDoc As XDocument = XDocument.Load(path)

            ' These attribute names must match the names GetProjectFiles reads and EditProjectFile
            ' updates. A renamed attribute makes every later read throw and return an empty list.
            Dim pfElem As New XElement("ProjectFile")

            'Attributes
            pfElem.Add(New XAttribute("SolveOrder", pf.SolveOrder))
            pfElem.Add(New XAttribute("FileName", pf.FileName))
            pfElem.Add(New XAttribute("SolvedFileName", pf.SolvedFileName))
            pfElem.Add(New XAttribute("Rule", pf.Rule))
            ' The GUID is written only here. EditProjectFile never changes it, so an entry keeps
            ' the identity it was added with.
            pfElem.Add(New XAttribute("GUID", pf.GUID))

            'Add Element to Document
            xDoc.Root.Element("ProjectFiles").Add(pfElem)

            'Save Document
            LotSpecXml.SaveXdoc(xDoc, path, True)
        Catch ex As Exception
            ' Adding, editing and deleting all report errors to the user.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the four value attributes of the element whose GUID equals id and leaves the stored
    ''' GUID as it is. When no element matches, nothing is saved and no message appears.
    ''' </summary>
    Public Sub EditProjectFile(path As String, pf As ProjectFile, id As String)
        Try
            If Not LotSpecXml.ValRootElem(path, "ProjectFiles", False) Then Exit Sub

            Dim xDoc As XDocument = XDocument.Load(path)

            ' The lookup goes by the id argument, not pf.GUID. If GUIDs are duplicated, only the
            ' first match is changed. Any failure is reported, and the file is left unsaved.
            Dim curProjFileElems = xDoc.Root.Element("ProjectFiles").Elements.Where(Function(xelem) xelem.Attribute("GUID").Value = id)
            If curProjFileElems.Count < 1 Then
                Exit Sub
            End If

            Dim xProjFileElem = curProjFileElems(0)
            xProjFileElem.Attribute("SolveOrder").SetValue(pf.SolveOrder)
            xProjFileElem.Attribute("FileName").SetValue(pf.FileName)
            xProjFileElem.Attribute("SolvedFileName").SetValue(pf.SolvedFileName)
            xProjFileElem.Attribute("Rule").SetValue(pf.Rule)

            LotSpecXml.SaveXdoc(xDoc, path, True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first ProjectFile element whose GUID equals pf.GUID. No other field of pf is
    ''' compared, so a model whose other values changed since loading still removes its stored
    ''' entry.
    ''' </summary>
    Public Sub DeleteProjectFile(path As String, pf As ProjectFile)
        Try
            If Not LotSpecXml.ValRootElem(path, "ProjectFiles", False) Then Exit Sub

            Dim xDoc As XDocument = XDocument.Load(path)

            ' An element without a GUID attribute makes this lookup throw. The exception is caught
            ' and shown, and the file stays unchanged.
            Dim curProjFileElems = xDoc.Root.Element("ProjectFiles").Elements.Where(Function(xelem) xelem.Attribute("GUID").Value = pf.GUID)
            If curProjFileElems.Count < 1 Then
                Exit Sub
            End If

            Dim xProjFileElem = curProjFileElems(0)
            ' Remove detaches the element from the loaded XDocument only; the file changes when
            ' SaveXdoc writes the document back.
            xProjFileElem.Remove()

            LotSpecXml.SaveXdoc(xDoc, path, True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

#Region "Solve Routines"

    ''' <summary>
    ''' Reads solve routines in the order they appear in the file; nothing here sorts them by
    ''' SortOrder or SolvePhase. A failed conversion on any single element returns an empty list for
    ''' the whole file.
    ''' </summary>
    Public Function GetSolveRoutines(path As String) As List(Of RevitSolveRoutine)
        Dim SolveRoutines As New List(Of RevitSolveRoutine)

        Try
            ' A failed root check gives the same empty list as a file that lists no routines.
            If Not LotSpecXml.ValRootElem(path, "SolveRoutines", False) Then
                Return SolveRoutines
            End If

            Dim xDoc As XDocument = XDocument.Load(path)
            'Add Routines
            Dim srElems = xDoc.Root.Element("SolveRoutines").Elements.Select(Function(xelem) xelem)

            If srElems.Count < 1 Then
                Return SolveRoutines
            End If

            For Each srElem In srElems
                ' CDbl, CInt and CBool convert the attribute text. SolvePhase and RoutineType
                ' arrive as integers cast into the routine's enums. An IsEnabled text that CBool
                ' cannot parse, such as "yes", throws and sends the read to the catch.
                Dim sr As New RevitSolveRoutine(CDbl(srElem.Attribute("SortOrder").Value), CInt(srElem.Attribute("SolvePhase").Value), CInt(srElem.Attribute("RoutineType").Value), srElem.Attribute("RoutinePath").Value, srElem.Attribute("Rule").Value, CBool(srElem.Attribute("IsEnabled").Value), srElem.Attribute("GUID").Value)
                ' Relative paths are only recognised for Dynamo scripts whose path starts with
                ' ".", as in ".\scripts\a.dyn". The flag is not stored and is worked out again on
                ' each read. An empty path is not treated as relative.
                If sr.RoutineType = RevitSolveRoutine.SolveRoutineType.DynamoScript AndAlso Not String.IsNullOrEmpty(sr.RoutinePath) AndAlso sr.RoutinePath(0) = "." Then sr.IsRelativePath = True

                SolveRoutines.Add(sr)
            Next
        Catch ex As Exception
            Return New List(Of RevitSolveRoutine)
        End Try

        Return SolveRoutines
    End Function

    ''' <summary>
    ''' Appends a SolveRoutine element. IsRelativePath is not written, because GetSolveRoutines
    ''' derives it from the path on every read.
    ''' </summary>
    Public Sub AddSolveRoutine(path As String, sr As RevitSolveRoutine)
        Try
            If Not LotSpecXml.ValRootElem(path, "SolveRoutines", True) Then Exit Sub

            Dim xDoc As XDocument = XDocument.Load(path)

            Dim srElem As New XElement("SolveRoutine")

            'Attributes
            srElem.Add(New XAttribute("SortOrder", sr.SortOrder))
            ' Enums are stored as their integer values so that the reader can turn them back with
            ' CInt.
            srElem.Add(New XAttribute("SolvePhase", CInt(sr.SolvePhase)))
            srElem.Add(New XAttribute("RoutineType", CInt(sr.RoutineType)))
            srElem.Add(New XAttribute("RoutinePath", sr.RoutinePath))
            srElem.Add(New XAttribute("Rule", sr.Rule))
            ' XAttribute writes a Boolean as "true" or "false", which CBool accepts when the value
            ' is read back.
            srElem.Add(New XAttribute("IsEnabled", sr.IsEnabled))
            srElem.Add(New XAttribute("GUID", sr.GUID))
            'Add Element to Document
            xDoc.Root.Element("SolveRoutines").Add(srElem)

            'Save Document
            LotSpecXml.SaveXdoc(xDoc, path, True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as EditProjectFile. The element is found by id rather than sr.GUID,
    ''' all six value attributes are overwritten, and the GUID attribute stays as stored.
    ''' </summary>
    Public Sub EditSolveRoutine(path As String, sr As RevitSolveRoutine, id As String)
        Try
            If Not LotSpecXml.ValRootElem(path, "SolveRoutines", False) Then Exit Sub

            Dim xDoc As XDocument = XDocument.Load(path)

            Dim curSRElems = xDoc.Root.Element("SolveRoutines").Elements.Where(Function(xelem) xelem.Attribute("GUID").Value = id)
            If curSRElems.Count < 1 Then
                Exit Sub
            End If

            Dim xSRElem = curSRElems(0)
            xSRElem.Attribute("SortOrder").SetValue(sr.SortOrder)
            xSRElem.Attribute("SolvePhase").SetValue(CInt(sr.SolvePhase))
            xSRElem.Attribute("RoutineType").SetValue(CInt(sr.RoutineType))
            xSRElem.Attribute("RoutinePath").SetValue(sr.RoutinePath)
            xSRElem.Attribute("Rule").SetValue(sr.Rule)
            xSRElem.Attribute("IsEnabled").SetValue(sr.IsEnabled)

            LotSpecXml.SaveXdoc(xDoc, path, True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first SolveRoutine element whose GUID matches sr.GUID and saves. When nothing
    ''' matches, nothing is saved and no message is shown.
    ''' </summary>
    Public Sub DeleteSolveRoutine(path As String, sr As RevitSolveRoutine)
        Try
            If Not LotSpecXml.ValRootElem(path, "SolveRoutines", False) Then Exit Sub

            Dim xDoc As XDocument = XDocument.Load(path)

            Dim curSRElems = xDoc.Root.Element("SolveRoutines").Elements.Where(Function(xelem) xelem.Attribute("GUID").Value = sr.GUID)
            If curSRElems.Count < 1 Then
                Exit Sub
            End If

            Dim xSRElem = curSRElems(0)
            xSRElem.Remove()

            LotSpecXml.SaveXdoc(xDoc, path, True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

#End Region 'lotspec.xml File

#Region "Extended Stored Properties"

#Region "App Settings"

    ''' <summary>
    ''' Reads a key from the appSettings section of the executing assembly's own configuration file,
    ''' its location with ".config" appended, not the host application's file. For an absent key the
    ''' Settings indexer gives Nothing, so reading Value throws NullReferenceException to the
    ''' caller.
    ''' </summary>
    Public Function GetAppSetting(name As String) As String
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly.Location())
        Return config.AppSettings.Settings(name).Value
    End Function

    ''' <summary>
    ''' Overwrites an existing key and saves at once. The key must already exist, because the
    ''' indexer returns Nothing for an absent key and setting Value on it throws.
    ''' </summary>
    Public Sub SaveAppSetting(name As String, val As String)
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly.Location())

        config.AppSettings.Settings(name).Value = val
        ' Save writes the whole configuration file back next to the assembly.
        config.Save()
    End Sub

    ''' <summary>
    ''' Checks only assemblies already loaded into the current AppDomain, comparing the simple name
    ''' exactly. An add-in that is installed but not yet loaded reports False.
    ''' </summary>
    Public Function IsXrayInstalled() As Boolean
        Dim assemblies As Reflection.Assembly() = AppDomain.CurrentDomain.GetAssemblies()
        For Each assemb As System.Reflection.Assembly In assemblies
            If assemb.GetName.Name = "CGVisions.Revit.XRAY" Then Return True
        Next
        Return False
    End Function

#End Region

#Region "General Settings"

    ''' <summary>
    ''' Project-wide string settings live in a schema with a single string field named Value, on the
    ''' first project information element. With no entity the result is an empty string, or Nothing
    ''' when ReturnNothingIfEmpty is True. SaveGeneralProjectSetting never stores an empty string,
    ''' because it removes the entity instead.
    ''' </summary>
    Public Function GetGeneralProjectSetting(doc As Document, schem As Schema, Optional ReturnNothingIfEmpty As Boolean = False) As String
        Dim value As String = ""
        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        ' Indexing the collector yields its first element. The document must contain a project
        ' information element, or GetEntity below fails. Every project-level getter and saver in
        ' this module starts with this same lookup.
        Dim settingElem As Element = elemCollector(0)

        Dim settingEntity As Entity = settingElem.GetEntity(schem)
        ' IsValid is False when the element carries no entity of this schema. That is how an unset
        ' setting is detected throughout this module.
        If settingEntity.IsValid Then
            ' The schema passed in must define a string field named Value; a schema with another
            ' field name or type makes Get throw.
            value = settingEntity.Get(Of String)(schem.GetField("Value"))
        End If

        If ReturnNothingIfEmpty AndAlso String.IsNullOrEmpty(value) Then
            Return Nothing
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Replaces the setting inside one transaction: any existing entity is deleted, and a new one
    ''' is attached only for a non-empty value, so saving "" or Nothing clears the setting. The
    ''' caller must not already have a transaction open on doc, since this starts its own.
    ''' </summary>
    Public Sub SaveGeneralProjectSetting(doc As Document, schem As Schema, setValue As String)
        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim settingElem As Element = elemCollector(0)

        Using t As New Transaction(doc, "Save Setting")
            t.Start()

            ' SetEntity alone would overwrite an existing entity. The delete is what clears the
            ' setting when no new entity follows.
            If settingElem.GetEntity(schem).IsValid Then
                settingElem.DeleteEntity(schem)
            End If

            If Not String.IsNullOrEmpty(setValue) Then
                Dim setEntity As New Entity(schem)
                setEntity.Set(Of String)("Value", setValue)
                settingElem.SetEntity(setEntity)
            End If

            t.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' A missing entity reads as False, so an unset flag and a saved False look the same to
    ''' callers.
    ''' </summary>
    Public Function GetBoolProjectSetting(doc As Document, schem As Schema) As Boolean
        Dim value As Boolean = False
        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim settingElem As Element = elemCollector(0)

        Dim settingEntity As Entity = settingElem.GetEntity(schem)
        If settingEntity.IsValid Then
            value = settingEntity.Get(Of Boolean)(schem.GetField("Value"))
        End If

        Return value
    End Function

    ''' <summary>
    ''' Unlike the string saver, this always writes a value, including False, so after the first
    ''' save the entity always exists.
    ''' </summary>
    Public Sub SaveBoolProjectSetting(doc As Document, schem As Schema, setValue As Boolean)
        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim settingElem As Element = elemCollector(0)

        Using t As New Transaction(doc, "Save Setting")
            t.Start()
            If settingElem.GetEntity(schem).IsValid Then
                settingElem.DeleteEntity(schem)
            End If

            Dim setEntity As New Entity(schem)
            setEntity.Set(Of Boolean)("Value", setValue)
            settingElem.SetEntity(setEntity)

            t.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Returns -1 when no entity is stored, so a saved -1 reads exactly like an unset setting.
    ''' </summary>
    Public Function GetIntegerProjectSetting(doc As Document, schem As Schema) As Integer
        Dim value As Integer = -1
        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim settingElem As Element = elemCollector(0)

        Dim settingEntity As Entity = settingElem.GetEntity(schem)
        If settingEntity.IsValid Then
            value = settingEntity.Get(Of Integer)(schem.GetField("Value"))
        End If

        Return value
    End Function

    ''' <summary>
    ''' Always writes the given value and replaces any earlier entity; this saver has no way to
    ''' remove the entity.
    ''' </summary>
    Public Sub SaveIntegerProjectSetting(doc As Document, schem As Schema, setValue As Integer)
        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim settingElem As Element = elemCollector(0)

        Using t As New Transaction(doc, "Save Setting")
            t.Start()
            If settingElem.GetEntity(schem).IsValid Then
                settingElem.DeleteEntity(schem)
            End If

            Dim setEntity As New Entity(schem)
            setEntity.Set(Of Integer)("Value", setValue)
            settingElem.SetEntity(setEntity)

            t.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing when no entity exists or when the stored id is zero or negative. For
    ''' example, a stored ElementId.InvalidElementId, whose IntegerValue is -1, comes back as
    ''' Nothing, while an id of 12345 comes back unchanged.
    ''' </summary>
    Public Function GetElemIdProjectSetting(doc As Document, schem As Schema) As ElementId
        Dim value As ElementId = Nothing
        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim settingElem As Element = elemCollector(0)

        Dim settingEntity As Entity = settingElem.GetEntity(schem)
        If settingEntity.IsValid Then
            value = settingEntity.Get(Of ElementId)(schem.GetField("Value"))

            If value.IntegerValue <= 0 Then value = Nothing
        End If

        Return value
    End Function

    ''' <summary>
    ''' Passing Nothing removes the setting. Any other id, including an invalid one, is stored, and
    ''' GetElemIdProjectSetting filters it out on reading.
    ''' </summary>
    Public Sub SaveElemIdProjectSetting(doc As Document, schem As Schema, setValue As ElementId)
        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim settingElem As Element = elemCollector(0)

        Using t As New Transaction(doc, "Save Project Setting")
            t.Start()
            If settingElem.GetEntity(schem).IsValid Then
                settingElem.DeleteEntity(schem)
            End If

            If Not setValue Is Nothing Then
                Dim setEntity As New Entity(schem)
                setEntity.Set(Of ElementId)("Value", setValue)
                settingElem.SetEntity(setEntity)
            End If

            t.Commit()
        End Using
    End Sub

#End Region

#Region "View Settings"

    ''' <summary>
    ''' Lists plan views marked with the solve view schema, sorted by ViewTitle. Templates and views
    ''' carrying the master set marker are always excluded. With ForEdit True, every other plan view
    ''' is included whether it is marked or not.
    ''' </summary>
    Public Function GetSolveViews(doc As Document, Optional ForEdit As Boolean = False) As List(Of ViewModel)
        Dim SolveViews As New List(Of ViewModel)

        Dim SolveViewSchem As Schema = MySchemas.SolveViewSchema
        Dim MasterSetViewSchem As Schema = MySchemas.MasterSetViewSchema

        Dim elemCollector As New FilteredElementCollector(doc)
        ' OfClass(ViewPlan) admits only plan views, so elevations, sections, 3D views and sheets
        ' never appear here.
        elemCollector.OfClass(GetType(ViewPlan)).WhereElementIsNotElementType
        For Each vp As View In elemCollector
            ' The master set check runs before the solve marker check, so a view carrying both
            ' markers is left out even with ForEdit.
            If vp.IsTemplate OrElse vp.GetEntity(MasterSetViewSchem).IsValid Then Continue For

            Dim SolveViewEntity As Entity = vp.GetEntity(SolveViewSchem)
            If Not ForEdit AndAlso Not SolveViewEntity.IsValid Then Continue For

            Dim vm As New ViewModel(vp)

            SolveViews.Add(vm)
        Next

        'Set Order (sorted by name)
        SolveViews = SolveViews.OrderBy(Function(vm) vm.ViewTitle).ToList()

        Return SolveViews
    End Function

    ''' <summary>
    ''' Filters like GetSolveViews but takes every element in the Views and Sheets categories, so
    ''' sheets and any view type can be export views. Membership is the ExportViewSchema marker.
    ''' </summary>
    Public Function GetExportViews(doc As Document, Optional ForEdit As Boolean = False) As List(Of ViewModel)
        Dim ExportViews As New List(Of ViewModel)

        Dim ExportViewSchem As Schema = MySchemas.ExportViewSchema
        Dim MasterSetViewSchem As Schema = MySchemas.MasterSetViewSchema

        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.WhereElementIsNotElementType

        'Set Filter
        Dim viewCategories As New List(Of ElementFilter)
        ' The two category filters are joined with OR, so an element in either category passes.
        viewCategories.Add(New ElementCategoryFilter(BuiltInCategory.OST_Views))             'Views
        viewCategories.Add(New ElementCategoryFilter(BuiltInCategory.OST_Sheets))            'Sheets
        elemCollector.WherePasses(New LogicalOrFilter(viewCategories))

        For Each view As View In elemCollector
            If view.IsTemplate OrElse view.GetEntity(MasterSetViewSchem).IsValid Then Continue For

            Dim ExportViewEntity As Entity = view.GetEntity(ExportViewSchem)
            If Not ForEdit AndAlso Not ExportViewEntity.IsValid Then Continue For

            Dim vm As New ViewModel(view)
            ExportViews.Add(vm)
        Next

        'Set Order (sorted by name)
        ExportViews = ExportViews.OrderBy(Function(vm) vm.ViewTitle).ToList()

        Return ExportViews
    End Function

    ''' <summary>
    ''' Lists every non-template 3D view outside the master set, marked or not. ExportFBX and
    ''' ExportIFC are set from the presence of their two marker entities, so a view may carry both
    ''' flags, either one or neither.
    ''' </summary>
    Public Function GetExport3DViews(doc As Document) As List(Of ViewModel)
        Dim Export3DViews As New List(Of ViewModel)

        Dim ExportFBXViewSchem As Schema = MySchemas.ExportFBXViewSchema
        Dim ExportIFCViewSchem As Schema = MySchemas.ExportIFCViewSchema
        Dim MasterSetViewSchem As Schema = MySchemas.MasterSetViewSchema

        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.WhereElementIsNotElementType

        'Set Filter
        Dim viewCategories As New List(Of ElementFilter)
        viewCategories.Add(New ElementClassFilter(GetType(View3D)))
        elemCollector.WherePasses(New LogicalOrFilter(viewCategories))

        For Each view As View In elemCollector
            If view.IsTemplate OrElse view.GetEntity(MasterSetViewSchem).IsValid Then Continue For

            Dim vm As New ViewModel(view)

            If view.GetEntity(ExportFBXViewSchem).IsValid Then vm.ExportFBX = True
            If view.GetEntity(ExportIFCViewSchem).IsValid Then vm.ExportIFC = True

            Export3DViews.Add(vm)
        Next

        'Set Order (sorted by name)
        Export3DViews = Export3DViews.OrderBy(Function(vm) vm.ViewTitle).ToList()

        Return Export3DViews
    End Function

    ''' <summary>
    ''' Makes each listed view's FBX and IFC markers match the model flags. A marker is attached
    ''' only when missing and removed only when present, so views whose flags did not change are
    ''' left untouched. Views missing from the list keep whatever markers they had.
    ''' </summary>
    Public Sub SaveExport3DViews(doc As Document, Export3DViews As List(Of ViewModel))
        Dim ExportFBXViewSchem As Schema = MySchemas.ExportFBXViewSchema
        Dim ExportIFCViewSchem As Schema = MySchemas.ExportIFCViewSchema

        Using t As New Transaction(doc, "Save Export 3D Views")
            t.Start()

            ' The marker entities are created without any field values. Their presence alone
            ' records the choice, since GetExport3DViews only tests IsValid.
            For Each vm As ViewModel In Export3DViews
                If vm.ExportFBX Then
                    If Not vm.View.GetEntity(ExportFBXViewSchem).IsValid Then
                        vm.View.SetEntity(New Entity(ExportFBXViewSchem))
                    End If
                Else
                    If vm.View.GetEntity(ExportFBXViewSchem).IsValid Then vm.View.DeleteEntity(ExportFBXViewSchem)
                End If

                If vm.ExportIFC Then
                    If Not vm.View.GetEntity(ExportIFCViewSchem).IsValid Then
                        vm.View.SetEntity(New Entity(ExportIFCViewSchem))
                    End If
                Else
                    If vm.View.GetEntity(ExportIFCViewSchem).IsValid Then vm.View.DeleteEntity(ExportIFCViewSchem)
                End If
            Next

            t.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Builds the group tree for solve or export views from RefViews, giving each view a fresh
    ''' ViewModel whose IsChecked reflects the group schema marker. Without ForEdit only marked
    ''' views are kept. Groups are sorted by name; inside a group, sheets are ordered by sheet
    ''' number and then name, and other views by name. Any other ViewGroupType returns an empty
    ''' list.
    ''' </summary>
    Public Function GetViewGroups(xdoc As XDocument, doc As Document, vgt As ViewGroupType, RefViews As List(Of ViewModel), SolveViews As List(Of ViewModel), Optional ForEdit As Boolean = False) As List(Of ViewGroup)
        Dim ViewGroups As New List(Of ViewGroup)

        Dim ExportViewOptionSetsSchem As Schema = MySchemas.ExportViewOptionSetsSchema

        Dim vgSchem As Schema
        ' The group type picks the marker schema that decides membership: SolveViewSchema for
        ' solve views and ExportViewSchema for export views.
        If vgt = ViewGroupType.SolveViews Then
            vgSchem = MySchemas.SolveViewSchema
        ElseIf vgt = ViewGroupType.ExportViews Then
            vgSchem = MySchemas.ExportViewSchema
        Else
            Return ViewGroups
        End If

        For Each refView As ViewModel In RefViews
            Dim refViewElem As View = refView.View
            Dim vgEntity As Entity = refViewElem.GetEntity(vgSchem)
            ' Skipping unmarked views when ForEdit is False means every returned view is checked
            ' in that mode.
            If Not ForEdit AndAlso Not vgEntity.IsValid Then Continue For

            Dim vm As New ViewModel(refViewElem)
            ' IsChecked is nullable, as the GetValueOrDefault calls show; here it is always set to
            ' True or False.
            vm.IsChecked = vgEntity.IsValid

            If vgt = ViewGroupType.ExportViews Then
                If vm.IsChecked Then
                    'Get Optionset Codes for ExtensibleStorage Field
                    Dim ExportEntity As Entity = vm.View.GetEntity(ExportViewOptionSetsSchem)
                    If ExportEntity.IsValid Then
                        ' Only checked export views read their option sets. Each stored code is
                        ' looked up in the lotspec XML through a probe OptSet that carries just
                        ' the code. Codes for which GetOptSet returns Nothing are skipped, so they
                        ' drop out of the model and out of the next save.
                        For Each ocode As String In ExportEntity.Get(Of IList(Of String))("OptionSets")
                            Dim optset As OptSet = LotSpecXml.GetOptSet(xdoc, New OptSet(ocode, ""), True)
                            If Not optset Is Nothing Then vm.ExportOptionSets.Add(optset)
                        Next
                    End If
                End If
            End If

            'Check View Group
            Dim tmpVGs As List(Of ViewGroup) = ViewGroups.Where(Function(vg) vg.Name = refViewElem.Parameter(BuiltInParameter.VIEW_NAME).AsString).ToList
            ' A view joins the first existing group whose Name equals the view's VIEW_NAME
            ' parameter; otherwise a new ViewGroup is built from the view and holds it. Two views
            ' with the same name, such as a floor plan and a ceiling plan both named "Level 1",
            ' therefore share one group.
            If tmpVGs.Count > 0 Then
                tmpVGs(0).Views.Add(vm)
            Else
                Dim vg As New ViewGroup(refViewElem)
                vg.Views.Add(vm)
                ViewGroups.Add(vg)
            End If
        Next

        'Set Order (sorted by name)
        ViewGroups = ViewGroups.OrderBy(Function(vg) vg.Name).ToList()
        ' Each group's Views is replaced with a new ObservableCollection in sorted order rather
        ' than sorted in place.
        For Each vg As ViewGroup In ViewGroups
            If vg.ViewType = ViewType.DrawingSheet Then
                ' TryCast relies on every view in a DrawingSheet group being a ViewSheet. Sheets
                ' A101 "Plan" and A100 "Site" order as A100 and then A101.
                vg.Views = New ObservableCollection(Of ViewModel)(vg.Views.OrderBy(Function(vm) TryCast(vm.View, ViewSheet).SheetNumber).ThenBy(Function(vm) vm.View.Name).ToList)
            Else
                vg.Views = New ObservableCollection(Of ViewModel)(vg.Views.OrderBy(Function(vm) vm.View.Name).ToList)
            End If

            ' A group is marked checked when at least one of its views is checked. This loop never
            ' sets a group to False.
            If vg.Views.Where(Function(vmTmp) vmTmp.IsChecked.GetValueOrDefault).ToList.Count > 0 Then vg.IsChecked = True
        Next

        Return ViewGroups
    End Function

    ''' <summary>
    ''' Writes the group tree back as markers: checked views gain the schema marker if missing, and
    ''' unchecked views lose it. For export views, the option set entity is removed from every
    ''' listed view and rebuilt only for checked ones from OptSetSettings. That argument must be
    ''' supplied for export saves, because the loop iterates it directly.
    ''' </summary>
    Public Sub SaveViewGroups(doc As Document, vgt As ViewGroupType, ViewGroups As List(Of ViewGroup), Optional OptSetSettings As List(Of OptSetSettings) = Nothing)
        Dim ExportViewOptionSetsSchem As Schema = MySchemas.ExportViewOptionSetsSchema

        Dim vgSchem As Schema
        If vgt = ViewGroupType.SolveViews Then
            vgSchem = MySchemas.SolveViewSchema
        ElseIf vgt = ViewGroupType.ExportViews Then
            vgSchem = MySchemas.ExportViewSchema
        Else
            Exit Sub
        End If

        Using t As New Transaction(doc, "Save View Settings")
            t.Start()

            For Each vg As ViewGroup In ViewGroups
                For Each vm As ViewModel In vg.Views
                    If vgt = ViewGroupType.ExportViews Then
                        ' Option set entities are cleared for every listed view first, so an
                        ' export view that became unchecked loses its option sets as well.
                        If vm.View.GetEntity(ExportViewOptionSetsSchem).IsValid Then
                            vm.View.DeleteEntity(ExportViewOptionSetsSchem)
                        End If
                    End If

                    ' An IsChecked of Nothing counts as unchecked.
                    If vm.IsChecked.GetValueOrDefault Then
                        If Not vm.View.GetEntity(vgSchem).IsValid Then
                            vm.View.SetEntity(New Entity(vgSchem))
                        End If

                        If vgt = ViewGroupType.ExportViews Then
                            Dim optsetCodes As IList(Of String) = New List(Of String)
                            ' For each option set, every one of its export view groups is scanned
                            ' for a checked view with the same name as this view. Each matching
                            ' group adds the set's code once, so a view matched in two groups of
                            ' one option set stores that code twice. Matching is by view name, not
                            ' by element id.
                            For Each osset As OptSetSettings In OptSetSettings
                                For Each exportVG As ViewGroup In osset.ExportViewGroups
                                    Dim everVMs = exportVG.Views.Where(Function(vmTmp) vmTmp.View.Name = vm.View.Name AndAlso vmTmp.IsChecked.GetValueOrDefault)
                                    If everVMs.Count > 0 Then optsetCodes.Add(osset.OptSet.Code)
                                Next
                            Next
                            ' A checked export view that matches no option set gets no option set
                            ' entity, which GetViewGroups then reads as no options.
                            If optsetCodes.Count > 0 Then
                                Dim exportEntity As New Entity(ExportViewOptionSetsSchem)
                                exportEntity.Set("OptionSets", optsetCodes)
                                vm.View.SetEntity(exportEntity)
                            End If
                        End If
                    Else
                        ' Unchecked views lose only the group marker here; any other entities they
                        ' carry stay.
                        If vm.View.GetEntity(vgSchem).IsValid Then vm.View.DeleteEntity(vgSchem)
                    End If
                Next
            Next
            t.Commit()
        End Using
    End Sub

#End Region

#Region "ViewType Sidebar Settings"

#Region "AutoDim Settings"

#Region "Exterior AutoDim"

    ''' <summary>
    ''' Loads the lotspec XML, gets the marked solve view groups and fills each view model from its
    ''' exterior AutoDim entities: opening and wall dimension types, hide lists, relocate factors
    ''' and spacing. A view is checked only when it carries an AutoDimSpacing entity, whatever else
    ''' it stores.
    ''' </summary>
    Public Function GetExtAutoDimViewGroups(lspecfile As String, doc As Document) As List(Of ViewGroup)
        Dim xdoc As XDocument = XDocument.Load(lspecfile)

        'Attached Properties
        Dim AutoDimOpeningTypeSchem As Schema = MySchemas.AutoDimOpeningTypeSchema
        Dim AutoDimWallTypeSchem As Schema = MySchemas.AutoDimWallTypeSchema
        Dim AutoDimSpacingSchem As Schema = MySchemas.AutoDimSpacingSchema
        Dim HideDimensionsSchem As Schema = MySchemas.ExtOpgAutoDimHideDimensionsSchema
        Dim WallHideDimensionsSchem As Schema = MySchemas.ExtWallAutoDimHideDimensionsSchema
        Dim RelocateDimensionsSchem As Schema = MySchemas.ExtOpgAutoDimRelocateDimensionsSchema
        Dim WallRelocateDimensionsSchem As Schema = MySchemas.ExtWallAutoDimRelocateDimensionsSchema

        ' ForEdit stays False, so only views marked as solve views appear.
        Dim ViewGroups As List(Of ViewGroup) = GetViewGroups(xdoc, doc, ViewGroupType.SolveViews, GetSolveViews(doc), Nothing)

        For Each vg As ViewGroup In ViewGroups
            For Each vm As ViewModel In vg.Views
                Dim AutoDimOpeningTypeEntity As Entity = vm.View.GetEntity(AutoDimOpeningTypeSchem)
                Dim AutoDimWallTypeEntity As Entity = vm.View.GetEntity(AutoDimWallTypeSchem)
                Dim AutoDimSpacingEntity As Entity = vm.View.GetEntity(AutoDimSpacingSchem)
                Dim HideDimensionsEntity As Entity = vm.View.GetEntity(HideDimensionsSchem)
                Dim WallHideDimensionsEntity As Entity = vm.View.GetEntity(WallHideDimensionsSchem)
                Dim RelocateDimensionsEntity As Entity = vm.View.GetEntity(RelocateDimensionsSchem)
                Dim WallRelocateDimensionsEntity As Entity = vm.View.GetEntity(WallRelocateDimensionsSchem)

                ' The stored id is resolved through doc.GetElement. A type deleted since saving
                ' gives Nothing, which leaves the model without a type.
                If AutoDimOpeningTypeEntity.IsValid Then vm.AutoDimOpeningType = doc.GetElement(AutoDimOpeningTypeEntity.Get(Of ElementId)(AutoDimOpeningTypeSchem.GetField("Value")))
                If AutoDimWallTypeEntity.IsValid Then vm.AutoDimWallType = doc.GetElement(AutoDimWallTypeEntity.Get(Of ElementId)(AutoDimWallTypeSchem.GetField("Value")))
                If HideDimensionsEntity.IsValid Then vm.ExtOpgAutoDimHideDims = HideDimensionsEntity.Get(Of String)(HideDimensionsSchem.GetField("Value"))
                If WallHideDimensionsEntity.IsValid Then vm.ExtWallAutoDimHideDims = WallHideDimensionsEntity.Get(Of String)(WallHideDimensionsSchem.GetField("Value"))

                ' The relocate flag comes from the entity's presence and is set before parsing, so
                ' it stays True even if the stored text cannot be split.
                If RelocateDimensionsEntity.IsValid Then
                    vm.ExtOpgAutoDimRelocateDims = True
                    Try
                        ' The value is stored as "width,height". For example, "1.5, 2" splits into
                        ' "1.5" and " 2", which are trimmed to "1.5" and "2". A value without a
                        ' comma makes factors(1) throw; the empty catch then leaves the width
                        ' factor set and the height factor unchanged.
                        Dim factors() As String = RelocateDimensionsEntity.Get(Of String)(RelocateDimensionsSchem.GetField("Value")).Split(",")
                        vm.ExtOpgAutoDimRelocateWidthFactor = factors(0).Trim(",").Trim
                        vm.ExtOpgAutoDimRelocateHeightFactor = factors(1).Trim(",").Trim
                    Catch ex As Exception
                    End Try
                End If

                If WallRelocateDimensionsEntity.IsValid Then
                    vm.ExtWallAutoDimRelocateDims = True
                    Try
                        Dim factors() As String = WallRelocateDimensionsEntity.Get(Of String)(WallRelocateDimensionsSchem.GetField("Value")).Split(",")
                        vm.ExtWallAutoDimRelocateWidthFactor = factors(0).Trim(",").Trim
                        vm.ExtWallAutoDimRelocateHeightFactor = factors(1).Trim(",").Trim
                    Catch ex As Exception
                    End Try
                End If

                ' Only the checked state and the spacing model depend on this entity. The settings
                ' read above stay on the model even when the view ends up unchecked.
                If AutoDimSpacingEntity.IsValid Then
                    vm.IsChecked = True
                    ' The spacing model is built from the view itself and the lotspec path;
                    ' AutoDimSpacingEntity here only decides whether that happens.
                    vm.AutoDimSpacing = New AutoDimSpacing(vm.View, lspecfile)
                Else
                    vm.IsChecked = False
                End If

            Next vm
        Next vg

        Return ViewGroups
    End Function

    ''' <summary>
    ''' Clears all eight exterior AutoDim entities from each listed view and, for checked views
    ''' only, writes back those the model fills in, so an unchecked view ends with none. Unlike the
    ''' project-level saver, hide-overall rules are stored as the model's raw strings, without
    ''' OptRule conversion.
    ''' </summary>
    Public Sub SaveViewExtAutoDimSettings(doc As Document, ViewGroups As List(Of ViewGroup))
        Dim AutoDimOpeningTypeSchem As Schema = MySchemas.AutoDimOpeningTypeSchema
        Dim AutoDimWallTypeSchem As Schema = MySchemas.AutoDimWallTypeSchema
        Dim AutoDimSpacingSchem As Schema = MySchemas.AutoDimSpacingSchema
        Dim AutoDimHideOverallSchem As Schema = MySchemas.ExtAutoDimHideOverallSchema
        Dim HideDimensionsSchem As Schema = MySchemas.ExtOpgAutoDimHideDimensionsSchema
        Dim WallHideDimensionsSchem As Schema = MySchemas.ExtWallAutoDimHideDimensionsSchema
        Dim OpgRelocateDimensionsSchem As Schema = MySchemas.ExtOpgAutoDimRelocateDimensionsSchema
        Dim WallRelocateDimensionsSchem As Schema = MySchemas.ExtWallAutoDimRelocateDimensionsSchema

        Using t As New Transaction(doc, "Save View Exterior AutoDim Settings")
            t.Start()

            ' Entities are cleared for every view, checked or not, so unchecking a view and saving
            ' drops all its exterior AutoDim data.
            For Each vg As ViewGroup In ViewGroups
                For Each vm As ViewModel In vg.Views
                    'Remove Existing
                    If vm.View.GetEntity(AutoDimOpeningTypeSchem).IsValid Then vm.View.DeleteEntity(AutoDimOpeningTypeSchem)
                    If vm.View.GetEntity(AutoDimWallTypeSchem).IsValid Then vm.View.DeleteEntity(AutoDimWallTypeSchem)
                    If vm.View.GetEntity(HideDimensionsSchem).IsValid Then vm.View.DeleteEntity(HideDimensionsSchem)
                    If vm.View.GetEntity(WallHideDimensionsSchem).IsValid Then vm.View.DeleteEntity(WallHideDimensionsSchem)
                    If vm.View.GetEntity(OpgRelocateDimensionsSchem).IsValid Then vm.View.DeleteEntity(OpgRelocateDimensionsSchem)
                    If vm.View.GetEntity(WallRelocateDimensionsSchem).IsValid Then vm.View.DeleteEntity(WallRelocateDimensionsSchem)
                    If vm.View.GetEntity(AutoDimSpacingSchem).IsValid Then vm.View.DeleteEntity(AutoDimSpacingSchem)
                    If vm.View.GetEntity(AutoDimHideOverallSchem).IsValid Then vm.View.DeleteEntity(AutoDimHideOverallSchem)

                    'Save Selection
                    If vm.IsChecked.GetValueOrDefault Then
                        ' Each type entity is written only when a type is chosen; a checked view
                        ' with no opening type stores none and reads back as Nothing.
                        If Not vm.AutoDimOpeningType Is Nothing Then
                            Dim AutoDimOpeningTypeEntity As New Entity(AutoDimOpeningTypeSchem)
                            AutoDimOpeningTypeEntity.Set(Of ElementId)("Value", vm.AutoDimOpeningType.Id)
                            vm.View.SetEntity(AutoDimOpeningTypeEntity)
                        End If

                        If Not vm.AutoDimWallType Is Nothing Then
                            Dim AutoDimWallTypeEntity As New Entity(AutoDimWallTypeSchem)
                            AutoDimWallTypeEntity.Set(Of ElementId)("Value", vm.AutoDimWallType.Id)
                            vm.View.SetEntity(AutoDimWallTypeEntity)
                        End If

                        If Not String.IsNullOrEmpty(vm.ExtOpgAutoDimHideDims) Then
                            Dim HiddenDimensionsEntity As New Entity(HideDimensionsSchem)
                            HiddenDimensionsEntity.Set(Of String)("Value", vm.ExtOpgAutoDimHideDims)
                            vm.View.SetEntity(HiddenDimensionsEntity)
                        End If

                        If Not String.IsNullOrEmpty(vm.ExtWallAutoDimHideDims) Then
                            Dim WallHiddenDimensionsEntity As New Entity(WallHideDimensionsSchem)
                            WallHiddenDimensionsEntity.Set(Of String)("Value", vm.ExtWallAutoDimHideDims)
                            vm.View.SetEntity(WallHiddenDimensionsEntity)
                        End If

                        If vm.ExtOpgAutoDimRelocateDims Then
                            Dim ReplaceDimensionsEntity As New Entity(OpgRelocateDimensionsSchem)
                            ' The two factors are joined with a comma, the format
                            ' GetExtAutoDimViewGroups splits on. A factor containing a comma of
                            ' its own would shift the parts when read.
                            ReplaceDimensionsEntity.Set(Of String)("Value", vm.ExtOpgAutoDimRelocateWidthFactor & "," & vm.ExtOpgAutoDimRelocateHeightFactor)
                            vm.View.SetEntity(ReplaceDimensionsEntity)
                        End If

                        If vm.ExtWallAutoDimRelocateDims Then
                            Dim ReplaceDimensionsEntity As New Entity(WallRelocateDimensionsSchem)
                            ReplaceDimensionsEntity.Set(Of String)("Value", vm.ExtWallAutoDimRelocateWidthFactor & "," & vm.ExtWallAutoDimRelocateHeightFactor)
                            vm.View.SetEntity(ReplaceDimensionsEntity)
                        End If

                        ' Spacing is written only when the model holds an AutoDimSpacing. A
                        ' checked view saved without one reads back unchecked, since the checked
                        ' state comes from this entity.
                        If Not vm.AutoDimSpacing Is Nothing Then
                            With vm.AutoDimSpacing
                                Dim AutoDimSpacingEntity As New Entity(AutoDimSpacingSchem)

                                ' The Inches argument tells the storage API that the number is in
                                ' inches and should be converted to internal units, which needs a
                                ' length-typed field in the schema. Readers must ask for the same
                                ' unit to get inches back.
                                AutoDimSpacingEntity.Set(Of Double)("FrontOffset", .FrontOffset, UnitTypeId.Inches)
                                AutoDimSpacingEntity.Set(Of Double)("BackOffset", .BackOffset, UnitTypeId.Inches)
                                AutoDimSpacingEntity.Set(Of Double)("LeftOffset", .LeftOffset, UnitTypeId.Inches)
                                AutoDimSpacingEntity.Set(Of Double)("RightOffset", .RightOffset, UnitTypeId.Inches)
                                AutoDimSpacingEntity.Set(Of Double)("FrontSpacing", .FrontSpacing, UnitTypeId.Inches)
                                AutoDimSpacingEntity.Set(Of Double)("BackSpacing", .BackSpacing, UnitTypeId.Inches)
                                AutoDimSpacingEntity.Set(Of Double)("LeftSpacing", .LeftSpacing, UnitTypeId.Inches)
                                AutoDimSpacingEntity.Set(Of Double)("RightSpacing", .RightSpacing, UnitTypeId.Inches)

                                vm.View.SetEntity(AutoDimSpacingEntity)
                            End With
                        End If

                        'Auto Dim - Hide Overall
                        If Not vm.AutoDimSpacing Is Nothing Then
                            With vm.AutoDimSpacing
                                ' The hide-overall entity is written only when at least one side
                                ' is hidden; with all four flags False, neither the flags nor
                                ' their rules are stored.
                                If .HideFrontOverall OrElse .HideBackOverall OrElse .HideLeftOverall OrElse .HideRightOverall Then
                                    Dim AutoDimHideOverallEntity As New Entity(AutoDimHideOverallSchem)

                                    AutoDimHideOverallEntity.Set(Of Boolean)("HideFront", .HideFrontOverall)
                                    AutoDimHideOverallEntity.Set(Of Boolean)("HideBack", .HideBackOverall)
                                    AutoDimHideOverallEntity.Set(Of Boolean)("HideLeft", .HideLeftOverall)
                                    AutoDimHideOverallEntity.Set(Of Boolean)("HideRight", .HideRightOverall)
                                    AutoDimHideOverallEntity.Set(Of String)("HideFrontRule", .HideFrontOverallRule)
                                    AutoDimHideOverallEntity.Set(Of String)("HideBackRule", .HideBackOverallRule)
                                    AutoDimHideOverallEntity.Set(Of String)("HideLeftRule", .HideLeftOverallRule)
                                    AutoDimHideOverallEntity.Set(Of String)("HideRightRule", .HideRightOverallRule)

                                    vm.View.SetEntity(AutoDimHideOverallEntity)
                                End If
                            End With
                        End If

                    End If
                Next vm
            Next vg

            t.Commit()
        End Using
    End Sub

#End Region

#Region "Interior AutoDim"

    ''' <summary>
    ''' Works as the interior counterpart of GetExtAutoDimViewGroups: here a view is checked when it
    ''' has an interior AutoDim type entity. Each view also gets its own fresh list of all basic
    ''' wall types, on which the stored view-level wall mode overrides are marked.
    ''' </summary>
    Public Function GetIntAutoDimViewGroups(lspecfile As String, doc As Document) As List(Of ViewGroup)
        Dim xdoc As XDocument = XDocument.Load(lspecfile)

        Dim AutoDimIntTypeSchem As Schema = MySchemas.AutoDimIntTypeSchema
        Dim AutoDimHideDimsSchem As Schema = MySchemas.IntAutoDimHideDimensionsSchema
        Dim AutoDimWallModeSchem As Schema = MySchemas.IntAutoDimWallModeSchema
        Dim AutoDimWallTypeOverridesSchem As Schema = MySchemas.IntAutoDimWallTypeOverridesSchema
        Dim AutoDimWallTypeOverrideSchem As Schema = MySchemas.IntAutoDimWallTypeOverrideSchema
        Dim AutoDimRelocateSchem As Schema = MySchemas.IntAutoDimRelocateDimensionsSchema

        Dim ViewGroups As List(Of ViewGroup) = GetViewGroups(xdoc, doc, ViewGroupType.SolveViews, GetSolveViews(doc), Nothing)

        For Each vg As ViewGroup In ViewGroups
            For Each vm As ViewModel In vg.Views
                Dim AutoDimIntTypeEntity As Entity = vm.View.GetEntity(AutoDimIntTypeSchem)
                Dim AutoDimHideDimsEntity As Entity = vm.View.GetEntity(AutoDimHideDimsSchem)
                Dim AutoDimWallModeEntity As Entity = vm.View.GetEntity(AutoDimWallModeSchem)
                Dim AutoDimWallTypeOverridesEntity As Entity = vm.View.GetEntity(AutoDimWallTypeOverridesSchem)
                Dim AutoDimRelocateEntity As Entity = vm.View.GetEntity(AutoDimRelocateSchem)

                ' The interior type entity alone decides the checked state, as the spacing entity
                ' does for exterior dimensions.
                If AutoDimIntTypeEntity.IsValid Then
                    vm.IsChecked = True
                    vm.AutoDimInteriorType = doc.GetElement(AutoDimIntTypeEntity.Get(Of ElementId)(AutoDimIntTypeSchem.GetField("Value")))
                Else
                    vm.IsChecked = False
                End If

                'Hide Dims
                If AutoDimHideDimsEntity.IsValid Then vm.IntAutoDimHideDims = AutoDimHideDimsEntity.Get(Of String)(AutoDimHideDimsSchem.GetField("Value"))

                'Wall Mode
                If AutoDimWallModeEntity.IsValid Then
                    ' The stored integer is cast to IntAutoDimWallMode and labelled with the enum
                    ' name. An integer matching no enum member is labelled with its digits, since
                    ' Enum.ToString of an undefined value returns the number.
                    Dim wmOpt As IntAutoDimWallMode = AutoDimWallModeEntity.Get(Of Integer)(AutoDimWallModeSchem.GetField("Value"))
                    vm.IntAutoDimWallMode = New EnumModel(wmOpt.ToString, wmOpt)
                End If

                'Relocate Dims
                If AutoDimRelocateEntity.IsValid Then
                    ' The single stored string goes to the width factor; interior dimensions have
                    ' no height factor.
                    vm.IntAutoDimRelocateDims = True
                    vm.IntAutoDimRelocateWidthFactor = AutoDimRelocateEntity.Get(Of String)(AutoDimRelocateSchem.GetField("Value"))
                End If

                'Wall Type Mode Overrides
                vm.IntAutoDimWallTypes = New ObservableCollection(Of WallTypeModel)(GetWallTypes(doc))
                ' GetWallTypes runs once per view, so each view model owns separate WallTypeModel
                ' objects, and edits to one view's list do not touch another's.
                If AutoDimWallTypeOverridesEntity.IsValid Then
                    vm.IgnoreProjIntAutoDimWallTypes = AutoDimWallTypeOverridesEntity.Get(Of Boolean)(AutoDimWallTypeOverridesSchem.GetField("IgnoreProjectWallTypeOverrides"))

                    ' Overrides are matched to the fresh wall type list by integer id. An override
                    ' whose wall type no longer exists finds no match and is dropped from the
                    ' model, so the next save omits it. These EnumModels get an empty label.
                    For Each overEntity As Entity In AutoDimWallTypeOverridesEntity.Get(Of IList(Of Entity))("WallTypeOverrides")
                        Dim WallTypeId As ElementId = overEntity.Get(Of ElementId)("WallTypeId")
                        Dim wmValue As Integer = overEntity.Get(Of Integer)("Value")

                        For Each wtm As WallTypeModel In vm.IntAutoDimWallTypes
                            If wtm.WallType.Id.IntegerValue = WallTypeId.IntegerValue Then
                                wtm.IsCheckedViewLevel = True
                                wtm.IntAutoDimWallMode = New EnumModel("", wmValue)
                                Exit For
                            End If
                        Next
                    Next
                End If

            Next
        Next

        Return ViewGroups
    End Function

    ''' <summary>
    ''' Clears the five interior AutoDim entities on every listed view. For checked views it then
    ''' writes the type, hide list, relocate factor, wall mode and the overrides entity. The
    ''' overrides entity, with its IgnoreProjectWallTypeOverrides flag, is written for every checked
    ''' view even when no override is set. IntAutoDimWallTypes must be filled for checked views, as
    ''' GetIntAutoDimViewGroups does.
    ''' </summary>
    Public Sub SaveViewIntAutoDimSettings(doc As Document, ViewGroups As List(Of ViewGroup))
        Dim AutoDimIntTypeSchem As Schema = MySchemas.AutoDimIntTypeSchema
        Dim AutoDimHideDimsSchem As Schema = MySchemas.IntAutoDimHideDimensionsSchema
        Dim AutoDimWallModeSchem As Schema = MySchemas.IntAutoDimWallModeSchema
        Dim AutoDimWallTypeOverridesSchem As Schema = MySchemas.IntAutoDimWallTypeOverridesSchema
        Dim AutoDimWallTypeOverrideSchem As Schema = MySchemas.IntAutoDimWallTypeOverrideSchema
        Dim AutoDimRelocateSchem As Schema = MySchemas.IntAutoDimRelocateDimensionsSchema

        Using t As New Transaction(doc, "Save View Interior AutoDim Settings")
            t.Start()

            For Each vg As ViewGroup In ViewGroups
                For Each vm As ViewModel In vg.Views
                    'Remove Existing
                    If vm.View.GetEntity(AutoDimIntTypeSchem).IsValid Then vm.View.DeleteEntity(AutoDimIntTypeSchem)
                    ' The delete-first pattern means an unchecked view ends with no interior
                    ' AutoDim entities at all.
                    If vm.View.GetEntity(AutoDimHideDimsSchem).IsValid Then vm.View.DeleteEntity(AutoDimHideDimsSchem)
                    If vm.View.GetEntity(AutoDimWallModeSchem).IsValid Then vm.View.DeleteEntity(AutoDimWallModeSchem)
                    If vm.View.GetEntity(AutoDimWallTypeOverridesSchem).IsValid Then vm.View.DeleteEntity(AutoDimWallTypeOverridesSchem)
                    If vm.View.GetEntity(AutoDimRelocateSchem).IsValid Then vm.View.DeleteEntity(AutoDimRelocateSchem)

                    'Save Selection
                    If vm.IsChecked.GetValueOrDefault Then
                        'Interior AutoDim Type
                        If Not vm.AutoDimInteriorType Is Nothing Then
                            ' A checked view with no interior type stores no type entity. It
                            ' therefore reads back unchecked next time, although its other
                            ' interior entities are still written.
                            Dim AutoDimIntTypeEntity As New Entity(AutoDimIntTypeSchem)
                            AutoDimIntTypeEntity.Set(Of ElementId)("Value", vm.AutoDimInteriorType.Id)
                            vm.View.SetEntity(AutoDimIntTypeEntity)
                        End If

                        'Hide Dims
                        If Not String.IsNullOrEmpty(vm.IntAutoDimHideDims) Then
                            Dim HiddenDimensionsEntity As New Entity(AutoDimHideDimsSchem)
                            HiddenDimensionsEntity.Set(Of String)("Value", vm.IntAutoDimHideDims)
                            vm.View.SetEntity(HiddenDimensionsEntity)
                        End If

                        'Relocate Dims
                        If vm.IntAutoDimRelocateDims Then
                            Dim ReplaceDimensionsEntity As New Entity(AutoDimRelocateSchem)
                            ' Interior dimensions keep one factor, stored as given, rather than
                            ' the exterior "width,height" pair.
                            ReplaceDimensionsEntity.Set(Of String)("Value", vm.IntAutoDimRelocateWidthFactor)
                            vm.View.SetEntity(ReplaceDimensionsEntity)
                        End If

                        'Wall Mode
                        If Not vm.IntAutoDimWallMode Is Nothing Then
                            ' The EnumModel's Value is stored as the integer that
                            ' GetIntAutoDimViewGroups casts back to the enum.
                            Dim AutoDimWallModeEntity As New Entity(AutoDimWallModeSchem)
                            AutoDimWallModeEntity.Set("Value", vm.IntAutoDimWallMode.Value)
                            vm.View.SetEntity(AutoDimWallModeEntity)
                        End If

                        'Wall Mode overrides
                        Dim AutoDimWallTypeOverridesEntity As New Entity(AutoDimWallTypeOverridesSchem)
                        AutoDimWallTypeOverridesEntity.Set("IgnoreProjectWallTypeOverrides", vm.IgnoreProjIntAutoDimWallTypes)

                        Dim wtEntities As IList(Of Entity) = New List(Of Entity)
                        For Each wtm As WallTypeModel In vm.IntAutoDimWallTypes
                            If wtm.IsCheckedViewLevel Then
                                Dim AutoDimWallTypeOverrideEntity As New Entity(AutoDimWallTypeOverrideSchem)
                                AutoDimWallTypeOverrideEntity.Set("WallTypeId", wtm.WallType.Id)
                                AutoDimWallTypeOverrideEntity.Set("Value", wtm.IntAutoDimWallMode.Value)

                                ' Each override is added as a copy made with the Entity copy
                                ' constructor, and the list is stored as an array field of
                                ' sub-entities on the parent.
                                wtEntities.Add(New Entity(AutoDimWallTypeOverrideEntity))
                            End If
                        Next
                        AutoDimWallTypeOverridesEntity.Set("WallTypeOverrides", wtEntities)
                        vm.View.SetEntity(AutoDimWallTypeOverridesEntity)
                    End If
                Next vm
            Next vg

            t.Commit()
        End Using
    End Sub

#End Region

#End Region

#End Region

#Region "Spacing"

#Region "Project Wide"

    ''' <summary>
    ''' Builds the project-wide spacing model from the project information element and the
    ''' document's lotspec.xml path.
    ''' </summary>
    Public Function GetProjectAutoDimSpacing(doc As Document) As AutoDimSpacing
        'check for lotspec settings file
        Dim lspecfile As String = LotSpecDefaults.GetLotSpecXML(doc)

        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim settingElem As Element = elemCollector(0)

        Return New AutoDimSpacing(settingElem, lspecfile)
    End Function

    ''' <summary>
    ''' Replaces the project-wide spacing and hide-overall entities on the project information
    ''' element in one transaction; passing Nothing clears both. Hide-overall rules pass through
    ''' OptRule with the lotspec path, so what is stored is the output of GetRuleString rather than
    ''' the model's raw text.
    ''' </summary>
    Public Sub SaveProjectAutoDimSpacing(doc As Document, ads As AutoDimSpacing)
        'check for lotspec settings file
        Dim lspecfile As String = LotSpecDefaults.GetLotSpecXML(doc)

        Dim AutoDimSpacingSchem As Schema = MySchemas.AutoDimSpacingSchema
        Dim AutoDimHideOverallSchem As Schema = MySchemas.ExtAutoDimHideOverallSchema

        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim settingElem As Element = elemCollector(0)

        Using t As New Transaction(doc, "Save Setting")
            t.Start()
            ' Both entities are removed before anything is written, so a hide-overall entity
            ' cannot be left behind when the spacing is cleared.
            If settingElem.GetEntity(AutoDimSpacingSchem).IsValid Then settingElem.DeleteEntity(AutoDimSpacingSchem)
            If settingElem.GetEntity(AutoDimHideOverallSchem).IsValid Then settingElem.DeleteEntity(AutoDimHideOverallSchem)

            If Not ads Is Nothing Then
                'AutoDim Spacing
                Dim AutoDimSpacingEntity As New Entity(AutoDimSpacingSchem)

                AutoDimSpacingEntity.Set(Of Double)("FrontOffset", ads.FrontOffset, UnitTypeId.Inches)
                AutoDimSpacingEntity.Set(Of Double)("BackOffset", ads.BackOffset, UnitTypeId.Inches)
                AutoDimSpacingEntity.Set(Of Double)("LeftOffset", ads.LeftOffset, UnitTypeId.Inches)
                AutoDimSpacingEntity.Set(Of Double)("RightOffset", ads.RightOffset, UnitTypeId.Inches)
                AutoDimSpacingEntity.Set(Of Double)("FrontSpacing", ads.FrontSpacing, UnitTypeId.Inches)
                AutoDimSpacingEntity.Set(Of Double)("BackSpacing", ads.BackSpacing, UnitTypeId.Inches)
                AutoDimSpacingEntity.Set(Of Double)("LeftSpacing", ads.LeftSpacing, UnitTypeId.Inches)
                AutoDimSpacingEntity.Set(Of Double)("RightSpacing", ads.RightSpacing, UnitTypeId.Inches)

                settingElem.SetEntity(AutoDimSpacingEntity)

                'Auto Dim - Hide Overall
                If ads.HideFrontOverall OrElse ads.HideBackOverall OrElse ads.HideLeftOverall OrElse ads.HideRightOverall Then
                    ' As at view level, this entity is created only when at least one side is
                    ' hidden.
                    Dim AutoDimHideOverallEntity As New Entity(AutoDimHideOverallSchem)

                    AutoDimHideOverallEntity.Set(Of Boolean)("HideFront", ads.HideFrontOverall)
                    AutoDimHideOverallEntity.Set(Of Boolean)("HideBack", ads.HideBackOverall)
                    AutoDimHideOverallEntity.Set(Of Boolean)("HideLeft", ads.HideLeftOverall)
                    AutoDimHideOverallEntity.Set(Of Boolean)("HideRight", ads.HideRightOverall)
                    AutoDimHideOverallEntity.Set(Of String)("HideFrontRule", New OptRule(lspecfile, ads.HideFrontOverallRule).GetRuleString)
                    AutoDimHideOverallEntity.Set(Of String)("HideBackRule", New OptRule(lspecfile, ads.HideBackOverallRule).GetRuleString)
                    AutoDimHideOverallEntity.Set(Of String)("HideLeftRule", New OptRule(lspecfile, ads.HideLeftOverallRule).GetRuleString)
                    AutoDimHideOverallEntity.Set(Of String)("HideRightRule", New OptRule(lspecfile, ads.HideRightOverallRule).GetRuleString)

                    settingElem.SetEntity(AutoDimHideOverallEntity)
                End If
            End If

            t.Commit()
        End Using
    End Sub

#End Region

#Region "Wall Level"

    ''' <summary>
    ''' Lists only basic wall types, leaving out curtain and stacked types, sorted by type name.
    ''' </summary>
    Public Function GetWallTypes(doc As Document) As List(Of WallTypeModel)
        Dim WallTypeModels As New List(Of WallTypeModel)

        'Collect Wall Types
        Dim elemColl As New FilteredElementCollector(doc)
        elemColl.OfClass(GetType(WallType))
        For Each wt As WallType In elemColl
            If wt.Kind = WallKind.Basic Then
                WallTypeModels.Add(New WallTypeModel(wt))
            End If
        Next

        'Sort By Name
        WallTypeModels = WallTypeModels.OrderBy(Function(wt) wt.WallType.Name).ToList

        Return WallTypeModels
    End Function

    ''' <summary>
    ''' Stores the project-level interior wall mode on each listed wall type, deleting its entity
    ''' first. One is written back only when the model is checked at project level and its mode
    ''' value is zero or more, so a value of -1 clears the setting. AndAlso means the mode is read
    ''' only for checked types.
    ''' </summary>
    Public Sub SaveWallTypeIntAutoDimWallModes(doc As Document, wts As List(Of WallTypeModel))
        Dim AutoDimWallModeSchem As Schema = MySchemas.IntAutoDimWallModeSchema

        Using t As New Transaction(doc, "Save Int Auto Dim Wall Type Modes")
            t.Start()

            For Each wtm As WallTypeModel In wts
                ' The wall type is fetched from doc by id, so the entity lands on this document's
                ' element.
                Dim curWallType As WallType = doc.GetElement(wtm.WallType.Id)
                If curWallType.GetEntity(AutoDimWallModeSchem).IsValid Then curWallType.DeleteEntity(AutoDimWallModeSchem)

                If wtm.IsCheckedProjectLevel AndAlso wtm.IntAutoDimWallMode.Value >= 0 Then
                    Dim AutoDimWallModeEntity As New Entity(AutoDimWallModeSchem)
                    AutoDimWallModeEntity.Set("Value", wtm.IntAutoDimWallMode.Value)
                    curWallType.SetEntity(AutoDimWallModeEntity)
                End If
            Next

            t.Commit()
        End Using
    End Sub

#End Region

#End Region

#Region "Master Set View Mapping"

    ''' <summary>
    ''' Rebuilds master set view maps from the list entity on the project information element. Each
    ''' map is constructed from tmplt, and its choice lists are searched for the stored values.
    ''' Value type 1 is a view or sheet parameter, 2 an option set value and 3 custom text; view
    ''' type 1 is a view and 2 a sheet. A stored value that matches no list entry leaves that
    ''' selection as constructed.
    ''' </summary>
    Public Function GetMasterSetViewMapping(doc As Document, tmplt As MasterSetViewMap) As List(Of MasterSetViewMap)
        Dim ViewMaps As New List(Of MasterSetViewMap)

        'Attached Properties
        Dim MasterSetMappingSchem As Schema = MySchemas.MasterSetViewMappingSchema
        Dim MasterSetViewMapSchem As Schema = MySchemas.MasterSetViewMapSchema

        'assign lotspec setting to general project setting
        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim settingElem As Element = elemCollector(0)

        Dim MasterSetMappingEntity As Entity = settingElem.GetEntity(MasterSetMappingSchem)
        If MasterSetMappingEntity.IsValid Then
            For Each MasterSetViewMapEntity As Entity In MasterSetMappingEntity.Get(Of IList(Of Entity))("ViewMaps")
                Dim vm As New MasterSetViewMap(tmplt)
                Dim ValueType As Integer = MasterSetViewMapEntity.Get(Of Integer)("SourceValueType")
                Dim ViewType As Integer = MasterSetViewMapEntity.Get(Of Integer)("SourceViewType")
                Dim SourceValue As String = MasterSetViewMapEntity.Get(Of String)("SourceValue")
                Dim TargetParameter As Integer = MasterSetViewMapEntity.Get(Of Integer)("TargetParameterId")

                'Source Value Type
                For Each SourceValueType As EnumModel In vm.SourceValueTypes
                    ' Matching uses the EnumModel's integer Value; labels play no part.
                    If SourceValueType.Value = ValueType Then
                        vm.SelSourceValueType = SourceValueType
                        Exit For
                    End If
                Next

                'Source View Type
                For Each SourceViewType As EnumModel In vm.SourceViewTypes
                    If SourceViewType.Value = ViewType Then
                        vm.SelSourceViewType = SourceViewType
                        Exit For
                    End If
                Next

                ' For parameter sources, SourceValue holds the parameter id as text, so "-1002"
                ' becomes -1002 through CInt. Non-numeric text throws, and nothing in this
                ' function catches it.
                If ValueType = 1 Then       'Source Value is View/Sheet Parameter
                    If vm.SelSourceViewType.Value = 1 Then  'Source View Type is View
                        For Each param As ParameterModel In vm.SourceViewParameters
                            If param.Id = CInt(SourceValue) Then
                                vm.SelSourceViewParameter = param
                                Exit For
                            End If
                        Next
                    ElseIf vm.SelSourceViewType.Value = 2 Then  'Source View Type is Sheet
                        For Each param As ParameterModel In vm.SourceSheetParameters
                            If param.Id = CInt(SourceValue) Then
                                vm.SelSourceSheetParameter = param
                                Exit For
                            End If
                        Next
                    End If
                ElseIf ValueType = 2 Then   'Source Value is OptionSet
                    ' For option set sources, the text holds the integer Value of the chosen
                    ' EnumModel, which is matched against OptionSetValueTypes.
                    For Each optSetValue As EnumModel In vm.OptionSetValueTypes
                        If optSetValue.Value = CInt(SourceValue) Then
                            vm.SelOptSetValue = optSetValue
                            Exit For
                        End If
                    Next
                ElseIf ValueType = 3 Then   'Source Value is Custom
                    vm.CustomValue = SourceValue
                End If

                'Target Parameter
                For Each param As ParameterModel In vm.TargetParameters
                    If param.Id = TargetParameter Then
                        vm.SelTargetParameter = param
                        Exit For
                    End If
                Next

                ViewMaps.Add(vm)
            Next
        End If

        Return ViewMaps
    End Function

    ''' <summary>
    ''' Writes the mapping as one parent entity holding a list of child entities and replaces any
    ''' earlier mapping. A map is skipped when it lacks a value type, a target parameter or the
    ''' selection its value type needs. If no map survives, the old mapping is still removed and
    ''' nothing is stored.
    ''' </summary>
    Public Sub SaveMasterSetViewMapping(doc As Document, ViewMaps As List(Of MasterSetViewMap))
        'Attached Properties
        Dim MasterSetMappingSchem As Schema = MySchemas.MasterSetViewMappingSchema
        Dim MasterSetViewMapSchem As Schema = MySchemas.MasterSetViewMapSchema

        'assign lotspec setting to general project setting
        Dim elemCollector As New FilteredElementCollector(doc)
        elemCollector.OfCategory(BuiltInCategory.OST_ProjectInformation)
        Dim settingElem As Element = elemCollector(0)

        Using t As New Transaction(doc, "Save Setting")
            t.Start()
            If settingElem.GetEntity(MasterSetMappingSchem).IsValid Then settingElem.DeleteEntity(MasterSetMappingSchem)

            ' An empty list goes straight to the commit, so the earlier delete alone clears the
            ' mapping.
            If ViewMaps.Count > 0 Then
                Dim entities As IList(Of Entity) = New List(Of Entity)
                For Each vm As MasterSetViewMap In ViewMaps
                    ' Each Continue For drops one incomplete map without notice, and the remaining
                    ' maps are still saved.
                    If vm.SelSourceValueType Is Nothing Then Continue For

                    'Source Value Type
                    If vm.SelSourceValueType.Value = 1 Then
                        If vm.SelSourceViewType Is Nothing Then Continue For

                        If vm.SelSourceViewType.Value = 1 Then  'Source View Type is View
                            If vm.SelSourceViewParameter Is Nothing Then Continue For
                        ElseIf vm.SelSourceViewType.Value = 2 Then  'Source View Type is Sheet
                            If vm.SelSourceSheetParameter Is Nothing Then Continue For
                        End If
                    ElseIf vm.SelSourceValueType.Value = 2 Then 'Source Value is OptionSet
                        If vm.SelOptSetValue Is Nothing Then Continue For
                    ElseIf vm.SelSourceValueType.Value = 3 Then 'Source Value is Custom
                        If String.IsNullOrEmpty(vm.CustomValue) Then Continue For
                    End If

                    'Target Parameter
                    If vm.SelTargetParameter Is Nothing Then Continue For

                    'Save Selection
                    Dim vmEntity As New Entity(MasterSetViewMapSchem)

                    vmEntity.Set(Of Integer)("SourceValueType", vm.SelSourceValueType.Value)

                    ' For example, a sheet-parameter map with parameter id 42 and target 77 is
                    ' saved as SourceValueType 1, SourceViewType 2, SourceValue "42" and
                    ' TargetParameterId 77. Non-parameter sources store SourceViewType 0.
                    If vm.SelSourceValueType.Value = 1 Then         'View/Sheet Parameter
                        vmEntity.Set(Of Integer)("SourceViewType", vm.SelSourceViewType.Value)                  'View/Sheet?

                        If vm.SelSourceViewType.Value = 1 Then      'View
                            vmEntity.Set(Of String)("SourceValue", vm.SelSourceViewParameter.Id.ToString)       'View Parameter
                        ElseIf vm.SelSourceViewType.Value = 2 Then  'Sheet
                            vmEntity.Set(Of String)("SourceValue", vm.SelSourceSheetParameter.Id.ToString)      'Sheet Parameter
                        End If
                    Else
                        vmEntity.Set(Of Integer)("SourceViewType", 0)

                        If vm.SelSourceValueType.Value = 2 Then     'OptionSet Value
                            vmEntity.Set(Of String)("SourceValue", vm.SelOptSetValue.Value.ToString)            'OptionSet Value
                        ElseIf vm.SelSourceValueType.Value = 3 Then 'Custom Value
                            vmEntity.Set(Of String)("SourceValue", vm.CustomValue)                              'Custom Value
                        End If
                    End If

                    vmEntity.Set(Of Integer)("TargetParameterId", vm.SelTargetParameter.Id)

                    entities.Add(New Entity(vmEntity))
                Next

                If entities.Count > 0 Then
                    Dim MasterSetMappingEntity As New Entity(MasterSetMappingSchem)
                    MasterSetMappingEntity.Set("ViewMaps", entities)
                    settingElem.SetEntity(MasterSetMappingEntity)
                End If
            End If

            t.Commit()
        End Using
    End Sub

#End Region

#Region "Lot View Sheet Set"

    ''' <summary>
    ''' Leaves the LotViewSheetSetSchema marker on the selected view sheet set only. An existing
    ''' marker on it stays, markers on every other set are removed, and the selected set gains one
    ''' if missing. When SelViewSheetSet.ViewSheetSet is Nothing, every marker is removed;
    ''' SelViewSheetSet itself must not be Nothing.
    ''' </summary>
    Public Sub SaveLotViewSheetSet(doc As Document, SelViewSheetSet As ViewSheetSetModel)
        Dim LotViewSheetSetSchem As Schema = MySchemas.LotViewSheetSetSchema
        Using t As New Transaction(doc, "Save Lot View Sheet Set")
            t.Start()
            'Loop through all ViewSheetSets
            Dim elemCollector As New FilteredElementCollector(doc)
            elemCollector.OfClass(GetType(ViewSheetSet)).WhereElementIsNotElementType()

            For Each ViewSheetSet As ViewSheetSet In elemCollector
                If ViewSheetSet.GetEntity(LotViewSheetSetSchem).IsValid Then          'Check for Attached Property
                    ' The empty branch leaves a marker already on the selected set as it is. Sets
                    ' are compared by integer id.
                    If Not SelViewSheetSet.ViewSheetSet Is Nothing AndAlso ViewSheetSet.Id.IntegerValue = SelViewSheetSet.ViewSheetSet.Id.IntegerValue Then

                    Else
                        'ViewSheetSet Should not be Selected, remove Attached Property
                        ViewSheetSet.DeleteEntity(LotViewSheetSetSchem)
                    End If
                Else
                    If Not SelViewSheetSet.ViewSheetSet Is Nothing AndAlso ViewSheetSet.Id.IntegerValue = SelViewSheetSet.ViewSheetSet.Id.IntegerValue Then
                        'ViewSheetSet should be selected, attach Lot View Sheet Set Attached Property
                        Dim LotViewSheetSetEntity As New Entity(LotViewSheetSetSchem)
                        ViewSheetSet.SetEntity(LotViewSheetSetEntity)
                    End If
                End If 'Check For Attached Property
            Next 'ViewSheetSet
            t.Commit()
        End Using
    End Sub

#End Region

#End Region 'Extended Stored Properties

#Region "Open Settings Validation"

    ''' <summary>
    ''' Returns an untyped two-element array {Boolean, String}: {True, ""} when solving may start,
    ''' otherwise False with a message for the user. Checks run in order and stop at the first
    ''' failure: document location or cloud settings, then a stored primary solve view, then the
    ''' lotspec.xml file.
    ''' </summary>
    Public Function IsSolveAvailable(doc As Document, lspecfile As String)
        'check for valid lotspec and workspace settings
        Dim lspecRet = IsLotSpecAvailable(doc)
        If lspecRet(0) = False Then
            Return {False, lspecRet(1)}
        End If

        'check for view
        Dim elemId As ElementId = GetElemIdProjectSetting(doc, MySchemas.PrimarySolveViewSchema)
        ' GetElemIdProjectSetting returns Nothing both for an unset id and for a non-positive one,
        ' so either case blocks solving here.
        If elemId Is Nothing Then
            Return {False, "Please specify Primary Solve View in LotSpec Settings."}
        End If

        'check for lotspec.xml file
        If Not File.Exists(lspecfile) Then
            Return {False, "Please use LotSpec Settings tool to establish lotspec.xml file prior to solving."}
        Else
            Return {True, ""}
        End If
    End Function

    ''' <summary>
    ''' Returns the same {Boolean, String} shape. A local model must already exist on disk at its
    ''' PathName, so an unsaved document fails; a cloud model instead needs
    ''' ValidateCloudModelSettings to pass.
    ''' </summary>
    Public Function IsLotSpecAvailable(doc As Document)
        ' IsModelInCloud is tested first, so cloud models never need a local file.
        If Not doc.IsModelInCloud AndAlso Not File.Exists(doc.PathName) Then
            Return {False, "Project file must be saved to disk first."}
        ElseIf doc.IsModelInCloud AndAlso Not ValidateCloudModelSettings(doc) Then
            Return {False, "Please establish valid Cloud Model settings."}
        Else
            Return {True, ""}
        End If
    End Function

#Region "Cloud Model"

    ''' <summary>
    ''' Returns True only when the WorkspaceLocation app setting joined to the stored project folder
    ''' names an existing directory. The two strings are concatenated with no separator added, so
    ''' the workspace setting must end with one for a folder such as "ProjA" to be appended
    ''' correctly. With no project folder stored, the workspace folder itself is tested. Any
    ''' exception, such as a missing app setting, returns False.
    ''' </summary>
    Public Function ValidateCloudModelSettings(doc As Document) As Boolean
        Try
            Dim wsLoc As String = GetAppSetting("WorkspaceLocation")
            Dim lsProjFolder As String = GetGeneralProjectSetting(doc, MySchemas.LotSpecProjectFolderSchema)
            ' Path.GetFullPath resolves "." and ".." parts and throws for malformed text, which
            ' the catch turns into False.
            Dim lsProjDir As New DirectoryInfo(Path.GetFullPath(wsLoc & lsProjFolder))

            If lsProjDir.Exists Then Return True
        Catch ex As Exception

        End Try

        Return False
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Returns True at once when lotspec.xml exists. Otherwise it either shows why LotSpec is
    ''' unavailable or asks the user whether to create the file, calls CreateNewFileIfDontExist, and
    ''' checks that the file now exists. Declining, or a file that is still absent, returns False.
    ''' These dialogs use the WPF MessageBox, unlike the MsgBox calls in the XML editors.
    ''' </summary>
    Public Function InitializeProject(doc As Document, lspecfile As String) As Boolean
        Dim ret As Boolean = True

        ' An existing file skips every check and prompt below.
        If Not File.Exists(lspecfile) Then
            Dim avail = IsLotSpecAvailable(doc)
            If avail(0) = False Then
                MessageBox.Show(CStr(avail(1)), "LotSpec", MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            Else
                Dim result As MessageBoxResult = MessageBox.Show("Create New 'lotspec.xml' file for active project?", "Create new 'lotspec.xml' file?", MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                If result = System.Windows.MessageBoxResult.Yes Then
                    LotSpecXml.CreateNewFileIfDontExist(lspecfile)

                    If Not File.Exists(lspecfile) Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        End If

        Return ret
    End Function

End Module
