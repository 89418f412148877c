' Holds one batch option tied to a Revit category and works out which elements in a document it
' applies to. GetAffectedElements rebuilds three element lists. Elements of CategoryId that pass
' the filters go to AffectedElems. Elements whose extensible-storage entities list this option's
' Id go to ExcludedElems or IncludedElems. Filters combine as an OR of ANDs: an element qualifies
' when every condition of at least one filter holds. PrepareForEdit passes the document down to
' PropertyOpt and then to each filter, and all state sits in WPF dependency properties so views
' can bind to it.
Imports CGVisions.Revit.XRAY
Imports System.Collections.ObjectModel
Imports System.Windows

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage

Namespace Models
Public Class BatchPropertyOpt
    Inherits DependencyObject

    Public Shared HasErrorsProperty = DependencyProperty.Register("HasErrors", GetType(Boolean), GetType(BatchPropertyOpt))
    Public Property HasErrors As Boolean
        Get
            Return GetValue(HasErrorsProperty)
        End Get
        Set(value As Boolean)
            SetValue(HasErrorsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Identifies this option inside the GUIDS lists of the exclude and include storage entities;
    ''' GetAffectedElements matches elements by comparing each stored entry to it. The constructor
    ''' gives every instance a fresh value.
    ''' </summary>
    Public Shared ReadOnly IdProperty As DependencyProperty =
        DependencyProperty.Register("Id", GetType(Guid), GetType(BatchPropertyOpt))
    Public Property Id As Guid
        Get
            Return CType(Me.GetValue(IdProperty), Guid)
        End Get
        Set(ByVal value As Guid)
            Me.SetValue(IdProperty, value)
        End Set
    End Property

    Public Shared ReadOnly NameProperty As DependencyProperty =
        DependencyProperty.Register("Name", GetType(String), GetType(BatchPropertyOpt))
    Public Property Name As String
        Get
            Return CType(Me.GetValue(NameProperty), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(NameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Category whose non-type elements GetAffectedElements tests for AffectedElems. It stays
    ''' Nothing until assigned, since the constructor does not set it.
    ''' </summary>
    Public Shared ReadOnly CategoryIdProperty As DependencyProperty =
        DependencyProperty.Register("CategoryId", GetType(ElementId), GetType(BatchPropertyOpt))
    Public Property CategoryId As ElementId
        Get
            Return CType(Me.GetValue(CategoryIdProperty), ElementId)
        End Get
        Set(ByVal value As ElementId)
            Me.SetValue(CategoryIdProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsDisabledProperty As DependencyProperty =
        DependencyProperty.Register("IsDisabled", GetType(Boolean), GetType(BatchPropertyOpt))
    Public Property IsDisabled As Boolean
        Get
            Return CType(Me.GetValue(IsDisabledProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(IsDisabledProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Left unset by the constructor, yet PrepareForEdit calls into it, so it must be assigned
    ''' before that call.
    ''' </summary>
    Public Shared ReadOnly PropertyOptProperty As DependencyProperty =
        DependencyProperty.Register("PropertyOpt", GetType(PropertyOpt), GetType(BatchPropertyOpt))
    Public Property PropertyOpt As PropertyOpt
        Get
            Return CType(Me.GetValue(PropertyOptProperty), PropertyOpt)
        End Get
        Set(ByVal value As PropertyOpt)
            Me.SetValue(PropertyOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each filter is one alternative: an element passes if any filter has all its conditions met.
    ''' When the collection is empty, every non-type element of the category counts as affected.
    ''' </summary>
    Public Shared FiltersProperty = DependencyProperty.Register("Filters", GetType(ObservableCollection(Of BatchPropertyOptFilter)), GetType(BatchPropertyOpt))
    Public Property Filters As ObservableCollection(Of BatchPropertyOptFilter)
        Get
            Return GetValue(FiltersProperty)
        End Get
        Set(value As ObservableCollection(Of BatchPropertyOptFilter))
            SetValue(FiltersProperty, value)
        End Set
    End Property

    Public Shared SelFilterProperty = DependencyProperty.Register("SelFilter", GetType(BatchPropertyOptFilter), GetType(BatchPropertyOpt))
    Public Property SelFilter As BatchPropertyOptFilter
        Get
            Return GetValue(SelFilterProperty)
        End Get
        Set(value As BatchPropertyOptFilter)
            SetValue(SelFilterProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' GetAffectedElements replaces this with a new collection rather than clearing it, so code
    ''' still holding the old reference keeps the previous result.
    ''' </summary>
    Public Shared AffectedElemsProperty = DependencyProperty.Register("AffectedElems", GetType(ObservableCollection(Of Element)), GetType(BatchPropertyOpt))
    Public Property AffectedElems As ObservableCollection(Of Element)
        Get
            Return GetValue(AffectedElemsProperty)
        End Get
        Set(value As ObservableCollection(Of Element))
            SetValue(AffectedElemsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Filled independently of AffectedElems, so an element whose exclude entity lists Id can still
    ''' appear in AffectedElems as well.
    ''' </summary>
    Public Shared ExcludedElemsProperty = DependencyProperty.Register("ExcludedElems", GetType(ObservableCollection(Of Element)), GetType(BatchPropertyOpt))
    Public Property ExcludedElems As ObservableCollection(Of Element)
        Get
            Return GetValue(ExcludedElemsProperty)
        End Get
        Set(value As ObservableCollection(Of Element))
            SetValue(ExcludedElemsProperty, value)
        End Set
    End Property

    Public Shared IncludedElemsProperty = DependencyProperty.Register("IncludedElems", GetType(ObservableCollection(Of Element)), GetType(BatchPropertyOpt))
    Public Property IncludedElems As ObservableCollection(Of Element)
        Get
            Return GetValue(IncludedElemsProperty)
        End Get
        Set(value As ObservableCollection(Of Element))
            SetValue(IncludedElemsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Passes the document to PropertyOpt first and then to each filter in collection order;
    ''' PropertyOpt and Filters must both be non-Nothing.
    ''' </summary>
    Public Sub PrepareForEdit(doc As Document)
        PropertyOpt.PrepareForEdit(doc)
        For Each filter As BatchPropertyOptFilter In Filters
            filter.PrepareForEdit(doc)
        Next
    End Sub

    ''' <summary>
    ''' With CheckAllCategories set, the exclude and include lists are gathered from every non-type
    ''' element in the document; otherwise only from elements of CategoryId. AffectedElems is
    ''' limited to CategoryId either way.
    ''' </summary>
    Public Sub GetAffectedElements(doc As Document, Optional CheckAllCategories As Boolean = False)
        AffectedElems = New ObservableCollection(Of Element)
        ExcludedElems = New ObservableCollection(Of Element)
        IncludedElems = New ObservableCollection(Of Element)
        ' Both schemas are fetched once and reused for every element in both passes below.
        Dim schema_ExcludeBatchOptions As Schema = MySchemas.ExcludeBatchOptionsSchema

        Dim schema_IncludeBatchOptions As Schema = MySchemas.IncludeBatchOptionsSchema
        If CheckAllCategories Then
            Dim colle_all As New FilteredElementCollector(doc)
            colle_all.WhereElementIsNotElementType
            ' Visits every non-type element in the document, not only those of CategoryId, so
            ' excluded or included elements of other categories are found too.
            For Each Elem In colle_all
                Dim Entity_Exclude As Entity = Elem.GetEntity(schema_ExcludeBatchOptions)
                ' An element that never had this entity stored returns an invalid entity, so it is
                ' skipped rather than read.
                If Entity_Exclude.IsValid Then
                    Dim GUIDS As IList(Of Guid) = Entity_Exclude.Get(Of IList(Of Guid))("GUIDS")
                    For Each itemGuid As Guid In GUIDS
                        If itemGuid = Me.Id Then
                            ExcludedElems.Add(Elem)
                            ' Stops at the first match, so a GUID listed twice in the same entity
                            ' still adds the element only once.
                            Exit For
                        End If
                    Next
                End If
                Dim Entity_Include As Entity = Elem.GetEntity(schema_IncludeBatchOptions)
                If Entity_Include.IsValid Then
                    Dim GUIDS As IList(Of Guid) = Entity_Include.Get(Of IList(Of Guid))("GUIDS")
                    For Each itemGuid As Guid In GUIDS
                        If itemGuid = Me.Id Then
                            IncludedElems.Add(Elem)
                            Exit For
                        End If
                    Next
                End If
            Next
        End If

        Dim colle_ As New FilteredElementCollector(doc)
        colle_.OfCategoryId(Me.CategoryId).WhereElementIsNotElementType()


        For Each Elem In colle_
            Dim check As Boolean = False
            ' Skipped when CheckAllCategories is set, because the document-wide pass already
            ' sorted these category elements; repeating it would add each of them twice.
            If CheckAllCategories = False Then
                Dim Entity_Exclude As Entity = Elem.GetEntity(schema_ExcludeBatchOptions)
                If Entity_Exclude.IsValid Then
                    Dim GUIDS As IList(Of Guid) = Entity_Exclude.Get(Of IList(Of Guid))("GUIDS")
                    For Each itemGuid As Guid In GUIDS
                        If itemGuid = Me.Id Then
                            ExcludedElems.Add(Elem)
                            Exit For
                        End If
                    Next
                End If
                Dim Entity_Include As Entity = Elem.GetEntity(schema_IncludeBatchOptions)
                If Entity_Include.IsValid Then
                    Dim GUIDS As IList(Of Guid) = Entity_Include.Get(Of IList(Of Guid))("GUIDS")
                    For Each itemGuid As Guid In GUIDS
                        If itemGuid = Me.Id Then
                            IncludedElems.Add(Elem)
                            Exit For
                        End If
                    Next
                End If
            End If


            ' The first filter whose conditions all hold sets check and ends the search. A filter
            ' with no conditions leaves c True and therefore accepts every element.
            If Me.Filters.Count > 0 Then
                For Each filter As BatchPropertyOptFilter In Filters
                    Dim c As Boolean = True
                    For Each c_ In filter.Conditions
                        ' ParameterId is first looked up as a BuiltInParameter, then among the
                        ' element's own parameters. A condition on a parameter the element lacks
                        ' fails. Parameters with a storage type not handled below pass the
                        ' condition.
                        Dim para As Parameter = ProjectTools.GetParameterById(Elem, c_.ParameterId.IntegerValue)
                        If para Is Nothing Then
                            c = False
                            Exit For
                        End If
                        ' Compared by integer id value. A condition with no ElementId chosen
                        ' rejects the element under both the equal and the not-equal test.
                        If para.StorageType = StorageType.ElementId Then
                            If Not c_.ElementId Is Nothing Then
                                If c_.IsEqual Then
                                    If Not para.AsElementId.IntegerValue = c_.ElementId.IntegerValue Then
                                        c = False
                                        Exit For
                                    End If
                                Else
                                    If para.AsElementId.IntegerValue = c_.ElementId.IntegerValue Then
                                        c = False
                                        Exit For
                                    End If
                                End If
                            Else
                                c = False
                                Exit For
                            End If
                        ElseIf para.StorageType = StorageType.Integer Then
                            If c_.IsEqual Then
                                If Not para.AsInteger = Convert.ToInt32(c_.OptValue) Then
                                    c = False
                                    Exit For
                                End If
                            Else
                                If para.AsInteger = Convert.ToInt32(c_.OptValue) Then
                                    c = False
                                    Exit For
                                End If
                            End If
                        ElseIf para.StorageType = StorageType.String Then
                            If c_.IsEqual Then
                                If Not para.HasValue OrElse para.AsString.ToLower() <> c_.OptValue.ToLower Then

                                    c = False
                                    Exit For
                                End If
                            Else
                                If Not para.HasValue OrElse para.AsString.ToLower() = c_.OptValue.ToLower Then
                                    c = False
                                    Exit For
                                End If
                            End If
                        ElseIf para.StorageType = StorageType.Double Then
                            If c_.IsEqual Then
                                If Not para.HasValue OrElse para.AsValueString.ToLower <> c_.OptValue.ToLower Then
                                    c = False
                                    Exit For
                                End If
                            Else
                                If Not para.HasValue OrElse para.AsValueString.ToLower = c_.OptValue.ToLower Then
                                    c = False
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                    If c Then
                        check = True
                        Exit For
                    End If
                Next
            Else
                check = True
            End If
            If check Then
                AffectedElems.Add(Elem)
            End If
        Next
    End Sub

    Public Sub New()
        ' Each instance gets its own Id. The collections start empty rather than Nothing, so
        ' PrepareForEdit's loop and bound views have something to enumerate.
        Id = Guid.NewGuid()
        Name = ""

        Filters = New ObservableCollection(Of BatchPropertyOptFilter)
        AffectedElems = New ObservableCollection(Of Element)
        ExcludedElems = New ObservableCollection(Of Element)
        IncludedElems = New ObservableCollection(Of Element)
    End Sub
End Class
End Namespace
