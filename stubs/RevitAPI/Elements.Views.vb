' Stand-in for the Revit API (RevitAPI.dll): views, view types, sheets, viewports, schedules and levels.
Imports System.Collections.Generic

Namespace Autodesk.Revit.DB

    Public Class View
        Inherits Element

        Friend Const SheetNumberParam As Integer = -1007401
        Friend _viewType As ViewType
        Friend _isTemplate As Boolean
        Friend _scale As Integer = 96
        Friend _levelId As ElementId = ElementId.InvalidElementId
        Friend _cropMin As XYZ = New XYZ(-50, -50, -50)
        Friend _cropMax As XYZ = New XYZ(50, 50, 50)
        Friend _cropActive As Boolean
        Friend _cropVisible As Boolean
        Friend _displayStyle As DisplayStyle = DisplayStyle.Wireframe
        Friend _viewDirection As XYZ = XYZ.BasisZ

        Public Sub New(doc As Document, viewType As ViewType, name As String, Optional isTemplate As Boolean = False)
            MyBase.New(doc, If(viewType = ViewType.DrawingSheet, BuiltInCategory.OST_Sheets,
                               If(viewType = ViewType.Schedule, BuiltInCategory.OST_Schedules, BuiltInCategory.OST_Views)))
            _viewType = viewType
            _isTemplate = isTemplate
            AddParameter(BuiltInParameter.VIEW_NAME, "View Name", StorageType.String, name)
            _name = name
            AddParameter(BuiltInParameter.VIEW_FAMILY, "Family", StorageType.String, FamilyNameOf(viewType)).IsReadOnly = True
            AddParameter(BuiltInParameter.VIEW_DESCRIPTION, "Title on Sheet", StorageType.String, "")
            AddParameter(BuiltInParameter.VIEW_DETAIL_LEVEL, "Detail Level", StorageType.Integer, CInt(ViewDetailLevel.Coarse))
            AddParameter(BuiltInParameter.VIEW_TEMPLATE, "View Template", StorageType.ElementId)
            AddParameter(BuiltInParameter.VIEWER_VOLUME_OF_INTEREST_CROP, "Scope Box", StorageType.ElementId, ElementId.InvalidElementId)
            AddParameter(BuiltInParameter.VIEWPORT_SHEET_NUMBER, "Sheet Number", StorageType.String).IsReadOnly = True
            AddParameter(BuiltInParameter.VIEWPORT_SHEET_NAME, "Sheet Name", StorageType.String).IsReadOnly = True
            AddParameter(BuiltInParameter.VIEW_NUMBER, "View Number", StorageType.String, "")
            AddParameter(BuiltInParameter.VIEW_GROUP, "View Group", StorageType.String, "")
            AddParameter(BuiltInParameter.VIEW_GROUP_NAME, "View Group Name", StorageType.String, "")
            AddParameter(BuiltInParameter.VIEWER_AS_SHEET_VIEW_GROUP_NAME, "Sheet View Group Name", StorageType.String, "")
        End Sub

        Private Shared Function FamilyNameOf(t As ViewType) As String
            Select Case t
                Case ViewType.FloorPlan : Return "Floor Plan"
                Case ViewType.CeilingPlan : Return "Ceiling Plan"
                Case ViewType.EngineeringPlan : Return "Structural Plan"
                Case ViewType.AreaPlan : Return "Area Plan"
                Case ViewType.ThreeD : Return "3D View"
                Case ViewType.DrawingSheet : Return "Sheet"
                Case ViewType.DraftingView : Return "Drafting View"
                Case Else : Return t.ToString()
            End Select
        End Function

        Public Overrides Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If AllViews(_doc).Any(Function(v) v IsNot Me AndAlso v._viewType = _viewType AndAlso v._name = value AndAlso Not TypeOf v Is ViewSheet) AndAlso Not TypeOf Me Is ViewSheet Then
                    Throw New Autodesk.Revit.Exceptions.ArgumentException("The name """ & value & """ is already in use.")
                End If
                _name = value
                Parameter(BuiltInParameter.VIEW_NAME)._value = value
            End Set
        End Property

        Protected Friend Overrides Sub OnParameterSet(p As Parameter)
            If p._id = BuiltInParameter.VIEW_NAME Then _name = CStr(p._value)
        End Sub

        Friend Shared Function AllViews(doc As Document) As IEnumerable(Of View)
            Return doc.AllElements().OfType(Of View)()
        End Function

        Public ReadOnly Property ViewType As ViewType
            Get
                Return _viewType
            End Get
        End Property

        Public ReadOnly Property IsTemplate As Boolean
            Get
                Return _isTemplate
            End Get
        End Property

        Public Property Scale As Integer
            Get
                Return _scale
            End Get
            Set(value As Integer)
                ' This stub stores any integer with no range check, while Revit rejects a scale
                ' outside its allowed range with an exception.
                _scale = value
            End Set
        End Property

        Public ReadOnly Property GenLevel As Level
            Get
                Return TryCast(_doc.GetElement(_levelId), Level)
            End Get
        End Property

        Public Property ViewTemplateId As ElementId
            Get
                Return Parameter(BuiltInParameter.VIEW_TEMPLATE).AsElementId()
            End Get
            Set(value As ElementId)
                Parameter(BuiltInParameter.VIEW_TEMPLATE)._value = If(value Is Nothing OrElse value = ElementId.InvalidElementId, Nothing, value)
            End Set
        End Property

        Public Property CropBox As BoundingBoxXYZ
            Get
                Return New BoundingBoxXYZ With {.Min = _cropMin, .Max = _cropMax}
            End Get
            Set(value As BoundingBoxXYZ)
                _cropMin = value.Min
                _cropMax = value.Max
            End Set
        End Property

        Public Property CropBoxActive As Boolean
            Get
                Return _cropActive
            End Get
            Set(value As Boolean)
                _cropActive = value
            End Set
        End Property

        Public Property CropBoxVisible As Boolean
            Get
                Return _cropVisible
            End Get
            Set(value As Boolean)
                _cropVisible = value
            End Set
        End Property

        Public Property DetailLevel As ViewDetailLevel
            Get
                Return CType(Parameter(BuiltInParameter.VIEW_DETAIL_LEVEL).AsInteger(), ViewDetailLevel)
            End Get
            Set(value As ViewDetailLevel)
                Parameter(BuiltInParameter.VIEW_DETAIL_LEVEL)._value = CInt(value)
            End Set
        End Property

        Public Property DisplayStyle As DisplayStyle
            Get
                Return _displayStyle
            End Get
            Set(value As DisplayStyle)
                _displayStyle = value
            End Set
        End Property

        Public ReadOnly Property ViewDirection As XYZ
            Get
                Return _viewDirection
            End Get
        End Property

        ''' <summary>The crop region on paper (feet at the view's scale).</summary>
        Public ReadOnly Property Outline As BoundingBoxUV
            Get
                Return New BoundingBoxUV(_cropMin.X / _scale, _cropMin.Y / _scale, _cropMax.X / _scale, _cropMax.Y / _scale)
            End Get
        End Property

        Public Function Duplicate(duplicateOption As ViewDuplicateOption) As ElementId
            Dim copy = DirectCast(_doc.CopyElement(Me), View)
            Dim n = 1
            While AllViews(_doc).Any(Function(v) v._viewType = _viewType AndAlso v._name = _name & " Copy " & n)
                n += 1
            End While
            copy.Name = _name & " Copy " & n
            copy.Parameter(BuiltInParameter.VIEWPORT_SHEET_NUMBER)._value = Nothing
            copy.Parameter(BuiltInParameter.VIEWPORT_SHEET_NAME)._value = Nothing
            If duplicateOption = ViewDuplicateOption.WithDetailing Then
                Dim owned = _doc.AllElements().Where(Function(e) e._ownerViewId = Id).Select(Function(e) e.Id).ToList()
                ElementTransformUtils.CopyElements(Me, owned, copy, Nothing, Nothing)
            End If
            Return copy.Id
        End Function

        Public Sub HideElements(ids As ICollection(Of ElementId))
            For Each vid In ids
                Dim e = _doc.GetElement(vid)
                If e IsNot Nothing AndAlso Not e._hidden.Contains(Id.IntegerValue) Then e._hidden.Add(Id.IntegerValue)
            Next
        End Sub

        Public Sub UnhideElements(ids As ICollection(Of ElementId))
            For Each vid In ids
                Dim e = _doc.GetElement(vid)
                If e IsNot Nothing Then e._hidden.Remove(Id.IntegerValue)
            Next
        End Sub

        Protected Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return MyBase.DependsOn(id) OrElse _levelId = id
        End Function
    End Class

    Public Class ViewFamilyType
        Inherits ElementType

        Friend _viewFamily As ViewFamily

        Public Sub New(doc As Document, viewFamily As ViewFamily, name As String)
            MyBase.New(doc)
            _viewFamily = viewFamily
            _name = name
        End Sub

        Public ReadOnly Property ViewFamily As ViewFamily
            Get
                Return _viewFamily
            End Get
        End Property
    End Class

    ''' <summary>The levels and offsets that bound a plan view.</summary>
    Public Class PlanViewRange
        Friend _levels As New List(Of ElementId)
        Friend _offsets As New List(Of Double)

        Public Function GetLevelId(plane As PlanViewPlane) As ElementId
            Return _levels(plane)
        End Function

        Public Sub SetLevelId(plane As PlanViewPlane, levelId As ElementId)
            _levels(plane) = levelId
        End Sub

        Public Function GetOffset(plane As PlanViewPlane) As Double
            Return _offsets(plane)
        End Function

        Public Sub SetOffset(plane As PlanViewPlane, offset As Double)
            _offsets(plane) = offset
        End Sub
    End Class

    Public Class ViewPlan
        Inherits View

        Friend _rangeLevels As New List(Of ElementId)
        Friend _rangeOffsets As New List(Of Double) From {7.5, 4, 0, 0, 0}

        Public Sub New(doc As Document, viewType As ViewType, level As Level, Optional name As String = Nothing)
            MyBase.New(doc, viewType, If(name, UniqueName(doc, viewType, level.Name)))
            _levelId = level.Id
            For i = 0 To 4
                _rangeLevels.Add(level.Id)
            Next
            AddParameter(BuiltInParameter.VIEW_ASSOCIATED_LEVEL, "Associated Level", StorageType.String, level.Name).IsReadOnly = True
            _cropMin = New XYZ(_cropMin.X, _cropMin.Y, level.Elevation)
        End Sub

        Private Shared Function UniqueName(doc As Document, viewType As ViewType, baseName As String) As String
            Dim n = baseName
            Dim i = 0
            While AllViews(doc).Any(Function(v) v._viewType = viewType AndAlso v._name = n)
                i += 1
                n = baseName & "(" & i & ")"
            End While
            Return n
        End Function

        Public Shared Function Create(document As Document, viewFamilyTypeId As ElementId, levelId As ElementId) As ViewPlan
            Dim vft = TryCast(document.GetElement(viewFamilyTypeId), ViewFamilyType)
            Dim level = TryCast(document.GetElement(levelId), Level)
            If vft Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("viewFamilyTypeId is not a view family type.")
            If level Is Nothing Then Throw New Autodesk.Revit.Exceptions.ArgumentException("levelId is not a level.")
            Dim t As ViewType
            Select Case vft.ViewFamily
                Case ViewFamily.FloorPlan : t = ViewType.FloorPlan
                Case ViewFamily.CeilingPlan : t = ViewType.CeilingPlan
                Case ViewFamily.StructuralPlan : t = ViewType.EngineeringPlan
                Case Else : Throw New Autodesk.Revit.Exceptions.ArgumentException("The view family type is not a plan type.")
            End Select
            Dim vp As New ViewPlan(document, t, level)
            vp._typeId = vft.Id
            Return vp
        End Function

        Public Shared Function CreateAreaPlan(document As Document, areaSchemeId As ElementId, levelId As ElementId) As ViewPlan
            Dim level = TryCast(document.GetElement(levelId), Level)
            If level Is Nothing OrElse Not TypeOf document.GetElement(areaSchemeId) Is AreaScheme Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("An area scheme and a level are needed.")
            End If
            Return New ViewPlan(document, ViewType.AreaPlan, level)
        End Function

        Public Function GetViewRange() As PlanViewRange
            Dim r As New PlanViewRange()
            r._levels.AddRange(_rangeLevels)
            r._offsets.AddRange(_rangeOffsets)
            Return r
        End Function

        Public Sub SetViewRange(range As PlanViewRange)
            _rangeLevels = New List(Of ElementId)(range._levels)
            _rangeOffsets = New List(Of Double)(range._offsets)
        End Sub
    End Class

    Public Class ViewSection
        Inherits View

        Public Sub New(doc As Document, viewType As ViewType, name As String)
            MyBase.New(doc, viewType, name)
            _viewDirection = XYZ.BasisY.Negate()
        End Sub
    End Class

    Public Class View3D
        Inherits View

        Public Sub New(doc As Document, name As String)
            MyBase.New(doc, ViewType.ThreeD, name)
            _viewDirection = New XYZ(-1, 1, -1).Normalize()
        End Sub
    End Class

    Public Class ViewDrafting
        Inherits View

        Public Sub New(doc As Document, name As String)
            MyBase.New(doc, ViewType.DraftingView, name)
        End Sub
    End Class

    Public Class ScheduleDefinition
        Private ReadOnly _schedule As ViewSchedule

        Friend Sub New(schedule As ViewSchedule)
            _schedule = schedule
        End Sub

        Public Property IncludeLinkedFiles As Boolean
            Get
                Return _schedule._includeLinks
            End Get
            Set(value As Boolean)
                _schedule._includeLinks = value
            End Set
        End Property
    End Class

    Public Class ViewSchedule
        Inherits View

        Friend _includeLinks As Boolean

        Public Sub New(doc As Document, name As String)
            MyBase.New(doc, ViewType.Schedule, name)
        End Sub

        Public ReadOnly Property Definition As ScheduleDefinition
            Get
                Return New ScheduleDefinition(Me)
            End Get
        End Property
    End Class

    Public Class ViewSheet
        Inherits View

        Friend _titleBlockTypeId As ElementId = ElementId.InvalidElementId

        Public Sub New(doc As Document, sheetNumber As String, name As String)
            MyBase.New(doc, ViewType.DrawingSheet, name)
            AddParameter(SheetNumberParam, "Sheet Number", StorageType.String, sheetNumber)
        End Sub

        Public Shared Function Create(document As Document, titleBlockTypeId As ElementId) As ViewSheet
            Dim i = 101
            While Sheets(document).Any(Function(s) s.SheetNumber = "A" & i)
                i += 1
            End While
            ' This stub stores titleBlockTypeId without checking that it names a title block type,
            ' whereas Revit's ViewSheet.Create throws for an id that is neither a title block type
            ' nor the invalid id.
            Return New ViewSheet(document, "A" & i, "Unnamed") With {._titleBlockTypeId = titleBlockTypeId}
        End Function

        Friend Shared Function Sheets(doc As Document) As IEnumerable(Of ViewSheet)
            Return doc.AllElements().OfType(Of ViewSheet)()
        End Function

        Public Property SheetNumber As String
            Get
                Return Parameter(CType(SheetNumberParam, BuiltInParameter)).AsString()
            End Get
            Set(value As String)
                If Sheets(_doc).Any(Function(s) s IsNot Me AndAlso s.SheetNumber = value) Then
                    Throw New Autodesk.Revit.Exceptions.ArgumentException("Sheet number """ & value & """ is already in use.")
                End If
                Parameter(CType(SheetNumberParam, BuiltInParameter))._value = value
                UpdatePlacedViews()
            End Set
        End Property

        Protected Friend Overrides Sub OnParameterSet(p As Parameter)
            MyBase.OnParameterSet(p)
            UpdatePlacedViews()
        End Sub

        ''' <summary>Views on this sheet show its number and name in their sheet parameters.</summary>
        Friend Sub UpdatePlacedViews()
            If _doc Is Nothing Then Return
            For Each vid In GetAllPlacedViews()
                Dim v = TryCast(_doc.GetElement(vid), View)
                If v Is Nothing Then Continue For
                v.Parameter(BuiltInParameter.VIEWPORT_SHEET_NUMBER)._value = SheetNumber
                v.Parameter(BuiltInParameter.VIEWPORT_SHEET_NAME)._value = _name
            Next
        End Sub

        Public Function GetAllPlacedViews() As ISet(Of ElementId)
            Dim ids As New HashSet(Of ElementId)
            For Each vp In _doc.AllElements().OfType(Of Viewport)().Where(Function(x) x._sheetId = Id)
                ids.Add(vp._viewId)
            Next
            Return ids
        End Function
    End Class

    Public Class Viewport
        Inherits Element

        Friend _sheetId As ElementId
        Friend _viewId As ElementId
        Friend _center As XYZ

        Friend Sub New(doc As Document, sheetId As ElementId, viewId As ElementId, center As XYZ)
            MyBase.New(doc, BuiltInCategory.OST_Viewports)
            _sheetId = sheetId
            _viewId = viewId
            _center = center
            _ownerViewId = sheetId
        End Sub

        Public Shared Function Create(document As Document, viewSheetId As ElementId, viewId As ElementId, point As XYZ) As Viewport
            Dim sheet = TryCast(document.GetElement(viewSheetId), ViewSheet)
            Dim view = TryCast(document.GetElement(viewId), View)
            If sheet Is Nothing OrElse view Is Nothing OrElse TypeOf view Is ViewSheet OrElse view.IsTemplate Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The view cannot be placed on the sheet.")
            End If
            If view.ViewType <> ViewType.Legend AndAlso document.AllElements().OfType(Of Viewport)().Any(Function(v) v._viewId = viewId) Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("The view is already placed on a sheet.")
            End If
            Dim vp As New Viewport(document, viewSheetId, viewId, point)
            sheet.UpdatePlacedViews()
            Return vp
        End Function

        Public ReadOnly Property ViewId As ElementId
            Get
                Return _viewId
            End Get
        End Property

        Public ReadOnly Property SheetId As ElementId
            Get
                Return _sheetId
            End Get
        End Property

        Public Function GetBoxCenter() As XYZ
            Return _center
        End Function

        Public Sub SetBoxCenter(point As XYZ)
            _center = point
        End Sub

        Protected Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return MyBase.DependsOn(id) OrElse _viewId = id
        End Function
    End Class

    Public Class ScheduleSheetInstance
        Inherits Element

        Friend _scheduleId As ElementId
        Friend _point As XYZ

        Public Shared Function Create(document As Document, viewSheetId As ElementId, scheduleId As ElementId, origin As XYZ) As ScheduleSheetInstance
            If Not TypeOf document.GetElement(viewSheetId) Is ViewSheet OrElse Not TypeOf document.GetElement(scheduleId) Is ViewSchedule Then
                Throw New Autodesk.Revit.Exceptions.ArgumentException("A sheet and a schedule are needed.")
            End If
            Return New ScheduleSheetInstance(document) With {._scheduleId = scheduleId, ._point = origin, ._ownerViewId = viewSheetId}
        End Function

        Private Sub New(doc As Document)
            MyBase.New(doc, BuiltInCategory.OST_ScheduleGraphics)
        End Sub

        Public ReadOnly Property ScheduleId As ElementId
            Get
                Return _scheduleId
            End Get
        End Property

        Public ReadOnly Property Point As XYZ
            Get
                Return _point
            End Get
        End Property

        Protected Friend Overrides Function DependsOn(id As ElementId) As Boolean
            Return MyBase.DependsOn(id) OrElse _scheduleId = id
        End Function
    End Class

    ''' <summary>A set of views (for export and printing).</summary>
    Public Class ViewSet
        Implements IEnumerable(Of View)

        Friend ReadOnly _views As New List(Of View)

        Public Function Insert(view As View) As Boolean
            If _views.Contains(view) Then Return False
            _views.Add(view)
            Return True
        End Function

        Public Function Contains(view As View) As Boolean
            Return _views.Contains(view)
        End Function

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return _views.Count = 0
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return _views.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of View) Implements IEnumerable(Of View).GetEnumerator
            Return _views.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return _views.GetEnumerator()
        End Function
    End Class

    ''' <summary>A saved print/export set: the ids of its views.</summary>
    Public Class ViewSheetSet
        Inherits Element

        Friend _viewIds As New List(Of ElementId)

        Public Sub New(doc As Document, name As String, views As IEnumerable(Of View))
            MyBase.New(doc)
            _name = name
            _viewIds.AddRange(views.Select(Function(v) v.Id))
        End Sub

        Public ReadOnly Property Views As ViewSet
            Get
                Dim s As New ViewSet()
                For Each vid In _viewIds
                    Dim v = TryCast(_doc.GetElement(vid), View)
                    If v IsNot Nothing Then s.Insert(v)
                Next
                Return s
            End Get
        End Property
    End Class

    Public Class Level
        Inherits Element

        Friend Const NameParam As Integer = -1008000
        Friend _elevation As Double

        Public Sub New(doc As Document, name As String, elevation As Double)
            MyBase.New(doc, BuiltInCategory.OST_Levels)
            _elevation = elevation
            AddParameter(NameParam, "Name", StorageType.String, name)
            _name = name
        End Sub

        Public Property Elevation As Double
            Get
                Return _elevation
            End Get
            Set(value As Double)
                _elevation = value
            End Set
        End Property

        Public Overrides Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If _doc.AllElements().OfType(Of Level)().Any(Function(l) l IsNot Me AndAlso l._name = value) Then
                    Throw New Autodesk.Revit.Exceptions.ArgumentException("The name """ & value & """ is already in use.")
                End If
                Parameter(CType(NameParam, BuiltInParameter))._value = value
                OnParameterSet(Parameter(CType(NameParam, BuiltInParameter)))
            End Set
        End Property

        ''' <summary>Plans of this level show its name as their associated level.</summary>
        Protected Friend Overrides Sub OnParameterSet(p As Parameter)
            If p._id <> NameParam Then Return
            _name = CStr(p._value)
            For Each v In _doc.AllElements().OfType(Of ViewPlan)().Where(Function(x) x._levelId = Id)
                v.Parameter(BuiltInParameter.VIEW_ASSOCIATED_LEVEL)._value = _name
            Next
        End Sub
    End Class

    Public Class AreaScheme
        Inherits Element

        Public Sub New(doc As Document, name As String)
            MyBase.New(doc)
            _name = name
        End Sub
    End Class

End Namespace
