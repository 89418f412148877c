' Stand-in for the Revit API (RevitAPI.dll): categories, subcategories (line styles), graphics styles, colours and small sets.
Imports System.Collections.Generic

Namespace Autodesk.Revit.DB

    Public Class Settings
        Private ReadOnly _categories As Categories

        Friend Sub New(doc As Document)
            _categories = New Categories(doc)
        End Sub

        Public ReadOnly Property Categories As Categories
            Get
                Return _categories
            End Get
        End Property
    End Class

    Public Class Category
        Friend ReadOnly _doc As Document
        Friend ReadOnly _id As ElementId
        Friend ReadOnly _parent As Category
        Friend _name As String
        Friend _weights As New Dictionary(Of GraphicsStyleType, Integer)
        Friend _patterns As New Dictionary(Of GraphicsStyleType, ElementId)

        Friend Sub New(doc As Document, id As Integer, name As String, parent As Category)
            _doc = doc
            _id = New ElementId(id)
            _name = name
            _parent = parent
        End Sub

        Public ReadOnly Property Id As ElementId
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Parent As Category
            Get
                Return _parent
            End Get
        End Property

        Public ReadOnly Property BuiltInCategory As BuiltInCategory
            Get
                Return If(_id.IntegerValue < 0, CType(_id.IntegerValue, BuiltInCategory), CType(-1, BuiltInCategory))
            End Get
        End Property

        ''' <summary>Annotation for datums, views, sheets, annotations and tags; Model for the rest; subcategories take their parent's.</summary>
        Public ReadOnly Property CategoryType As CategoryType
            Get
                If _parent IsNot Nothing Then Return _parent.CategoryType
                Dim bic = BuiltInCategory
                If CInt(bic) = -1 Then Return CategoryType.Internal
                Select Case bic
                    Case BuiltInCategory.OST_GenericAnnotation, BuiltInCategory.OST_Levels, BuiltInCategory.OST_Dimensions, BuiltInCategory.OST_Views,
                         BuiltInCategory.OST_TextNotes, BuiltInCategory.OST_Cameras, BuiltInCategory.OST_Viewports, BuiltInCategory.OST_CLines,
                         BuiltInCategory.OST_ScheduleGraphics, BuiltInCategory.OST_Schedules, BuiltInCategory.OST_Sheets, BuiltInCategory.OST_VolumeOfInterest
                        Return CategoryType.Annotation
                End Select
                Return If(bic.ToString().EndsWith("Tags"), CategoryType.Annotation, CategoryType.Model)
            End Get
        End Property

        Public ReadOnly Property SubCategories As CategoryNameMap
            Get
                Return New CategoryNameMap(_doc.Settings.Categories.All().Where(Function(c) c._parent Is Me))
            End Get
        End Property

        Public Property LineColor As New Color(0, 0, 0)

        Public Sub SetLineWeight(weight As Integer, styleType As GraphicsStyleType)
            If weight < 1 OrElse weight > 16 Then Throw New Autodesk.Revit.Exceptions.ArgumentOutOfRangeException("lineWeight")
            _weights(styleType) = weight
        End Sub

        Public Sub SetLinePatternId(patternId As ElementId, styleType As GraphicsStyleType)
            _patterns(styleType) = patternId
        End Sub

        ''' <summary>The category's graphics style element; created with the subcategory, or on first use for a built-in category.</summary>
        Public Function GetGraphicsStyle(styleType As GraphicsStyleType) As GraphicsStyle
            Dim gs = _doc.AllElements().OfType(Of GraphicsStyle)().FirstOrDefault(Function(g) g.GraphicsStyleCategory Is Me AndAlso g.GraphicsStyleType = styleType)
            If gs Is Nothing Then gs = New GraphicsStyle(_doc, Me, styleType)
            Return gs
        End Function

        Public Shared Function GetCategory(doc As Document, categoryId As ElementId) As Category
            Return doc.Settings.Categories.ById(categoryId.IntegerValue)
        End Function

        Public Shared Function GetCategory(doc As Document, bic As BuiltInCategory) As Category
            Return doc.Settings.Categories.ById(CInt(bic))
        End Function
    End Class

    ''' <summary>The document's categories: every BuiltInCategory, plus the subcategories made with NewSubcategory.</summary>
    Public Class Categories
        Implements IEnumerable

        Private ReadOnly _doc As Document
        Friend ReadOnly _items As New Dictionary(Of Integer, Category)

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Friend Shared Function CategoryName(bic As BuiltInCategory) As String
            Dim n = bic.ToString()
            If n.StartsWith("OST_") Then n = n.Substring(4)
            Return n
        End Function

        Friend Function ById(id As Integer) As Category
            Dim c As Category = Nothing
            If _items.TryGetValue(id, c) Then Return c
            If id >= -1 OrElse Not [Enum].IsDefined(GetType(BuiltInCategory), id) Then Return Nothing
            c = New Category(_doc, id, CategoryName(CType(id, BuiltInCategory)), Nothing)
            _items(id) = c
            Return c
        End Function

        Friend Function All() As IEnumerable(Of Category)
            For Each v In [Enum].GetValues(GetType(BuiltInCategory))
                ById(CInt(v))
            Next
            Return _items.Values.ToList()
        End Function

        Default Public ReadOnly Property Item(bic As BuiltInCategory) As Category
            Get
                Return ById(CInt(bic))
            End Get
        End Property

        Public Function NewSubcategory(parent As Category, name As String) As Category
            If parent.SubCategories.Contains(name) Then Throw New Autodesk.Revit.Exceptions.ArgumentException("The name is already in use.")
            ' As in Revit, the subcategory's id is an element's: GetElement of it gives an element carrying its name.
            Dim elem As New Element(_doc) With {.Name = name}
            Dim c As New Category(_doc, elem.Id.IntegerValue, name, parent)
            _items(c.Id.IntegerValue) = c
            Dim projection As New GraphicsStyle(_doc, c, GraphicsStyleType.Projection)
            Return c
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().Where(Function(c) c._parent Is Nothing).GetEnumerator()
        End Function
    End Class

    Public Class CategoryNameMap
        Implements IEnumerable

        Private ReadOnly _items As List(Of Category)

        Friend Sub New(items As IEnumerable(Of Category))
            _items = items.ToList()
        End Sub

        Public Function Contains(name As String) As Boolean
            Return _items.Any(Function(c) c.Name = name)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class GraphicsStyle
        Inherits Element

        Private ReadOnly _category As Category
        Private ReadOnly _styleType As GraphicsStyleType

        Friend Sub New(doc As Document, category As Category, styleType As GraphicsStyleType)
            MyBase.New(doc)
            _category = category
            _styleType = styleType
            Name = category.Name
        End Sub

        Public ReadOnly Property GraphicsStyleCategory As Category
            Get
                Return _category
            End Get
        End Property

        Public ReadOnly Property GraphicsStyleType As GraphicsStyleType
            Get
                Return _styleType
            End Get
        End Property
    End Class

    Public Class LinePatternElement
        Inherits Element

        ''' <summary>
        ''' This stub gives a public constructor, while Revit makes line pattern elements only
        ''' through LinePatternElement.Create from a LinePattern.
        ''' </summary>
        Public Sub New(doc As Document, name As String)
            MyBase.New(doc)
            Me.Name = name
        End Sub

    End Class

    Public Class Color
        Public Sub New(red As Byte, green As Byte, blue As Byte)
            Me.Red = red
            Me.Green = green
            Me.Blue = blue
        End Sub

        ''' <summary>
        ''' Red, Green and Blue are read-only in this stub, while Revit's Color lets each channel be
        ''' set after construction.
        ''' </summary>
        Public ReadOnly Property Red As Byte
        Public ReadOnly Property Green As Byte
        Public ReadOnly Property Blue As Byte

    End Class

    Public Class CategorySet
        Implements IEnumerable

        Private ReadOnly _items As New List(Of Category)

        Public Function Insert(category As Category) As Boolean
            If _items.Contains(category) Then Return False
            _items.Add(category)
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class ElementSet
        Implements IEnumerable

        Private ReadOnly _items As New List(Of Element)

        Public Function Insert(elem As Element) As Boolean
            If _items.Contains(elem) Then Return False
            _items.Add(elem)
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class ReferenceArray
        Inherits List(Of Reference)

        Public Overloads Sub Append(reference As Reference)
            Add(reference)
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return Count
            End Get
        End Property

    End Class

End Namespace
