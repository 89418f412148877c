' Runs Dynamo graphs, creates and lists line styles, gathers Revit and CAD links marked through
' extensible-storage schemas, lists editable parameters and their candidate values, and counts or
' rewrites option rules in a Revit model. Most routines read the model through
' FilteredElementCollector and return lists sorted for display. CreateLineStyle, GetLineStyles,
' GetCADLinks and FindReplaceOptionRules start their own Transaction or TransactionGroup, so they
' must be called while no transaction is open on the document. DeleteMasterSetViews calls
' doc.Delete without starting one, so its caller must already hold a transaction. GetLineStyles is
' shared by CreateLineStyle and GetSimilarValues, and GetWorksets feeds both
' GetOptionRuleErrorCount and FindReplaceOptionRules, which check and rebuild rule text through
' Common.Models.OptRule.
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports System.IO

Public Module ProjectTools

    ''' <summary>
    ''' Runs a Dynamo graph inside Revit in three steps: start Dynamo through
    ''' DynamoRevit.ExecuteCommand with the journal settings below, open the graph at path, then
    ''' force a run. A missing file returns Failed before Dynamo is started. Any exception in any
    ''' step also returns Failed, and the exception is discarded, so callers see only the result
    ''' code.
    ''' </summary>
    Public Function ExecuteDynamo(ByVal uiapp As Autodesk.Revit.UI.UIApplication, ByVal path As String) As Autodesk.Revit.UI.Result

        Try

            'Check if file exists
            If System.IO.File.Exists(path) = False Then
                Return Autodesk.Revit.UI.Result.Failed
            End If

            'Set Dynamo Config
            Dim config As IDictionary(Of String, String) = New Dictionary(Of String, String) From
            {
                {"dynShowUI", False.ToString()}, {"dynAutomation", True.ToString()}, {"dynPath", ""},
                {"dynPathExecute", True.ToString()}, {"dynForceManualRun", False.ToString()}, {"dynModelShutDown", True.ToString()},
                {"dynModelNodesInfo", False.ToString()}
            }

            'Set DynamoCommandData
            Dim cd As Dynamo.Applications.DynamoRevitCommandData = New Dynamo.Applications.DynamoRevitCommandData With {
                    .Application = uiapp,
                    .JournalData = config
            }

            'Run Dynamo
            Dim dynapp As New Dynamo.Applications.DynamoRevit
            ' ExecuteCommand must come before the static RevitDynamoModel is read. The code relies
            ' on this call having started Dynamo, so that a model exists to open the graph in.
            dynapp.ExecuteCommand(cd)

            'Open file
            Dim dynamoModel As Dynamo.Models.DynamoModel = Dynamo.Applications.DynamoRevit.RevitDynamoModel
            ' Passing True opens the graph in manual execution mode, so nothing is evaluated until
            ' ForceRun on the next line. Opening must therefore precede the run.
            dynamoModel.OpenFileFromPath(path, True)

            'Execute file
            dynamoModel.ForceRun()

            ' Succeeded means only that the graph was opened and ForceRun returned without
            ' throwing; the outcome of the graph's own nodes is not examined.
            Return Autodesk.Revit.UI.Result.Succeeded
        Catch ex As Exception

            'Result Failed
            Return Autodesk.Revit.UI.Result.Failed
        End Try
    End Function

    ''' <summary>
    ''' Returns the id of the projection GraphicsStyle of the line style named _name. A new style is
    ''' created as a subcategory of Lines only when no existing style matches case-insensitively.
    ''' Example: asking for "Dashed" when "DASHED" exists returns that style's id and opens no
    ''' transaction. The lookup goes through GetLineStyles, which starts and rolls back its own
    ''' transaction before this method starts its own, so the two never nest. Callers must have no
    ''' transaction open.
    ''' </summary>
    Public Function CreateLineStyle(ByVal doc As Autodesk.Revit.DB.Document, ByVal _name As String, Optional ByVal _weight As Integer = 2, Optional ByVal _color As Autodesk.Revit.DB.Color = Nothing, Optional ByVal _pattern As String = "") As Autodesk.Revit.DB.ElementId

        'Check if line style already exists
        For Each ls As Autodesk.Revit.DB.Element In GetLineStyles(doc)
            If ls.Name.ToLower = _name.ToLower Then
                Return ls.Id
            End If
        Next

        'Set line style color to black if color is not input
        If _color Is Nothing Then _color = New Autodesk.Revit.DB.Color(0, 0, 0)

        ' Declared outside the Try so that the final Return can read it after the transaction has
        ' been committed.
        Dim newcat As Autodesk.Revit.DB.Category = Nothing

        Try
            'Get Pattern element
            Dim patCol As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(doc).OfClass(GetType(Autodesk.Revit.DB.LinePatternElement))
            ' Pattern names are compared case-insensitively with _pattern. If no
            ' LinePatternElement has that name, pattern stays Nothing and no pattern is applied to
            ' the new style.
            Dim patList As List(Of Autodesk.Revit.DB.LinePatternElement) = patCol.Select(Of Autodesk.Revit.DB.LinePatternElement)(Function(lpeTmp) lpeTmp).Where(Function(lpe) lpe.Name.ToLower = _pattern.ToLower).ToList
            Dim pattern As Autodesk.Revit.DB.LinePatternElement = Nothing
            If patList.Count > 0 Then pattern = patList(0)

            'Add category
            Dim ors As Autodesk.Revit.DB.Categories = doc.Settings.Categories
            Dim lineCat As Autodesk.Revit.DB.Category = ors(Autodesk.Revit.DB.BuiltInCategory.OST_Lines)
            Using ct As New Autodesk.Revit.DB.Transaction(doc, "Create Line Style")
                ct.Start()
                ' A line style is a subcategory of OST_Lines. Names already in use were returned
                ' above. If NewSubcategory still throws, the outer Catch rethrows it, and
                ' disposing the uncommitted transaction in the Using block rolls it back.
                newcat = ors.NewSubcategory(lineCat, _name)
                ' Regenerate runs before the setters, so the new subcategory's graphics styles are
                ' in place for the weight, colour and pattern calls and for GetGraphicsStyle at
                ' the end.
                doc.Regenerate()

                'Set lineweight
                Try
                    ' Each setter has its own empty Catch. A rejected pen weight therefore still
                    ' lets the colour and pattern be applied. Such failures are silent, and the
                    ' style keeps whatever did succeed. _weight is a pen number, defaulting to 2.
                    newcat.SetLineWeight(_weight, Autodesk.Revit.DB.GraphicsStyleType.Projection)
                Catch ex As Exception

                End Try

                'Set line color
                Try
                    newcat.LineColor = _color
                Catch ex As Exception

                End Try

                'Set line pattern 
                Try
                    If pattern IsNot Nothing Then newcat.SetLinePatternId(pattern.Id, Autodesk.Revit.DB.GraphicsStyleType.Projection)
                Catch ex As Exception

                End Try
                ct.Commit()
            End Using
        Catch ex As Exception
            Throw
        End Try

        ' The projection GraphicsStyle id is returned, not the category id. This is the same kind
        ' of id that the early-return branch takes from GetLineStyles, so both exits return
        ' comparable ids.
        Return newcat.GetGraphicsStyle(Autodesk.Revit.DB.GraphicsStyleType.Projection).Id

    End Function

    ''' <summary>
    ''' Removes from the shared RevitFailureMessages list every message that repeats another one. A
    ''' repeat has a different Id but the same single failing element, and the same severity,
    ''' default resolution and description, with all text compared case-insensitively. Messages with
    ''' zero or several failing elements are never treated as duplicates.
    ''' </summary>
    Public Sub RemoveDuplicateFailureMessages()

        ' Each pass removes at most one entry and then restarts, because Remove changes the list
        ' being searched. The loop ends on the first pass that removes nothing. Example: A, B and
        ' C differ only by Id. Pass 1 starts from A and removes B, pass 2 removes C, and pass 3
        ' finds nothing, leaving A.
        Do

            'Set found to false
            Dim found As Boolean = False

            'Remove duplicate failure messages
            For Each fmm As Models.FailureMessageModel In ExtApp.thisApp.sl.RevitFailureMessages.ToList

                'Get all duplicate models
                Dim _fmms As List(Of Models.FailureMessageModel) = ExtApp.thisApp.sl.RevitFailureMessages.Where(Function(fmmTmp) fmmTmp.Id.ToLower <> fmm.Id.ToLower AndAlso fmmTmp.FailingElementIds.Count = 1 AndAlso fmm.FailingElementIds.Count = 1 AndAlso fmmTmp.FailingElementIds(0) = fmm.FailingElementIds(0) AndAlso fmmTmp.Severity.ToLower = fmm.Severity.ToLower AndAlso fmmTmp.DefaultResolution.ToLower = fmm.DefaultResolution.ToLower AndAlso fmmTmp.Description.ToLower = fmm.Description.ToLower).ToList

                'Remove the duplicate dialog box
                If _fmms.Count > 0 Then
                    ' Only the first match is removed, and the outer fmm is never removed on its
                    ' own pass, so one member of every duplicate group survives.
                    ExtApp.thisApp.sl.RevitFailureMessages.Remove(_fmms(0))
                    found = True
                    Exit For
                End If
            Next

            'If no dialog boxes were found to delete, exit
            If found = False Then
                Return
            End If

        Loop

    End Sub

    ''' <summary>
    ''' Returns the family instance that elem is nested in. The result is Nothing when elem is not a
    ''' FamilyInstance or has no SuperComponent.
    ''' </summary>
    Public Function GetSuperComponent(ByVal elem As Autodesk.Revit.DB.Element) As Autodesk.Revit.DB.Element
        Dim superC As Autodesk.Revit.DB.Element = Nothing
        If TypeOf elem Is Autodesk.Revit.DB.FamilyInstance Then
            Dim fi As Autodesk.Revit.DB.FamilyInstance
            fi = elem
            superC = fi.SuperComponent
        End If

        Return superC
    End Function

    ''' <summary>
    ''' Deletes the views, schedules and sheets that carry a MasterSetView entity. Unless
    ''' IsPreviewSolve is True, it also deletes the Revit link types that carry a MasterSetData
    ''' entity. doc.Delete needs an open transaction and this method starts none, so the caller must
    ''' already hold one.
    ''' </summary>
    Public Sub DeleteMasterSetViews(ByVal doc As Autodesk.Revit.DB.Document, ByVal IsPreviewSolve As Boolean)

        'Get the MasterSetView schema
        Dim MasterSetViewSchema As Autodesk.Revit.DB.ExtensibleStorage.Schema = MySchemas.MasterSetViewSchema
        Dim MasterSetDataSchema As Autodesk.Revit.DB.ExtensibleStorage.Schema = MySchemas.MasterSetDataSchema

        'Remove existing views
        Dim colletor As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(doc)
        Dim Filters As New List(Of Autodesk.Revit.DB.ElementFilter)
        Filters.Add(New Autodesk.Revit.DB.ElementCategoryFilter(Autodesk.Revit.DB.BuiltInCategory.OST_Views))
        Filters.Add(New Autodesk.Revit.DB.ElementCategoryFilter(Autodesk.Revit.DB.BuiltInCategory.OST_Schedules))
        Filters.Add(New Autodesk.Revit.DB.ElementCategoryFilter(Autodesk.Revit.DB.BuiltInCategory.OST_Sheets))
        colletor.WherePasses(New Autodesk.Revit.DB.LogicalOrFilter(Filters))

        ' An element counts as marked when GetEntity for the schema returns a valid Entity;
        ' unmarked elements return an invalid one and are left out. The query is evaluated lazily,
        ' when the loop below enumerates it.
        Dim elems = From e As Autodesk.Revit.DB.Element In colletor Where e.GetEntity(MasterSetViewSchema).IsValid

        'Collect the ids of all views to be deleted
        Dim _ids As ICollection(Of Autodesk.Revit.DB.ElementId) = New List(Of Autodesk.Revit.DB.ElementId)
        For Each v As Autodesk.Revit.DB.Element In elems
            _ids.Add(v.Id)
        Next

        'Collect the ids of all linked models to be deleted
        If IsPreviewSolve = False Then
            Dim collector2 As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(doc)
            Dim rvtLinkTypes As List(Of Autodesk.Revit.DB.Element) = collector2.OfClass(GetType(Autodesk.Revit.DB.RevitLinkType)).ToList

            Dim elems2 = From e As Autodesk.Revit.DB.Element In rvtLinkTypes Where e.GetEntity(MasterSetDataSchema).IsValid
            For Each l As Autodesk.Revit.DB.Element In elems2
                _ids.Add(l.Id)
            Next
        End If

        ' All ids go to a single Delete call. When nothing was marked, the call is skipped.
        If _ids.Count > 0 Then doc.Delete(_ids)

    End Sub

    ''' <summary>
    ''' Returns the path of the last model recorded in the current session's journal. The result is
    ''' an empty string when no matching journal line is found or when the extracted path does not
    ''' exist on disk.
    ''' </summary>
    Public Function GetLocalCacheFile(ByVal app As Autodesk.Revit.ApplicationServices.Application) As String

        GetLocalCacheFile = ""

        Dim _modellines As List(Of String) = New List(Of String)

        'Get list of journal lines that end with rvt
        Using cacheStream = New FileStream(app.RecordingJournalFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using sr As StreamReader = New StreamReader(cacheStream)

                Dim line As String = sr.ReadLine()

                Do While line IsNot Nothing
                    ' Only Jrn.BasicFileInfo lines are kept; these are the lines parsed below for
                    ' the Rvt.Attr.LastSavePath value.
                    If line.Contains("Jrn.BasicFileInfo") Then
                        _modellines.Add(line)
                    End If

                    line = sr.ReadLine()
                Loop
            End Using
        End Using

        If _modellines.Count > 0 Then

            Dim startbreak As String = "Rvt.Attr.LastSavePath:"
            Dim endbreak As String = ".rvt"
            ' The last matching line is used, so the model recorded most recently wins. The path
            ' runs from just after "Rvt.Attr.LastSavePath:" up to and including the first ".rvt"
            ' after it. Example: "a Rvt.Attr.LastSavePath:P\M.rvt b" gives "P\M.rvt". Nothing is
            ' trimmed, so a space after the colon would stay in the result.
            Dim line As String = _modellines(_modellines.Count - 1)

            'Now Get everything starting at the start break
            line = line.Substring((line.IndexOf(startbreak) + startbreak.Length))

            ''...and up to the end break
            GetLocalCacheFile = line.Substring(0, line.IndexOf(endbreak) + endbreak.Length)
        End If

        'Check if Revit keeps pointing at a hidden clean out file       
        If IO.File.Exists(GetLocalCacheFile) = False Then
            ' File.Exists is also False when no line was found, so this one check covers both the
            ' no-journal-line case and a path that no longer exists.
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Lists top-level Revit link types as RevitLinkModel items. Each is paired with the
    ''' OptionSetCode stored in its MasterSetData entity, or with a default OptSet when it has none.
    ''' The result is ordered by option set code, then by file path.
    ''' </summary>
    Public Function GetRevitLinks(ByVal doc As Autodesk.Revit.DB.Document) As List(Of Models.RevitLinkModel)
        Dim MasterSetDataSchema As Autodesk.Revit.DB.ExtensibleStorage.Schema = MySchemas.MasterSetDataSchema
        Dim rlms As New List(Of Models.RevitLinkModel)
        Dim collector As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(doc)
        collector.OfClass(GetType(Autodesk.Revit.DB.RevitLinkType))

        For Each rlt As Autodesk.Revit.DB.RevitLinkType In collector

            'Omit nested links (Non-Loaded or Attached)
            If rlt.IsNestedLink = True Then Continue For

            Dim optSet As New Common.Models.OptSet
            Dim e As Autodesk.Revit.DB.ExtensibleStorage.Entity = rlt.GetEntity(MySchemas.MasterSetDataSchema)
            ' Only the OptionSetCode field is read from the entity; the second OptSet argument is
            ' passed empty.
            If e.IsValid Then optSet = New Common.Models.OptSet(e.Get(Of String)("OptionSetCode"), "")

            rlms.Add(New Models.RevitLinkModel(rlt, optSet))

        Next

        Return rlms.OrderBy(Function(rlm) rlm.OptionSet.Code).ThenBy(Function(rlm) rlm.FilePath).ToList
    End Function

    ''' <summary>
    ''' Works in three steps. First it finds view-owned CAD imports that lack their own
    ''' MasterSetData entity while their owner view has one. Next it copies the view's OptionSetCode
    ''' and SourceViewName onto those imports in one transaction. Last it lists every externally
    ''' referenced CAD link with the data now stored on it. Because of the upgrade transaction, call
    ''' this with no transaction open; it changes the document whenever such imports are found.
    ''' </summary>
    Public Function GetCADLinks(ByVal doc As Autodesk.Revit.DB.Document) As List(Of Models.CADLinkModel)
        Dim MasterSetDataSchema As Autodesk.Revit.DB.ExtensibleStorage.Schema = MySchemas.MasterSetDataSchema
        Dim clms As New List(Of Models.CADLinkModel)
        Dim collector As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(doc)
        collector.OfClass(GetType(Autodesk.Revit.DB.ImportInstance))
        Dim _iis As List(Of Autodesk.Revit.DB.ImportInstance) = collector.Select(Of Autodesk.Revit.DB.ImportInstance)(Function(iiTmp) iiTmp).ToList
        Dim UpgradeIis As New List(Of Autodesk.Revit.DB.ImportInstance)


        'Find legacy Master Set CAD links
        For Each ii As Autodesk.Revit.DB.ImportInstance In _iis

            'Get the view the CAD link is owned by
            Dim viewId As Autodesk.Revit.DB.ElementId = ii.OwnerViewId
            ' Imports that no view owns are never upgraded. They are still considered in the
            ' listing step below, which makes no owner-view check.
            If viewId = Autodesk.Revit.DB.ElementId.InvalidElementId Then Continue For

            'Check if CAD link is CADLinkType
            Dim cl As Autodesk.Revit.DB.Element = doc.GetElement(ii.GetTypeId())
            ' Only instances whose type is a CADLinkType take part in the upgrade.
            If TypeOf cl Is Autodesk.Revit.DB.CADLinkType Then

                Dim clt As Autodesk.Revit.DB.CADLinkType = cl
                Dim optSet As New Common.Models.OptSet
                Dim _sourceViewName As String = ""
                Dim ent As Autodesk.Revit.DB.ExtensibleStorage.Entity = ii.GetEntity(MasterSetDataSchema)
                ' An import that already carries its own entity is left alone here. Once upgraded,
                ' an import is therefore not upgraded again on later calls.
                If ent.IsValid = False Then

                    'Check if parent view is master set schema
                    Dim v = DirectCast(doc.GetElement(viewId), Autodesk.Revit.DB.View)
                    Dim _ent As Autodesk.Revit.DB.ExtensibleStorage.Entity = v.GetEntity(MasterSetDataSchema)
                    If _ent.IsValid Then
                        UpgradeIis.Add(ii)
                    End If
                End If

            End If
        Next

        'Upgrade legacy Master Set CAD Links
        If UpgradeIis.Count > 0 Then

            Dim sch As Autodesk.Revit.DB.ExtensibleStorage.Schema = MySchemas.MasterSetDataSchema
            Using gp = New Autodesk.Revit.DB.Transaction(doc, "Upgrade Legacy Master Set CAD Links")
                gp.Start()

                For Each ii As Autodesk.Revit.DB.ImportInstance In UpgradeIis

                    'Get the view the CAD link is owned by
                    Dim viewId As Autodesk.Revit.DB.ElementId = ii.OwnerViewId
                    If viewId = Autodesk.Revit.DB.ElementId.InvalidElementId Then Continue For

                    Dim optSet As New Common.Models.OptSet
                    Dim _sourceViewName As String = ""
                    Dim v = DirectCast(doc.GetElement(ii.OwnerViewId), Autodesk.Revit.DB.View)
                    Dim ent As Autodesk.Revit.DB.ExtensibleStorage.Entity = v.GetEntity(MasterSetDataSchema)
                    If ent.IsValid Then
                        optSet = New Common.Models.OptSet(ent.Get(Of String)("OptionSetCode"), "")
                        _sourceViewName = ent.Get(Of String)("SourceViewName")

                        'Copy data from the master set view to CAD link
                        Dim new_ent As New Autodesk.Revit.DB.ExtensibleStorage.Entity(sch)
                        new_ent.Set(Of String)("OptionSetCode", optSet.Code)
                        new_ent.Set(Of String)("SourceViewName", _sourceViewName)
                        ' SetEntity stores a fresh entity holding both fields. From now on the
                        ' import carries its view's option set code and source view name, and step
                        ' one will skip it.
                        ii.SetEntity(new_ent)
                    End If
                Next
                gp.Commit()
            End Using
        End If

        'List of all valid CAD links
        For Each ii As Autodesk.Revit.DB.ImportInstance In _iis

            'Check if CAD link is CADLinkType
            Dim cl As Autodesk.Revit.DB.Element = doc.GetElement(ii.GetTypeId())
            If TypeOf cl Is Autodesk.Revit.DB.CADLinkType Then

                'Check that it's linked externally
                Dim clt As Autodesk.Revit.DB.CADLinkType = doc.GetElement(ii.GetTypeId())
                ' Keeps only CAD types that refer to an external file or external resource. CAD
                ' with neither reference is not listed.
                If clt.IsExternalFileReference OrElse clt.RefersToExternalResourceReferences Then

                    Dim optSet As New Common.Models.OptSet
                    Dim _sourceViewName As String = ""
                    Dim ent As Autodesk.Revit.DB.ExtensibleStorage.Entity = ii.GetEntity(MasterSetDataSchema)
                    If ent.IsValid Then
                        optSet = New Common.Models.OptSet(ent.Get(Of String)("OptionSetCode"), "")
                        _sourceViewName = ent.Get(Of String)("SourceViewName")
                    End If

                    ' Imports without an entity are still listed, with a default OptSet and an
                    ' empty source view name.
                    clms.Add(New Models.CADLinkModel(clt, optSet, _sourceViewName))
                End If
            End If
        Next

        ' Sorted by option set code, then view name, then file path, so links of one option set
        ' stay together.
        Return clms.OrderBy(Function(clm) clm.OptionSet.Code).ThenBy(Function(clm) clm.ViewName).ThenBy(Function(clm) clm.FilePath).ToList
    End Function

    ''' <summary>
    ''' Builds an unbounded line in the Z = 0 plane from a reference plane, for plan intersection
    ''' with GetIntersect. When the plane's Direction has a Z component, the plane origin and its
    ''' YVec are used. Otherwise FreeEnd and Direction are used. Example: FreeEnd (5, 3, 8) with
    ''' Direction (1, 0, 0) gives a line through (5, 3, 0) along X.
    ''' </summary>
    Public Function GetLineFromRefPlane(ByVal rp As Autodesk.Revit.DB.ReferencePlane) As Autodesk.Revit.DB.Line

        'Get origin and direction
        Dim _origin As Autodesk.Revit.DB.XYZ
        Dim _direction As Autodesk.Revit.DB.XYZ

        ' Both branches drop the Z of the point and of the direction, so every returned line lies
        ' in plan at Z = 0.
        If rp.Direction.Z <> 0 Then
            _origin = New Autodesk.Revit.DB.XYZ(rp.GetPlane.Origin.X, rp.GetPlane.Origin.Y, 0)
            _direction = New Autodesk.Revit.DB.XYZ(rp.GetPlane.YVec.X, rp.GetPlane.YVec.Y, 0)
        Else
            _origin = New Autodesk.Revit.DB.XYZ(rp.FreeEnd.X, rp.FreeEnd.Y, 0)
            _direction = New Autodesk.Revit.DB.XYZ(rp.Direction.X, rp.Direction.Y, 0)
        End If

        Return Autodesk.Revit.DB.Line.CreateUnbound(_origin, _direction)

    End Function

    ''' <summary>
    ''' Returns the first point that Line.Intersect reports in intResults, or Nothing when
    ''' intResults comes back as Nothing. For two non-parallel unbounded lines at Z = 0 from
    ''' GetLineFromRefPlane, that first point is their single crossing.
    ''' </summary>
    Public Function GetIntersect(ByVal l1 As Autodesk.Revit.DB.Line, ByVal l2 As Autodesk.Revit.DB.Line) As Autodesk.Revit.DB.XYZ
        Dim intResults As Autodesk.Revit.DB.IntersectionResultArray = New Autodesk.Revit.DB.IntersectionResultArray
        l1.Intersect(l2, intResults)
        If intResults IsNot Nothing Then
            Return intResults(0).XYZPoint
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Looks id up as a built-in parameter of elem, then among elem's own parameters, where shared
    ''' and project parameters are found. Nothing when elem has no such parameter.
    ''' </summary>
    Public Function GetParameterById(ByVal elem As Autodesk.Revit.DB.Element, ByVal id As Integer) As Autodesk.Revit.DB.Parameter
        Dim param = elem.Parameter(CType(id, Autodesk.Revit.DB.BuiltInParameter))
        ' CType lets any integer be tried as a BuiltInParameter. When that lookup yields Nothing,
        ' the element's own parameter set is searched for a matching Id.
        If param Is Nothing Then param = elem.Parameters.Cast(Of Autodesk.Revit.DB.Parameter).FirstOrDefault(Function(p) p.Id.IntegerValue = id)
        Return param
    End Function

    ''' <summary>
    ''' Makes doc the active document again, so that a solved copy can be closed: a cloud model is
    ''' reopened by its cloud path, any other by its file path.
    ''' </summary>
    Public Sub ActivateDocument(ByVal app As Autodesk.Revit.UI.UIApplication, ByVal doc As Autodesk.Revit.DB.Document)
        If doc.IsModelInCloud Then
            app.OpenAndActivateDocument(doc.GetCloudModelPath(), New Autodesk.Revit.DB.OpenOptions, False)
        Else
            app.OpenAndActivateDocument(doc.PathName)
        End If
    End Sub

    ''' <summary>
    ''' Builds the editable property list for elem. The parameter with id -1002052 comes first when
    ''' present, followed by every writable parameter that stores a value, in the order
    ''' GetOrderedParameters returns them. A Nothing elem gives an empty list.
    ''' </summary>
    Public Function GetElementProperties(ByVal doc As Autodesk.Revit.DB.Document, ByVal elem As Autodesk.Revit.DB.Element) As List(Of Models.PropertyModel)
        Dim Properties As New List(Of Models.PropertyModel)
        Dim showAutoDimPropColl As IEnumerable(Of Autodesk.Revit.DB.Parameter)

        If elem Is Nothing = False Then

            'Check if the element has show autodims in views parameter
            showAutoDimPropColl = elem.Parameters.Cast(Of Object).Select(Of Autodesk.Revit.DB.Parameter)(Function(p) p).Where(Function(p) p.Id.IntegerValue = -1002052)

            'Add show autodims parameter to the properties first
            If showAutoDimPropColl.Count > 0 Then
                ' This parameter is added before the loop so it heads the list, and it is added
                ' without a read-only check. The loop below skips its id, so it never appears
                ' twice.
                Properties.Add(New Models.PropertyModel(doc, showAutoDimPropColl.ElementAtOrDefault(0)))
            End If

            ' StorageType.None is a parameter with no stored value to edit.
            For Each p As Autodesk.Revit.DB.Parameter In elem.GetOrderedParameters()

                'Only get parameters that are not read only and have a storage type
                If p.IsReadOnly = False AndAlso p.StorageType <> Autodesk.Revit.DB.StorageType.None AndAlso p.Id.IntegerValue <> -1002052 Then
                    Properties.Add(New Models.PropertyModel(doc, p))
                End If
            Next
        End If

        Return Properties

    End Function

    ''' <summary>
    ''' Returns candidate elements for an ElementId parameter. There are three cases: the types
    ''' offered by a nested family type parameter; elements similar to the current value; or, when
    ''' the parameter is empty, elements similar to the value some other element holds for it.
    ''' Parameters of any other storage type return an empty list.
    ''' </summary>
    Public Function GetParameterElementValues(ByVal doc As Autodesk.Revit.DB.Document, ByVal param As Autodesk.Revit.DB.Parameter) As List(Of Autodesk.Revit.DB.Element)
        GetParameterElementValues = New List(Of Autodesk.Revit.DB.Element)
        If param.StorageType = Autodesk.Revit.DB.StorageType.ElementId Then

            Dim ElemId As Autodesk.Revit.DB.ElementId = param.AsElementId
            ' A set value must be a real id. Nothing or InvalidElementId means the parameter is
            ' empty, and the fallback below is used. A valid id whose element is missing gives an
            ' empty list.
            If ElemId IsNot Nothing AndAlso ElemId <> Autodesk.Revit.DB.ElementId.InvalidElementId Then
                Dim elem As Autodesk.Revit.DB.Element = doc.GetElement(ElemId)
                ' The type is compared exactly rather than with TypeOf, so only
                ' NestedFamilyTypeReference itself takes this branch.
                If elem IsNot Nothing AndAlso elem.GetType = GetType(Autodesk.Revit.DB.NestedFamilyTypeReference) Then

                    'Nested Family Types
                    Dim famSymbol = DirectCast(param.Element, Autodesk.Revit.DB.FamilyInstance)
                    ' The choices come from the family of the instance that owns param, through
                    ' GetFamilyTypeParameterValues, not from the referenced element. param.Element
                    ' is cast to FamilyInstance, so this branch requires an instance parameter.
                    Dim symbol = DirectCast(doc.GetElement(famSymbol.GetTypeId), Autodesk.Revit.DB.FamilySymbol)
                    Dim _family As Autodesk.Revit.DB.Family = symbol.Family
                    For Each eId As Autodesk.Revit.DB.ElementId In _family.GetFamilyTypeParameterValues(param.Id)
                        GetParameterElementValues.Add(doc.GetElement(eId))
                    Next

                Else

                    'Similar Types
                    If elem IsNot Nothing Then
                        ' IncludeSample is True, so the current value is part of the returned
                        ' list.
                        GetParameterElementValues = GetSimilarValues(doc, doc.GetElement(ElemId), True)
                    End If

                End If
            Else

                'No parameter value: use an element that has a value for this parameter
                Dim filter1 As Autodesk.Revit.DB.ParameterValueProvider = New Autodesk.Revit.DB.ParameterValueProvider(New Autodesk.Revit.DB.ElementId(param.Id.IntegerValue))
                Dim filter2 As Autodesk.Revit.DB.FilterNumericGreater = New Autodesk.Revit.DB.FilterNumericGreater()
                ' The rule matches elements whose value for this parameter id compares greater
                ' than InvalidElementId, whose integer value is -1. Example: an element holding id
                ' 4321 passes, while one holding InvalidElementId does not.
                Dim rule As Autodesk.Revit.DB.FilterElementIdRule = New Autodesk.Revit.DB.FilterElementIdRule(filter1, filter2, Autodesk.Revit.DB.ElementId.InvalidElementId)
                Dim elemFilter As Autodesk.Revit.DB.ElementParameterFilter = New Autodesk.Revit.DB.ElementParameterFilter(rule)
                Dim elems = New Autodesk.Revit.DB.FilteredElementCollector(doc).WherePasses(elemFilter)
                If elems.Count > 0 Then
                    ' The first matching element's value is used as the sample for
                    ' GetSimilarValues, since param has no value of its own to start from.
                    Dim _elem As Autodesk.Revit.DB.Element = doc.GetElement(elems.ElementAtOrDefault(0).Parameter(param.Definition).AsElementId)
                    If Not _elem Is Nothing Then GetParameterElementValues = GetSimilarValues(doc, _elem, True)
                Else

                    ' When no element in the document has this parameter set, every type and every
                    ' instance is offered.
                    GetParameterElementValues = GetAllElementsAndTypes(doc)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Picks elements like Elem using the first rule that applies. If Elem is an ElementType with
    ''' similar types, those types are used. Otherwise every element or type in Elem's category is
    ''' used. For uncategorised Elem, the result is all line styles when it is a graphics style
    ''' under Lines, all elements of its runtime class, or else every type or every element.
    ''' IncludeSample decides whether Elem itself is kept in the similar-type, category and class
    ''' cases.
    ''' </summary>
    Private Function GetSimilarValues(ByVal doc As Autodesk.Revit.DB.Document, ByVal Elem As Autodesk.Revit.DB.Element, Optional ByVal IncludeSample As Boolean = False) As List(Of Autodesk.Revit.DB.Element)

        Dim elems As New List(Of Autodesk.Revit.DB.Element)

        'Check if element is a type
        Dim Etype = TryCast(Elem, Autodesk.Revit.DB.ElementType)
        ' A type with no similar types falls through to the category branch. That branch then
        ' collects types rather than instances, because Etype is set.
        If Not Etype Is Nothing AndAlso Etype.GetSimilarTypes.Count > 0 Then

            'Get similar types
            For Each eId As Autodesk.Revit.DB.ElementId In Etype.GetSimilarTypes
                ' With IncludeSample False, Elem's own id is skipped and only the other types
                ' remain.
                If eId.IntegerValue <> Elem.Id.IntegerValue OrElse IncludeSample Then elems.Add(doc.GetElement(eId))
            Next
            ' The cast to ElementType holds because GetSimilarTypes yields type ids. Ordering is
            ' by family name, then by type name.
            Dim ordElems = elems.Select(Of Autodesk.Revit.DB.ElementType)(Function(tmpElemType) tmpElemType).OrderBy(Function(tmpElemType) tmpElemType.FamilyName).ThenBy(Function(tmpElemType) tmpElemType.Name)
            elems = New List(Of Autodesk.Revit.DB.Element)(ordElems)
        ElseIf Not Elem.Category Is Nothing Then

            'Check if element has a valid category but is not a type

            'Grab all elements that match the current element category and family type
            Dim filColl As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(doc)
            ' The category's integer id goes to OfCategory as a BuiltInCategory. Whether instances
            ' or types are gathered follows whether Elem is a type.
            filColl.OfCategory(Elem.Category.Id.IntegerValue)
            If Etype Is Nothing Then filColl.WhereElementIsNotElementType Else filColl.WhereElementIsElementType
            For Each tmpElem As Autodesk.Revit.DB.Element In filColl
                If tmpElem.Id.IntegerValue <> Elem.Id.IntegerValue OrElse IncludeSample Then elems.Add(tmpElem)
            Next
            Dim ordElems = elems.OrderBy(Function(tmpElem) tmpElem.Name)
            elems = New List(Of Autodesk.Revit.DB.Element)(ordElems)
        Else

            ' Line styles are GraphicsStyle elements whose category's parent is Lines. They are
            ' taken from GetLineStyles, which starts and rolls back its own transaction, so this
            ' path must run with no transaction open.
            If TypeOf Elem Is Autodesk.Revit.DB.GraphicsStyle AndAlso DirectCast(Elem, Autodesk.Revit.DB.GraphicsStyle).GraphicsStyleCategory.Parent.Id.IntegerValue = Autodesk.Revit.DB.BuiltInCategory.OST_Lines Then
                elems = GetLineStyles(doc)
                ' Elem is always removed from the line-style list, whatever IncludeSample says.
                Dim ls = elems.Where(Function(tmpElem) tmpElem.Id.IntegerValue = Elem.Id.IntegerValue).ToList
                If ls.Count > 0 Then elems.Remove(ls(0))

            ElseIf Elem.GetType.Equals(GetType(Autodesk.Revit.DB.Element)) = False Then

                'Get elements with no category and no type
                Dim filColl = New Autodesk.Revit.DB.FilteredElementCollector(doc).OfClass(Elem.GetType)
                For Each tmpElem As Autodesk.Revit.DB.Element In filColl
                    If tmpElem.Id.IntegerValue <> Elem.Id.IntegerValue OrElse IncludeSample Then elems.Add(tmpElem)
                Next
                Dim ordElems = elems.OrderBy(Function(tmpElem) tmpElem.Name)
                elems = New List(Of Autodesk.Revit.DB.Element)(ordElems)
            Else

                ' Reached only for a plain Element with no category. This branch keeps Elem in the
                ' result, because it returns the whole type or instance list.
                If Etype Is Nothing = False Then
                    elems = GetAllElementTypes(doc)
                Else
                    elems = GetAllElements(doc)
                End If
            End If

        End If

        Return elems

    End Function

    ''' <summary>
    ''' Types come first and instances follow. Each group is sorted on its own, so the combined list
    ''' is not sorted as a whole.
    ''' </summary>
    Public Function GetAllElementsAndTypes(ByVal doc As Autodesk.Revit.DB.Document) As List(Of Autodesk.Revit.DB.Element)
        GetAllElementsAndTypes = New List(Of Autodesk.Revit.DB.Element)

        'First get all types
        For Each et As Autodesk.Revit.DB.Element In GetAllElementTypes(doc)
            GetAllElementsAndTypes.Add(et)
        Next

        'Next get all instances
        For Each elem As Autodesk.Revit.DB.Element In GetAllElements(doc)
            GetAllElementsAndTypes.Add(elem)
        Next
    End Function

    Public Function GetAllElementTypes(ByVal doc As Autodesk.Revit.DB.Document) As List(Of Autodesk.Revit.DB.Element)
        GetAllElementTypes = New List(Of Autodesk.Revit.DB.Element)

        'Get all types
        Dim colletor As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(doc).WhereElementIsElementType
        ' Types with both FamilyName and Name empty are dropped. The rest sort by family name,
        ' then by name.
        Dim tempList = colletor.Select(Of Autodesk.Revit.DB.ElementType)(Function(tmpElemType) tmpElemType).Where(Function(tmpElemType) Not String.IsNullOrEmpty(tmpElemType.FamilyName) OrElse Not String.IsNullOrEmpty(tmpElemType.Name))
        Dim ordList = tempList.OrderBy(Function(tmpElemType) tmpElemType.FamilyName).ThenBy(Function(tmpElemType) tmpElemType.Name).ToList

        For Each tmpElemType As Autodesk.Revit.DB.ElementType In ordList
            GetAllElementTypes.Add(tmpElemType)
        Next

    End Function

    Public Function GetAllElements(ByVal doc As Autodesk.Revit.DB.Document) As List(Of Autodesk.Revit.DB.Element)
        GetAllElements = New List(Of Autodesk.Revit.DB.Element)

        'Get all instances
        Dim colletor As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(doc).WhereElementIsNotElementType
        ' Instances with an empty name are dropped, so every entry has a name to sort by.
        Dim tempList = colletor.Where(Function(tmpElem) Not String.IsNullOrEmpty(tmpElem.Name))
        Dim ordList = tempList.OrderBy(Function(tmpElem) tmpElem.Name).ToList

        For Each tmpElem As Autodesk.Revit.DB.Element In ordList
            GetAllElements.Add(tmpElem)
        Next

    End Function

    ''' <summary>
    ''' Lists every line style in the document, sorted by name, by asking a temporary detail line
    ''' which styles it may take. The transaction creates a plan view on a level and a 10-foot line
    ''' in it (Revit's internal unit is the foot), reads GetLineStyleIds, then rolls back so neither
    ''' the view nor the line remains. It needs at least one level in the document and no other
    ''' transaction open on doc.
    ''' </summary>
    Public Function GetLineStyles(ByVal doc As Autodesk.Revit.DB.Document) As List(Of Autodesk.Revit.DB.Element)
        GetLineStyles = New List(Of Autodesk.Revit.DB.Element)
        Using t = New Autodesk.Revit.DB.Transaction(doc, "Get Line Styles")
            t.Start()
            ' The first non-type Level found hosts the temporary plan. The view family type is the
            ' document's default for floor plans.
            Dim level As Autodesk.Revit.DB.Level = New Autodesk.Revit.DB.FilteredElementCollector(doc).OfCategory(Autodesk.Revit.DB.BuiltInCategory.OST_Levels).WhereElementIsNotElementType.ElementAtOrDefault(0)
            Dim exPlan As Autodesk.Revit.DB.ViewPlan = Autodesk.Revit.DB.ViewPlan.Create(doc, doc.GetDefaultElementTypeId(Autodesk.Revit.DB.ElementTypeGroup.ViewTypePlan), level.Id)
            Dim detCurve As Autodesk.Revit.DB.DetailCurve = doc.Create.NewDetailCurve(exPlan, Autodesk.Revit.DB.Line.CreateBound(New Autodesk.Revit.DB.XYZ(0, 0, 0), New Autodesk.Revit.DB.XYZ(10, 0, 0)))
            For Each allLsId In detCurve.GetLineStyleIds
                GetLineStyles.Add(doc.GetElement(allLsId))
            Next

            'Sort the list
            Dim ienList = GetLineStyles.OrderBy(Function(tmpElem) tmpElem.Name)
            GetLineStyles = New List(Of Autodesk.Revit.DB.Element)(ienList)

            ' RollBack discards the view and the line. The collected line styles existed before
            ' the transaction, so the returned elements still refer to live styles.
            t.RollBack()
        End Using
    End Function


    ''' <summary>
    ''' Gives the named choices for integer parameters that store enum values, for a fixed set of
    ''' built-in parameter ids. Each entry pairs an enum member's name with its value. Any other id,
    ''' and any non-integer parameter, gives an empty list.
    ''' </summary>
    Public Function GetParameterEnumValues(ByVal param As Autodesk.Revit.DB.Parameter) As List(Of Models.EnumModel)
        GetParameterEnumValues = New List(Of Models.EnumModel)

        'Wall Location Line
        If param.StorageType = Autodesk.Revit.DB.StorageType.Integer Then

            'Hard Code special case enums such as WALL_KEY_REF_PARAM (-1001122)
            If param.Id.IntegerValue = -1001122 Then
                ' System.Enum.GetValues lists the enum's members, and each is named by its
                ' ToString.
                For Each wll As Autodesk.Revit.DB.WallLocationLine In System.Enum.GetValues(GetType(Autodesk.Revit.DB.WallLocationLine))
                    GetParameterEnumValues.Add(New Models.EnumModel(wll.ToString, wll))
                Next

                'Hard Code spacing rule justification BUILTIN_PARAM.CLG_GRID_X_DATUM (-1013305), CLG_GRID_Y_DATUM (-1013304)
            ElseIf param.Id.IntegerValue = -1013305 OrElse param.Id.IntegerValue = -1013304 Then
                For Each srl As Autodesk.Revit.DB.SpacingRuleJustification In System.Enum.GetValues(GetType(Autodesk.Revit.DB.SpacingRuleJustification))
                    GetParameterEnumValues.Add(New Models.EnumModel(srl.ToString, srl))
                Next

                'Hard Code view discipline BUILTIN_PARAM.VIEW_DISCIPLINE
            ElseIf param.Id.IntegerValue = -1005163 Then
                For Each srl As Autodesk.Revit.DB.ViewDiscipline In System.Enum.GetValues(GetType(Autodesk.Revit.DB.ViewDiscipline))
                    GetParameterEnumValues.Add(New Models.EnumModel(srl.ToString, srl))
                Next

                'Hard Code ShowHiddenLinesValues BUILTIN_PARAM.CLG_SHOW_HIDDEN_LINES
            ElseIf param.Id.IntegerValue = -1154613 Then
                For Each srl As Autodesk.Revit.DB.ShowHiddenLinesValues In System.Enum.GetValues(GetType(Autodesk.Revit.DB.ShowHiddenLinesValues))
                    GetParameterEnumValues.Add(New Models.EnumModel(srl.ToString, srl))
                Next

                'Hard Code TextAlign BUILTIN_PARAM.TEXT_ALIGN_HORZ 
            ElseIf param.Id.IntegerValue = -1006308 Then
                For Each srl As Autodesk.Revit.DB.HorizontalTextAlignment In System.Enum.GetValues(GetType(Autodesk.Revit.DB.HorizontalTextAlignment))
                    GetParameterEnumValues.Add(New Models.EnumModel(srl.ToString, srl))
                Next

            ElseIf param.Id.IntegerValue = -1150230 OrElse param.Id.IntegerValue = -1150231 Then
                For Each srl As Autodesk.Revit.DB.LeaderAtachement In System.Enum.GetValues(GetType(Autodesk.Revit.DB.LeaderAtachement))
                    GetParameterEnumValues.Add(New Models.EnumModel(srl.ToString, srl))
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Keeps the order that GetGlobalParametersOrdered returns.
    ''' </summary>
    Public Function GetGlobalParameters(ByVal doc As Autodesk.Revit.DB.Document) As List(Of Autodesk.Revit.DB.GlobalParameter)
        GetGlobalParameters = New List(Of Autodesk.Revit.DB.GlobalParameter)
        For Each allGpId In Autodesk.Revit.DB.GlobalParametersManager.GetGlobalParametersOrdered(doc)
            GetGlobalParameters.Add(doc.GetElement(allGpId))
        Next
    End Function

    ''' <summary>
    ''' Wraps each workset from an unfiltered FilteredWorksetCollector in a WorksetModel. It then
    ''' attaches the rule text stored for that workset on the Project Information element under
    ''' WorksetOptionsSchema. A workset with no stored entry keeps the Rule its WorksetModel starts
    ''' with.
    ''' </summary>
    Public Function GetWorksets(ByVal doc As Autodesk.Revit.DB.Document) As List(Of Models.WorksetModel)
        Dim wsms As New List(Of Models.WorksetModel)
        Dim collector As Autodesk.Revit.DB.FilteredWorksetCollector = New Autodesk.Revit.DB.FilteredWorksetCollector(doc)
        For Each ws As Autodesk.Revit.DB.Workset In collector.ToList
            wsms.Add(New Models.WorksetModel(doc, ws))
        Next

        Dim sch = MySchemas.WorksetOptionsSchema
        Dim worksetOptionSchema = MySchemas.WorksetOptionSchema

        Dim elems As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(doc)
        elems.OfCategory(Autodesk.Revit.DB.BuiltInCategory.OST_ProjectInformation)
        ' The first Project Information element holds the workset options entity; the worksets
        ' themselves carry none.
        Dim projoInfo As Autodesk.Revit.DB.ProjectInfo = DirectCast(elems.ElementAtOrDefault(0), Autodesk.Revit.DB.ProjectInfo)

        'Add workset options to dataset
        Dim projEnt As Autodesk.Revit.DB.ExtensibleStorage.Entity = projoInfo.GetEntity(sch)
        If projEnt.IsValid Then
            ' Options is a list of sub-entities, each with an integer WorksetId and its Rule text.
            ' An id with no matching workset is ignored, and when two entries share an id, the
            ' later one wins.
            For Each ent As Autodesk.Revit.DB.ExtensibleStorage.Entity In projEnt.Get(Of IList(Of Autodesk.Revit.DB.ExtensibleStorage.Entity))("Options")
                Dim _wsid As Integer = ent.Get(Of Integer)("WorksetId")
                Dim rule As String = ent.Get(Of String)("Rule")
                ' Worksets are matched on the integer value of their WorksetId, read through the
                ' WorksetPreview cast.
                Dim dmg = wsms.Where(Function(wsm) DirectCast(wsm.Workset, Autodesk.Revit.DB.WorksetPreview).Id.IntegerValue = _wsid)
                If dmg.Count > 0 Then dmg(0).Rule = rule
            Next
        End If

        Return wsms
    End Function

    ''' <summary>
    ''' Narrows the current selection to elements that have a bounding box in the active view, and
    ''' optionally to those of category cat. When cat is left at its default, which is the enum's
    ''' zero value, the category test is skipped.
    ''' </summary>
    Public Function GetSelectionFromActiveView(ByVal uidoc As Autodesk.Revit.UI.UIDocument, Optional ByVal cat As Autodesk.Revit.DB.BuiltInCategory = Nothing) As List(Of Autodesk.Revit.DB.Element)
        GetSelectionFromActiveView = New List(Of Autodesk.Revit.DB.Element)
        Dim doc As Autodesk.Revit.DB.Document = uidoc.Document
        For Each sai As Autodesk.Revit.DB.ElementId In uidoc.Selection.GetElementIds
            Dim selElem As Autodesk.Revit.DB.Element = doc.GetElement(sai)
            ' A Nothing bounding box for the active view is taken to mean the element is not
            ' displayed there, so it is left out.
            If selElem.BoundingBox(doc.ActiveView) Is Nothing Then

                'Check if the selected elem can be displayed in the view
                Continue For
            Else

                'If cat is given return the element if it matches the built in category
                If cat = Nothing Then
                    GetSelectionFromActiveView.Add(selElem)
                Else
                    If selElem.Category.Id.IntegerValue = cat Then
                        GetSelectionFromActiveView.Add(selElem)
                    End If
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Delegates to the external getHouseCodeFromProject. doc has no declared type, so it is passed
    ''' on as Object and bound late.
    ''' </summary>
    Public Function GetXrayHouseCode(ByVal doc) As String
        Return CGVisions.Revit.XRAY.API.Utils.getHouseCodeFromProject(doc)
    End Function

    ''' <summary>
    ''' Delegates to the external getHouseNameFromProject, passing doc on as Object.
    ''' </summary>
    Public Function GetXrayHouseName(ByVal doc) As String
        Return CGVisions.Revit.XRAY.API.Utils.getHouseNameFromProject(doc)
    End Function

    ''' <summary>
    ''' Counts option-rule problems across object, property, text, transform, scope box, global
    ''' parameter, exterior opening auto-dimension and workset options. A condition counts as faulty
    ''' when OptRule.ValidRule, checked against the lot spec XML, returns a RulePart rather than
    ''' Nothing. Property conditions also count when their parameter id is missing, when the
    ''' parameter is no longer on the element, or when an ElementId parameter has no element stored.
    ''' </summary>
    Public Function GetOptionRuleErrorCount(ByVal doc As Autodesk.Revit.DB.Document, ByVal _lspecfile As String) As Integer

        'Start a x document of the XML
        Dim xdoc As XDocument = Common.LotSpecXml.GetXdoc(_lspecfile)

        'Error count
        Dim totalcount As Integer = 0

        'Get Object Options
        Dim objOpts As New List(Of Models.ObjectOpt)
        Dim validRule As Common.Models.RulePart
        For Each obo As Models.ObjectOpt In OptionTools.GetObjectOptions(doc, Nothing)
            Dim o As New Common.Models.OptRule(xdoc, obo.Rule)
            ' Each object option adds at most one. Options with several conditions add one per
            ' faulty condition.
            validRule = o.ValidRule(xdoc)
            If validRule Is Nothing = False Then totalcount += 1
        Next

        'Get Property Options
        Dim propOpts As New List(Of Models.PropertyOpt)
        For Each prop As Models.PropertyOpt In OptionTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, Nothing)
            For Each pp As Models.PropertyOptCond In prop.Conditions
                Dim o As New Common.Models.OptRule(xdoc, pp.Rule)
                validRule = o.ValidRule(xdoc)

                ' The OrElse order matters. A condition with a faulty rule or with no ParameterId
                ' is counted once, and its parameter is never looked up. Example: three
                ' conditions, one with a faulty rule, one whose parameter is gone from the element
                ' and one sound, add 2.
                If validRule Is Nothing = False OrElse pp.ParameterId Is Nothing Then
                    totalcount += 1
                Else

                    'Check if parameter is valid
                    Dim _param = GetParameterById(prop.Elem, pp.ParameterId.IntegerValue)
                    If _param Is Nothing Then
                        totalcount += 1
                    Else

                        'Check if ElementId parameter exists in current project
                        If _param.StorageType = Autodesk.Revit.DB.StorageType.ElementId Then
                            ' Only ElementId parameters get this check. Other storage types pass
                            ' as soon as the parameter is found on the element.
                            If pp.ElementId Is Nothing OrElse pp.ElementId = Autodesk.Revit.DB.ElementId.InvalidElementId Then totalcount += 1
                        End If
                    End If
                End If
            Next
        Next

        'Get Text Options
        Dim textOpts As New List(Of Models.TextOpt)
        For Each not_ As Models.TextOpt In OptionTools.GetTextOptions(doc, Nothing)
            For Each nn As Models.TextOptCond In not_.Conditions
                Dim o As New Common.Models.OptRule(xdoc, nn.Rule)
                validRule = o.ValidRule(xdoc)
                If validRule Is Nothing = False Then totalcount += 1
            Next
        Next

        'Get Transform Options
        Dim transOpts As New List(Of Models.TransformOpt)
        For Each tr As Models.TransformOpt In OptionTools.GetTransformOptions(doc, Nothing)
            For Each tc As Models.TransformOptCond In tr.Conditions
                Dim o As New Common.Models.OptRule(xdoc, tc.Rule)
                validRule = o.ValidRule(xdoc)
                If validRule Is Nothing = False Then totalcount += 1
            Next
        Next

        'Get Scope Box Options
        For Each scb As Models.ScopeBoxOpt In OptionTools.GetScopeBoxOptions(doc, Nothing, Nothing, False, False)
            For Each s As Models.ScopeBoxOptCond In scb.Conditions
                Dim o As New Common.Models.OptRule(xdoc, s.Rule)
                validRule = o.ValidRule(xdoc)
                If validRule Is Nothing = False Then totalcount += 1
            Next
        Next

        'Get Global parameter Options
        For Each gpo As Models.GlobalParameterOpt In OptionTools.GetGlobalParameterOptions(doc)
            For Each gpc As Models.GlobalParameterOptCond In gpo.Conditions
                Dim o As New Common.Models.OptRule(xdoc, gpc.Rule)
                validRule = o.ValidRule(xdoc)
                If validRule Is Nothing = False Then totalcount += 1
            Next
        Next

        'Get External Autodim Options
        Dim autoDimOpts As New List(Of Models.ExtOpeningAutoDim)
        For Each ed As Models.ExtOpeningAutoDim In AutoDimTools.GetExtOpeningAutoDims(doc, Nothing)
            For Each ec As Models.ExtOpeningAutoDimCond In ed.Conditions
                Dim o As New Common.Models.OptRule(xdoc, ec.Rule)
                validRule = o.ValidRule(xdoc)
                If validRule Is Nothing = False Then totalcount += 1
            Next
        Next

        'Get Workset Options
        Dim workSetOpts As New List(Of Models.WorksetModel)
        ' Only worksets that carry a non-empty rule are checked.
        Dim worksets = GetWorksets(doc).Where(Function(wsm) String.IsNullOrEmpty(wsm.Rule) = False)
        For Each ws As Models.WorksetModel In worksets

            'Get the workset elements
            Dim filColl As New Autodesk.Revit.DB.FilteredElementCollector(doc)
            Dim filter As Autodesk.Revit.DB.ElementWorksetFilter = New Autodesk.Revit.DB.ElementWorksetFilter(DirectCast(ws.Workset, Autodesk.Revit.DB.WorksetPreview).Id, False)
            Dim existelements = filColl.WherePasses(filter).ToElements
            Dim successSet As Boolean = False
            Dim o As New Common.Models.OptRule(xdoc, ws.Rule)
            Dim validRule2 = o.ValidRule(xdoc)

            If validRule2 Is Nothing = False Then totalcount += 1

        Next

        'Return total error count
        Return totalcount
    End Function

    ''' <summary>
    ''' Shows a find-and-replace dialog. When it is confirmed, the routine rewrites matching rules
    ''' in every option kind, in the project and per-view exterior auto-dimension settings, in
    ''' workset options and in the solve routines, then writes a text report next to the model.
    ''' Document edits run inside one TransactionGroup that is assimilated at the end, so they form
    ''' a single undo step. Solve routines are edited through xdoc after the group has closed.
    ''' </summary>
    Public Sub FindReplaceOptionRules(ByVal uiapp As Autodesk.Revit.UI.UIApplication, Optional ByVal _find As String = "", Optional ByVal _replace As String = "")
        Dim doc As Autodesk.Revit.DB.Document = uiapp.ActiveUIDocument.Document
        ' xdoc is the string that GetLotSpecXML returns for doc. It is handed to OptRule to
        ' rebuild each rule, and to SettingTools for view groups and solve routines.
        Dim xdoc As String = LotSpecDefaults.GetLotSpecXML(doc)

        'Open FindReplace window
        Dim fnr As New Common.Views.FindAndReplace
        If String.IsNullOrEmpty(_find) = False Then fnr.FindWhat = _find
        If String.IsNullOrEmpty(_replace) = False Then fnr.ReplaceWith = _replace

        'Open Find and Replace dialog
        Dim helper = New System.Windows.Interop.WindowInteropHelper(fnr)
        ' Making Revit's main window the owner of the WPF dialog keeps the dialog in front of
        ' Revit while it is open.
        helper.Owner = uiapp.MainWindowHandle
        Dim result = fnr.ShowDialog

        ' ShowDialog returns a nullable Boolean. Only an explicit True proceeds; cancelling or
        ' closing the dialog leaves the model untouched and writes no report.
        If result = True Then

            'Add spaces to find and replace
            fnr.FindWhat = " " & fnr.FindWhat & " "
            ' Padding both sides with spaces, together with padding each rule the same way below,
            ' means only whole space-separated tokens match. Example: find lot1, replace lot2,
            ' rule "lot1 and lot10". The padded rule " lot1 and lot10 " becomes " lot2 and lot10
            ' ", which is trimmed to "lot2 and lot10", and lot10 is untouched.
            fnr.ReplaceWith = " " & fnr.ReplaceWith & " "

            Dim _frList As New List(Of String)

            Using frg = New Autodesk.Revit.DB.TransactionGroup(doc, "Find and Replace Option Rule")
                ' Every document change from here to Assimilate belongs to this group. The
                ' batch-property branch starts its own Transaction inside it, because a group
                ' holds transactions rather than being one.
                frg.Start()

                'Object Options
                _frList.Add("Object Options:")
                For Each obo As Models.ObjectOpt In OptionTools.GetObjectOptions(doc, Nothing)
                    Dim findRule = obo.Rule
                    ' The rule is lowercased before replacing, so matching ignores case. The
                    ' rewritten text stays lowercase until OptRule.GetRuleString rebuilds it.
                    ' Every option kind below repeats this same pattern.
                    Dim _updateRule As String = (" " & obo.Rule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                    _updateRule = _updateRule.Trim

                    'Check if rule is updated
                    If obo.Rule.ToLower <> _updateRule.ToLower Then
                        obo.Rule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                        ' Each report line gives the element id, the old rule and the rebuilt new
                        ' rule.
                        _frList.Add(obo.Elem.Id.ToString & " : Old = " & findRule & "    New = " & obo.Rule)
                        Dim ruleCheck As String = ""
                        ' ruleCheck starts empty. Any text the save leaves in it is added to the
                        ' report below the change line.
                        OptionTools.SaveObjectOption(doc, obo, ruleCheck)
                        If String.IsNullOrEmpty(ruleCheck) = False Then
                            _frList.Add(ruleCheck)
                            _frList.Add("")
                        End If
                    End If
                Next

                'Property Options
                _frList.Add("")
                _frList.Add("Property Options:")
                For Each prop As Models.PropertyOpt In OptionTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, Nothing)
                    ' updateRuleExists collects changes across the conditions, so each property
                    ' option is saved once, after all its conditions are rewritten, and only if at
                    ' least one of them changed.
                    Dim updateRuleExists As Boolean = False
                    For Each pp As Models.PropertyOptCond In prop.Conditions
                        Dim findRule = pp.Rule
                        Dim _updateRule As String = (" " & pp.Rule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                        _updateRule = _updateRule.Trim

                        'Check if rule is updated
                        If pp.Rule.ToLower <> _updateRule.ToLower Then
                            updateRuleExists = True
                            pp.Rule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                            _frList.Add(prop.Elem.Id.ToString & " : Old = " & findRule & "    New = " & pp.Rule)
                        End If
                    Next
                    If updateRuleExists = True Then
                        Dim ruleCheck As String = ""
                        OptionTools.SavePropertyOption(doc, prop, ruleCheck)
                        If String.IsNullOrEmpty(ruleCheck) = False Then
                            _frList.Add(ruleCheck)
                            _frList.Add("")
                        End If
                    End If
                Next

                'Batch Property Options
                _frList.Add("")
                _frList.Add("Batch Property Options:")
                For Each prop As Models.BatchPropertyOpt In OptionTools.GetBatchPropertyOptions(doc)

                    'Clear element off of the optset object tables
                    prop.PropertyOpt.PrepareForEdit(doc)
                    For Each flt As Models.BatchPropertyOptFilter In prop.Filters
                        flt.PrepareForEdit(doc)
                    Next

                    Dim updateRuleExists As Boolean = False
                    For Each pp As Models.PropertyOptCond In prop.PropertyOpt.Conditions

                        Dim findRule = pp.Rule
                        Dim _updateRule As String = (" " & pp.Rule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                        _updateRule = _updateRule.Trim

                        'Check if rule is updated
                        If pp.Rule.ToLower <> _updateRule.ToLower Then
                            updateRuleExists = True
                            pp.Rule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                            _frList.Add(prop.PropertyOpt.Elem.Id.ToString & " : Old = " & findRule & "    New = " & pp.Rule)
                        End If
                    Next

                    If updateRuleExists = True Then
                        Try
                            Using t As New Autodesk.Revit.DB.Transaction(doc, "Edit Property Option")
                                t.Start()
                                ' A batch option is rewritten by deleting it and adding it back
                                ' with the new conditions, within one transaction. If either step
                                ' throws, disposing the uncommitted transaction rolls it back, the
                                ' old option stays, and the message is written to the report.
                                OptionTools.DeleteBatchPropertyOption(doc, prop, False)
                                OptionTools.AddBatchPropertyOption(doc, prop)
                                t.Commit()
                            End Using
                        Catch ex As Exception
                            _frList.Add("**ERROR**: " & ex.Message)
                            _frList.Add("")
                        End Try
                    End If
                Next

                'Text Options
                _frList.Add("")
                _frList.Add("Text Options:")
                For Each not_ As Models.TextOpt In OptionTools.GetTextOptions(doc, Nothing)
                    Dim updateRuleExists As Boolean = False
                    For Each nn As Models.TextOptCond In not_.Conditions
                        Dim findRule = nn.Rule
                        Dim _updateRule As String = (" " & nn.Rule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                        _updateRule = _updateRule.Trim

                        'Check if rule is updated
                        If nn.Rule.ToLower <> _updateRule.ToLower Then
                            updateRuleExists = True
                            nn.Rule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                            _frList.Add(not_.Elem.Id.ToString & " : Old = " & findRule & "    New = " & nn.Rule)
                        End If
                    Next
                    If updateRuleExists = True Then
                        Dim ruleCheck As String = ""
                        OptionTools.SaveTextOption(doc, not_, ruleCheck)
                        If String.IsNullOrEmpty(ruleCheck) = False Then
                            _frList.Add(ruleCheck)
                            _frList.Add("")
                        End If
                    End If

                Next

                'Transform Options
                _frList.Add("")
                _frList.Add("Transform Options:")
                For Each tr As Models.TransformOpt In OptionTools.GetTransformOptions(doc, Nothing)
                    Dim updateRuleExists As Boolean = False
                    For Each tc As Models.TransformOptCond In tr.Conditions
                        Dim findRule = tc.Rule
                        Dim _updateRule As String = (" " & tc.Rule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                        _updateRule = _updateRule.Trim

                        'Check if rule is updated
                        If tc.Rule.ToLower <> _updateRule.ToLower Then
                            updateRuleExists = True
                            tc.Rule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                            _frList.Add(tr.Elem.Id.ToString & " : Old = " & findRule & "    New = " & tc.Rule)
                        End If
                    Next
                    If updateRuleExists = True Then
                        Dim ruleCheck As String = ""
                        OptionTools.SaveTransformOption(doc, tr, ruleCheck)
                        If String.IsNullOrEmpty(ruleCheck) = False Then
                            _frList.Add(ruleCheck)
                            _frList.Add("")
                        End If
                    End If
                Next

                'Scope Box Options
                _frList.Add("")
                _frList.Add("Scope Box Options:")
                For Each scb As Models.ScopeBoxOpt In OptionTools.GetScopeBoxOptions(doc, Nothing, Nothing, False, False)
                    Dim scopeBox = scb.ScopeBox
                    Dim updateRuleExists As Boolean = False
                    For Each s As Models.ScopeBoxOptCond In scb.Conditions
                        Dim findRule = s.Rule
                        Dim _updateRule As String = (" " & s.Rule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                        _updateRule = _updateRule.Trim

                        'Check if rule is updated
                        If s.Rule.ToLower <> _updateRule.ToLower Then
                            updateRuleExists = True
                            s.Rule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                            _frList.Add(scb.ScopeBox.Id.ToString & " : Old = " & findRule & "    New = " & s.Rule)
                        End If
                    Next
                    If updateRuleExists = True Then
                        Dim ruleCheck As String = ""
                        OptionTools.SaveScopeBoxOption(doc, scb, ruleCheck)
                        If String.IsNullOrEmpty(ruleCheck) = False Then
                            _frList.Add(ruleCheck)
                            _frList.Add("")
                        End If
                    End If
                Next

                'Global Parameter Options
                _frList.Add("")
                _frList.Add("Global Parameter Options:")
                For Each gpo As Models.GlobalParameterOpt In OptionTools.GetGlobalParameterOptions(doc)
                    Dim updateRuleExists As Boolean = False
                    For Each gpc As Models.GlobalParameterOptCond In gpo.Conditions
                        Dim findRule = gpc.Rule
                        Dim _updateRule As String = (" " & gpc.Rule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                        _updateRule = _updateRule.Trim

                        'Check if rule is updated
                        If gpc.Rule.ToLower <> _updateRule.ToLower Then
                            updateRuleExists = True
                            gpc.Rule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                            _frList.Add(gpo.Elem.Id.ToString & " : Old = " & findRule & "    New = " & gpc.Rule)
                        End If
                    Next
                    If updateRuleExists = True Then
                        Try
                            ' Global parameter options are saved without a ruleCheck. An exception
                            ' is reported in the list instead of stopping the run.
                            OptionTools.SaveGlobalParameterOption(doc, gpo)
                        Catch ex As Exception
                            _frList.Add("**ERROR**: " & ex.Message)
                            _frList.Add("")
                        End Try
                    End If
                Next

                'Exterior Auto Dimensions settings
                _frList.Add("")
                _frList.Add("Exterior Auto Dimension Settings:")

                'Project set master settings
                Dim sasMaster As Models.AutoDimSpacing = SettingTools.GetProjectAutoDimSpacing(doc)
                Dim settingChange As Boolean = False
                If sasMaster.HideFrontOverall = True Then
                    If String.IsNullOrEmpty(sasMaster.HideFrontOverallRule) = False Then
                        Dim findRule = sasMaster.HideFrontOverallRule
                        Dim _updateRule As String = (" " & sasMaster.HideFrontOverallRule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                        _updateRule = _updateRule.Trim

                        'Check if rule is updated
                        If sasMaster.HideFrontOverallRule.ToLower <> _updateRule.ToLower Then
                            settingChange = True
                            sasMaster.HideFrontOverallRule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                            _frList.Add("Project: Hide Front Overall : Old = " & findRule & "    New = " & sasMaster.HideFrontOverallRule)
                        End If
                    End If
                End If
                If sasMaster.HideBackOverall = True Then
                    If String.IsNullOrEmpty(sasMaster.HideBackOverallRule) = False Then
                        Dim findRule = sasMaster.HideBackOverallRule
                        Dim _updateRule As String = (" " & sasMaster.HideBackOverallRule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                        _updateRule = _updateRule.Trim

                        'Check if rule is updated
                        If sasMaster.HideBackOverallRule.ToLower <> _updateRule.ToLower Then
                            settingChange = True
                            sasMaster.HideBackOverallRule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                            _frList.Add("Project: Hide Back Overall : Old = " & findRule & "    New = " & sasMaster.HideBackOverallRule)
                        End If
                    End If
                End If
                If sasMaster.HideLeftOverall = True Then
                    If String.IsNullOrEmpty(sasMaster.HideLeftOverallRule) = False Then
                        Dim findRule = sasMaster.HideLeftOverallRule
                        Dim _updateRule As String = (" " & sasMaster.HideLeftOverallRule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                        _updateRule = _updateRule.Trim

                        'Check if rule is updated
                        If sasMaster.HideLeftOverallRule.ToLower <> _updateRule.ToLower Then
                            settingChange = True
                            sasMaster.HideLeftOverallRule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                            _frList.Add("Project: Hide Left Overall : Old = " & findRule & "    New = " & sasMaster.HideLeftOverallRule)
                        End If
                    End If
                End If
                If sasMaster.HideRightOverall = True Then
                    If String.IsNullOrEmpty(sasMaster.HideRightOverallRule) = False Then
                        Dim findRule = sasMaster.HideRightOverallRule
                        Dim _updateRule As String = (" " & sasMaster.HideRightOverallRule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                        _updateRule = _updateRule.Trim

                        'Check if rule is updated
                        If sasMaster.HideRightOverallRule.ToLower <> _updateRule.ToLower Then
                            settingChange = True
                            sasMaster.HideRightOverallRule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                            _frList.Add("Project: Hide Right Overall : Old = " & findRule & "    New = " & sasMaster.HideRightOverallRule)
                        End If
                    End If
                End If
                If settingChange = True Then
                    SettingTools.SaveProjectAutoDimSpacing(doc, sasMaster)
                End If

                'View specific settings
                settingChange = False
                ' settingChange was reset just above, so the per-view save depends only on view
                ' changes. Only checked views are examined, and all view groups are saved together
                ' once.
                Dim vgList = SettingTools.GetExtAutoDimViewGroups(xdoc, doc)
                For Each vg As Models.ViewGroup In vgList
                    For Each v As Models.ViewModel In vg.Views
                        If v.IsChecked = True Then

                            'Hide Front Overall
                            If v.AutoDimSpacing.HideFrontOverall = True Then
                                If String.IsNullOrEmpty(v.AutoDimSpacing.HideFrontOverallRule) = False Then
                                    Dim findRule = v.AutoDimSpacing.HideFrontOverallRule
                                    Dim _updateRule As String = (" " & v.AutoDimSpacing.HideFrontOverallRule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                                    _updateRule = _updateRule.Trim

                                    'Check if rule is updated
                                    If v.AutoDimSpacing.HideFrontOverallRule.ToLower <> _updateRule.ToLower Then
                                        settingChange = True
                                        v.AutoDimSpacing.HideFrontOverallRule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                                        _frList.Add(v.View.Name & ": Hide Front Overall : Old = " & findRule & "    New = " & v.AutoDimSpacing.HideFrontOverallRule)
                                    End If
                                End If
                            End If

                            'Hide Back Overall
                            If v.AutoDimSpacing.HideBackOverall = True Then
                                If String.IsNullOrEmpty(v.AutoDimSpacing.HideBackOverallRule) = False Then
                                    Dim findRule = v.AutoDimSpacing.HideBackOverallRule
                                    Dim _updateRule As String = (" " & v.AutoDimSpacing.HideBackOverallRule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                                    _updateRule = _updateRule.Trim

                                    'Check if rule is updated
                                    If v.AutoDimSpacing.HideBackOverallRule.ToLower <> _updateRule.ToLower Then
                                        settingChange = True
                                        v.AutoDimSpacing.HideBackOverallRule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                                        _frList.Add(v.View.Name & ": Hide Back Overall : Old = " & findRule & "    New = " & v.AutoDimSpacing.HideBackOverallRule)
                                    End If
                                End If
                            End If

                            'Hide Left Overall
                            If v.AutoDimSpacing.HideLeftOverall = True Then
                                If String.IsNullOrEmpty(v.AutoDimSpacing.HideLeftOverallRule) = False Then
                                    Dim findRule = v.AutoDimSpacing.HideLeftOverallRule
                                    Dim _updateRule As String = (" " & v.AutoDimSpacing.HideLeftOverallRule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                                    _updateRule = _updateRule.Trim

                                    'Check if rule is updated
                                    If v.AutoDimSpacing.HideLeftOverallRule.ToLower <> _updateRule.ToLower Then
                                        settingChange = True
                                        v.AutoDimSpacing.HideLeftOverallRule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                                        _frList.Add(v.View.Name & ": Hide Left Overall : Old = " & findRule & "    New = " & v.AutoDimSpacing.HideLeftOverallRule)
                                    End If
                                End If
                            End If

                            'Hide Right Overall
                            If v.AutoDimSpacing.HideRightOverall = True Then
                                If String.IsNullOrEmpty(v.AutoDimSpacing.HideRightOverallRule) = False Then
                                    Dim findRule = v.AutoDimSpacing.HideRightOverallRule
                                    Dim _updateRule As String = (" " & v.AutoDimSpacing.HideRightOverallRule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                                    _updateRule = _updateRule.Trim

                                    'Check if rule is updated
                                    If v.AutoDimSpacing.HideRightOverallRule.ToLower <> _updateRule.ToLower Then
                                        settingChange = True
                                        v.AutoDimSpacing.HideRightOverallRule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                                        _frList.Add(v.View.Name & ": Hide Right Overall : Old = " & findRule & "    New = " & v.AutoDimSpacing.HideRightOverallRule)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                If settingChange = True Then
                    SettingTools.SaveViewExtAutoDimSettings(doc, vgList)
                End If

                'External Auto Dimensions
                _frList.Add("")
                _frList.Add("Exterior Auto Dimensions:")
                For Each ed As Models.ExtOpeningAutoDim In AutoDimTools.GetExtOpeningAutoDims(doc, Nothing)
                    Dim updateRuleExists As Boolean = False
                    For Each ec As Models.ExtOpeningAutoDimCond In ed.Conditions

                        'Get the current rule
                        Dim findRule = ec.Rule
                        Dim _updateRule As String = (" " & ec.Rule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                        _updateRule = _updateRule.Trim

                        'Check if rule is updated
                        If ec.Rule.ToLower <> _updateRule.ToLower Then
                            updateRuleExists = True
                            ec.Rule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                            _frList.Add(ed.Elem.Id.ToString & " : Old = " & findRule & "    New = " & ec.Rule)
                        End If
                    Next
                    If updateRuleExists = True Then
                        Dim ruleCheck As String = ""
                        OptionTools.SaveExtOpeningAutoDim(doc, ed, ruleCheck)
                        If String.IsNullOrEmpty(ruleCheck) = False Then
                            _frList.Add(ruleCheck)
                            _frList.Add("")
                        End If
                    End If
                Next

                'Workset Options
                _frList.Add("")
                _frList.Add("Workset Options:")
                ' Every workset is scanned, including those whose Rule came from WorksetModel
                ' rather than from stored options. All changes are saved in one call.
                Dim worksets = GetWorksets(doc)
                Dim updateRuleExistsWorkset As Boolean = False
                For Each ws As Models.WorksetModel In worksets

                    'Get the current rule
                    Dim findRule = ws.Rule
                    Dim _updateRule As String = (" " & ws.Rule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                    _updateRule = _updateRule.Trim

                    'Check if rule is updated
                    If ws.Rule.ToLower <> _updateRule.ToLower Then
                        updateRuleExistsWorkset = True
                        ws.Rule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                        _frList.Add(DirectCast(ws.Workset, Autodesk.Revit.DB.WorksetPreview).Name & " : Old = " & findRule & "    New = " & ws.Rule)
                    End If

                Next
                If updateRuleExistsWorkset = True Then
                    Dim ruleCheck As String = ""
                    OptionTools.SaveWorksetOptions(doc, worksets, ruleCheck)
                    If String.IsNullOrEmpty(ruleCheck) = False Then
                        _frList.Add(ruleCheck)
                        _frList.Add("")
                    End If
                End If

                ' Assimilate merges the transactions committed inside the group into one, which
                ' carries the group's name.
                frg.Assimilate()
            End Using

            'Solve Routines
            _frList.Add("")
            _frList.Add("Solve Routines:")
            ' Solve routines are read and edited through xdoc, not through the document, and run
            ' after the group has been assimilated. Each changed routine is written back by its
            ' GUID.
            For Each sr As Models.RevitSolveRoutine In SettingTools.GetSolveRoutines(xdoc)
                Dim updateRuleExists As Boolean = False

                'Get the current rule
                Dim findRule = sr.Rule
                Dim _updateRule As String = (" " & sr.Rule.ToLower & " ").Replace(fnr.FindWhat.ToLower, fnr.ReplaceWith.ToLower)
                _updateRule = _updateRule.Trim

                'Check if rule is updated
                If sr.Rule.ToLower <> _updateRule.ToLower Then
                    updateRuleExists = True
                    sr.Rule = New Common.Models.OptRule(xdoc, _updateRule).GetRuleString
                    _frList.Add(sr.GUID & " : Old = " & findRule & "    New = " & sr.Rule)
                End If

                If updateRuleExists = True Then
                    Dim ruleCheck As String = ""
                    SettingTools.EditSolveRoutine(xdoc, sr, sr.GUID)
                    If String.IsNullOrEmpty(ruleCheck) = False Then
                        _frList.Add(ruleCheck)
                        _frList.Add("")
                    End If
                End If

            Next

            'Return List
            Try

                'Write to external file
                Dim thisFi = New IO.FileInfo(doc.PathName)
                ' The report is placed in the model's folder. Its name is built from the padded
                ' find and replace text plus the current time to the second. If a file of that
                ' name already exists, no report is written, but the prompt still offers to open
                ' that path.
                Dim _replist As String = thisFi.DirectoryName & "\" & "Find and Replace Report (Find " & fnr.FindWhat & ", Replace " & fnr.ReplaceWith & ") " & DateTime.Now.ToString("M-dd-yy HH-mm-ss") & ".txt"
                If Not System.IO.File.Exists(_replist) Then

                    'Add a line of object rules 
                    Using sw As StreamWriter = File.CreateText(_replist)

                        'Add header
                        sw.WriteLine("User = " & Environment.UserName)
                        sw.WriteLine("Date = " & DateTime.Now.ToString("M-dd-yy HH-mm-ss"))
                        sw.WriteLine("Find what = " & fnr.FindWhat)
                        sw.WriteLine("Replace with = " & fnr.ReplaceWith)
                        sw.WriteLine()

                        'Report
                        For Each _frl As String In _frList
                            sw.WriteLine(_frl)
                        Next
                    End Using
                End If

                'Prompt user if they want to see report
                If System.Windows.MessageBox.Show("Find and Replace complete. Would you like to view the report?", "LotSpec", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) = System.Windows.MessageBoxResult.Yes Then Process.Start(_replist)

            Catch ex As Exception
                ' Any failure while writing or opening the report is shown in a message box. The
                ' rule changes already made are kept.
                MsgBox(ex.Message)
            End Try
        End If

    End Sub

End Module
