' Holds the bindable data for a tree of solved option sets: a SolvedOptionSet holds view groups,
' exported-view groups of ExportedView entries, solved Revit files (each with its own view groups)
' and CAD links. Every value lives in a dependency property, so WPF bindings see changes made
' through the property wrappers. Check and expand state is pushed downward by the CheckAll and
' ExpandAll methods, which walk from a parent into its children; in the loops they run themselves,
' disabled files and views keep their check state. ExportedView can be built from an XML element
' or cloned, and FailureMessageModel copies a Revit failure message's text and element lists into
' bindable form.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Forms = System.Windows.Forms

Namespace Models

    ''' <summary>
    ''' One view entry with its drawing file, source Revit file and view details, plus the IsEnabled
    ''' and IsChecked flags that the CheckAll methods of the group classes read and set.
    ''' </summary>
    Public Class ExportedView
        Inherits DependencyObject

        ''' <summary>
        ''' None of these registrations passes metadata, so before a setter runs the strings and
        ''' collections read as Nothing and the Integer, Boolean and ViewType values read as their
        ''' zero defaults; the constructors fill in the strings and the collection for that reason.
        ''' </summary>
        Public Shared DrawingFileNameProperty As DependencyProperty = _
        DependencyProperty.Register("DrawingFileName", GetType(String), GetType(ExportedView))
        Public Shared DrawingFilePathProperty As DependencyProperty = _
        DependencyProperty.Register("DrawingFilePath", GetType(String), GetType(ExportedView))
        Public Shared RevitFilePathProperty As DependencyProperty = _
        DependencyProperty.Register("RevitFilePath", GetType(String), GetType(ExportedView))
        Public Shared ViewIdProperty As DependencyProperty = _
        DependencyProperty.Register("ViewId", GetType(Integer), GetType(ExportedView))
        Public Shared ViewNameProperty As DependencyProperty = _
        DependencyProperty.Register("ViewName", GetType(String), GetType(ExportedView))
        Public Shared ViewTypeProperty As DependencyProperty = _
        DependencyProperty.Register("ViewType", GetType(Autodesk.Revit.DB.ViewType), GetType(ExportedView))
        Public Shared ViewScaleProperty As DependencyProperty = _
        DependencyProperty.Register("ViewScale", GetType(Integer), GetType(ExportedView))
        Public Shared IsEnabledProperty As DependencyProperty = _
        DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(ExportedView))
        Public Shared IsCheckedProperty As DependencyProperty = _
        DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(ExportedView))
        Public Shared ParametersProperty As DependencyProperty = _
         DependencyProperty.Register("Parameters", GetType(ObservableCollection(Of ExportedViewParameter)), GetType(ExportedView))


        ''' <summary>
        ''' GetValue returns Object, and the wrapper converts it implicitly to the declared type;
        ''' every getter in this document relies on that same implicit conversion.
        ''' </summary>
        Public Property DrawingFileName As String
            Get
                Return GetValue(DrawingFileNameProperty)
            End Get
            Set(value As String)
                SetValue(DrawingFileNameProperty, value)
            End Set
        End Property

        Public Property DrawingFilePath As String
            Get
                Return GetValue(DrawingFilePathProperty)
            End Get
            Set(value As String)
                SetValue(DrawingFilePathProperty, value)
            End Set
        End Property

        Public Property RevitFilePath As String
            Get
                Return GetValue(RevitFilePathProperty)
            End Get
            Set(value As String)
                SetValue(RevitFilePathProperty, value)
            End Set
        End Property

        Public Property ViewId As Integer
            Get
                Return GetValue(ViewIdProperty)
            End Get
            Set(value As Integer)
                SetValue(ViewIdProperty, value)
            End Set
        End Property

        Public Property ViewName As String
            Get
                Return GetValue(ViewNameProperty)
            End Get
            Set(value As String)
                SetValue(ViewNameProperty, value)
            End Set
        End Property

        Public Property ViewType As Autodesk.Revit.DB.ViewType
            Get
                Return GetValue(ViewTypeProperty)
            End Get
            Set(value As Autodesk.Revit.DB.ViewType)
                SetValue(ViewTypeProperty, value)
            End Set
        End Property

        Public Property ViewScale As Integer
            Get
                Return GetValue(ViewScaleProperty)
            End Get
            Set(value As Integer)
                SetValue(ViewScaleProperty, value)
            End Set
        End Property

        Public Property IsEnabled As Boolean
            Get
                Return GetValue(IsEnabledProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsEnabledProperty, value)
            End Set
        End Property

        Public Property IsChecked As Boolean
            Get
                Return GetValue(IsCheckedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        Public Property Parameters As ObservableCollection(Of ExportedViewParameter)
            Get
                Return GetValue(ParametersProperty)
            End Get
            Set(value As ObservableCollection(Of ExportedViewParameter))
                SetValue(ParametersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Builds a new ExportedView with the same file, view and parameter data. IsChecked is
        ''' never copied, so the copy starts unchecked.
        ''' </summary>
        Public Function Clone(Optional GetEnabled As Boolean = False) As ExportedView
            Dim vw As New ExportedView
            ' Without GetEnabled the copy keeps the True that the parameterless constructor gave
            ' it, even when this view is disabled.
            If GetEnabled Then
                vw.IsEnabled = Me.IsEnabled
            End If
            ' The collection is new, but it holds the same ExportedViewParameter objects as this
            ' view. Adding to or removing from either list leaves the other unchanged, while
            ' editing a shared parameter object shows in both.
            vw.Parameters = New ObservableCollection(Of ExportedViewParameter)(Me.Parameters.ToList)
            vw.DrawingFileName = Me.DrawingFileName
            vw.DrawingFilePath = Me.DrawingFilePath
            vw.RevitFilePath = Me.RevitFilePath
            vw.ViewId = Me.ViewId
            vw.ViewName = Me.ViewName
            vw.ViewType = Me.ViewType
            vw.ViewScale = Me.ViewScale
            Return vw
        End Function

        ''' <summary>
        ''' Sets IsEnabled to True and gives the strings and Parameters non-Nothing starting values.
        ''' ViewId, ViewScale and ViewType stay at their zero defaults until set.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            IsEnabled = True
            Parameters = New ObservableCollection(Of ExportedViewParameter)
            DrawingFileName = ""
            DrawingFilePath = ""
            RevitFilePath = ""
        End Sub

        ''' <summary>
        ''' Reads ViewId, ViewName, ViewType and ViewScale from attributes of the element, and one
        ''' ExportedViewParameter from each child element named "Parameter". The drawing and Revit
        ''' file paths are not read and stay empty.
        ''' </summary>
        Public Sub New(xelem As XElement)
            IsEnabled = True
            Parameters = New ObservableCollection(Of ExportedViewParameter)
            DrawingFileName = ""
            DrawingFilePath = ""
            RevitFilePath = ""
            ' Fields are assigned one after another, so after a failure the view keeps whatever
            ' was read before it. For example, if ViewType holds a name that is not a ViewType
            ' member, ViewId and ViewName are already set, while ViewScale stays 0 and Parameters
            ' stays empty.
            Try
                ' A missing attribute makes Attribute return Nothing, so reading .Value throws and
                ' control jumps to the Catch. The attribute text is converted implicitly to
                ' Integer, so non-numeric text also throws.
                Me.ViewId = xelem.Attribute("ViewId").Value
                Me.ViewName = xelem.Attribute("ViewName").Value
                ' Enum.Parse expects a ViewType member name, such as the text produced by
                ' ViewType.ToString, and matches it case-sensitively.
                Me.ViewType = [Enum].Parse(GetType(Autodesk.Revit.DB.ViewType), xelem.Attribute("ViewType").Value)
                Me.ViewScale = xelem.Attribute("ViewScale").Value
                For Each elem In xelem.Elements("Parameter")
                    Me.Parameters.Add(New ExportedViewParameter(elem))
                Next
            Catch ex As Exception
                ' The error is shown in a message box and not rethrown, so the caller always gets
                ' an object back and cannot tell that loading stopped early.
                MsgBox(ex.Message)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Bindable copy of a Revit FailureMessage. It keeps each failing and additional element both
    ''' as its integer id and as the Element looked up in the document.
    ''' </summary>
    Public Class FailureMessageModel
        Inherits DependencyObject

        Public Shared SeverityProperty As DependencyProperty = _
        DependencyProperty.Register("Severity", GetType(String), GetType(FailureMessageModel))
        Public Shared DefaultResolutionProperty As DependencyProperty = _
        DependencyProperty.Register("DefaultResolution", GetType(String), GetType(FailureMessageModel))
        Public Shared DescriptionProperty As DependencyProperty = _
         DependencyProperty.Register("Description", GetType(String), GetType(FailureMessageModel))
        Public Shared FailingElementsProperty As DependencyProperty = _
         DependencyProperty.Register("FailingElements", GetType(ObservableCollection(Of Element)), GetType(FailureMessageModel))
        Public Shared AdditionalElementsProperty As DependencyProperty = _
         DependencyProperty.Register("AdditionalElements", GetType(ObservableCollection(Of Element)), GetType(FailureMessageModel))
        ''' <summary>
        ''' These id lists run parallel to FailingElements and AdditionalElements. The constructor
        ''' fills each pair in the same loop, so index i in the id list matches index i in the
        ''' element collection.
        ''' </summary>
        Public FailingElementIds As List(Of Integer)
        Public AdditionalElementIds As List(Of Integer)
        ''' <summary>
        ''' Only the document-based constructor sets Id, to a new GUID string, so an instance built
        ''' with the parameterless constructor has Id Nothing.
        ''' </summary>
        Public Id As String

        Public Property Severity As String
            Get
                Return GetValue(SeverityProperty)
            End Get
            Set(value As String)
                SetValue(SeverityProperty, value)
            End Set
        End Property

        Public Property DefaultResolution As String
            Get
                Return GetValue(DefaultResolutionProperty)
            End Get
            Set(value As String)
                SetValue(DefaultResolutionProperty, value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return GetValue(DescriptionProperty)
            End Get
            Set(value As String)
                SetValue(DescriptionProperty, value)
            End Set
        End Property

        Public Property FailingElements As ObservableCollection(Of Element)
            Get
                Return GetValue(FailingElementsProperty)
            End Get
            Set(value As ObservableCollection(Of Element))
                SetValue(FailingElementsProperty, value)
            End Set
        End Property

        Public Property AdditionalElements As ObservableCollection(Of Element)
            Get
                Return GetValue(AdditionalElementsProperty)
            End Get
            Set(value As ObservableCollection(Of Element))
                SetValue(AdditionalElementsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Produces an empty message: blank texts and empty id and element collections, with no Id.
        ''' </summary>
        Public Sub New()
            Severity = ""
            DefaultResolution = ""
            Description = ""
            FailingElementIds = New List(Of Integer)
            FailingElements = New ObservableCollection(Of Element)
            AdditionalElementIds = New List(Of Integer)
            AdditionalElements = New ObservableCollection(Of Element)
        End Sub

        ''' <summary>
        ''' Reads severity, default resolution and description from the failure message, then
        ''' resolves each failing and additional ElementId against doc.
        ''' </summary>
        Public Sub New(doc As Document, fm As FailureMessage)
            Id = Guid.NewGuid().ToString()
            ' Severity is stored as the enum member's name, not as its numeric value.
            Me.Severity = fm.GetSeverity().ToString()
            ' The default resolution caption is only requested when the message has resolutions;
            ' otherwise it stays blank.
            If fm.HasResolutions() Then
                Me.DefaultResolution = fm.GetDefaultResolutionCaption()
            Else
                Me.DefaultResolution = ""
            End If
            Me.Description = fm.GetDescriptionText()
            FailingElementIds = New List(Of Integer)
            FailingElements = New ObservableCollection(Of Element)
            For Each elemId As ElementId In fm.GetFailingElements()
                FailingElementIds.Add(elemId.IntegerValue)
                ' The element stored is whatever doc.GetElement returns for the id, so doc must be
                ' the document the failure message refers to.
                FailingElements.Add(doc.GetElement(elemId))
            Next
            AdditionalElementIds = New List(Of Integer)
            AdditionalElements = New ObservableCollection(Of Element)
            For Each elemId As ElementId In fm.GetAdditionalElements()
                AdditionalElementIds.Add(elemId.IntegerValue)
                AdditionalElements.Add(doc.GetElement(elemId))
            Next
        End Sub

    End Class

    ''' <summary>
    ''' One Revit file produced by a solve, with its view groups and the enabled, expanded and
    ''' checked flags used by a tree view. The ViewGroup type is defined elsewhere.
    ''' </summary>
    Public Class SolvedRevitFile
        Inherits DependencyObject

        Public Shared FileInfoProperty As DependencyProperty = _
        DependencyProperty.Register("FileInfo", GetType(System.IO.FileInfo), GetType(SolvedRevitFile))
        Public Shared ViewGroupsProperty As DependencyProperty = _
        DependencyProperty.Register("ViewGroups", GetType(ObservableCollection(Of ViewGroup)), GetType(SolvedRevitFile))
        Public Shared IsEnabledProperty As DependencyProperty = _
        DependencyProperty.Register("IsEnabled", GetType(Boolean), GetType(SolvedRevitFile))
        Public Shared IsExpandedProperty As DependencyProperty = _
        DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(SolvedRevitFile))
        Public Shared IsCheckedProperty As DependencyProperty = _
        DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(SolvedRevitFile))

        Public Property FileInfo As System.IO.FileInfo
            Get
                Return GetValue(FileInfoProperty)
            End Get
            Set(value As System.IO.FileInfo)
                SetValue(FileInfoProperty, value)
            End Set
        End Property

        Public Property ViewGroups As ObservableCollection(Of ViewGroup)
            Get
                Return GetValue(ViewGroupsProperty)
            End Get
            Set(value As ObservableCollection(Of ViewGroup))
                SetValue(ViewGroupsProperty, value)
            End Set
        End Property

        Public Property IsEnabled As Boolean
            Get
                Return GetValue(IsEnabledProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsEnabledProperty, value)
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return GetValue(IsExpandedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsExpandedProperty, value)
            End Set
        End Property

        Public Property IsChecked As Boolean
            Get
                Return GetValue(IsCheckedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Pushes chk down to every view group and to each enabled view inside it. Groups are set
        ''' whether or not they or the file are enabled.
        ''' </summary>
        Public Sub CheckAll(chk As Boolean)
            ' A disabled file keeps its own check state, but its groups and enabled views below it
            ' are still changed.
            If IsEnabled Then
                Me.IsChecked = chk
            End If
            ' This relies on ViewGroups not being Nothing, which the constructor ensures unless
            ' the property is later set to Nothing.
            For Each vg In Me.ViewGroups
                vg.IsChecked = chk
                For Each vw In vg.Views
                    If vw.IsEnabled Then
                        vw.IsChecked = chk
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' A new file starts enabled and expanded, with an empty group collection that the caller
        ''' fills.
        ''' </summary>
        Public Sub New(_fi As System.IO.FileInfo)
            IsExpanded = True
            IsEnabled = True
            Me.FileInfo = _fi
            Me.ViewGroups = New ObservableCollection(Of ViewGroup)
        End Sub

    End Class

    ''' <summary>
    ''' Top of the tree for one option set. It holds the OptSet plus four bindable collections, and
    ''' its CheckAll and ExpandAll spread state to the child collections.
    ''' </summary>
    Public Class SolvedOptionSet
        Inherits DependencyObject

        Public Shared OptionSetProperty As DependencyProperty = _
        DependencyProperty.Register("OptionSet", GetType(Common.Models.OptSet), GetType(SolvedOptionSet))
        Public Shared ViewGroupsProperty As DependencyProperty = _
        DependencyProperty.Register("ViewGroups", GetType(ObservableCollection(Of ViewGroup)), GetType(SolvedOptionSet))
        Public Shared ExportedViewGroupsProperty As DependencyProperty = _
        DependencyProperty.Register("ExportedViewGroups", GetType(ObservableCollection(Of ExportedViewGroup)), GetType(SolvedOptionSet))
        Public Shared SolvedRevitFilesProperty As DependencyProperty = _
         DependencyProperty.Register("SolvedRevitFiles", GetType(ObservableCollection(Of SolvedRevitFile)), GetType(SolvedOptionSet))
        Public Shared CADLinksProperty As DependencyProperty = _
         DependencyProperty.Register("CADLinks", GetType(ObservableCollection(Of CADLinkModel)), GetType(SolvedOptionSet))
        Public Shared IsExpandedProperty As DependencyProperty = _
        DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(SolvedOptionSet))
        Public Shared IsCheckedProperty As DependencyProperty = _
        DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(SolvedOptionSet))

        Public Property OptionSet As Common.Models.OptSet
            Get
                Return GetValue(OptionSetProperty)
            End Get
            Set(value As Common.Models.OptSet)
                SetValue(OptionSetProperty, value)
            End Set
        End Property

        Public Property ViewGroups As ObservableCollection(Of ViewGroup)
            Get
                Return GetValue(ViewGroupsProperty)
            End Get
            Set(value As ObservableCollection(Of ViewGroup))
                SetValue(ViewGroupsProperty, value)
            End Set
        End Property

        Public Property ExportedViewGroups As ObservableCollection(Of ExportedViewGroup)
            Get
                Return GetValue(ExportedViewGroupsProperty)
            End Get
            Set(value As ObservableCollection(Of ExportedViewGroup))
                SetValue(ExportedViewGroupsProperty, value)
            End Set
        End Property

        Public Property SolvedRevitFiles As ObservableCollection(Of SolvedRevitFile)
            Get
                Return GetValue(SolvedRevitFilesProperty)
            End Get
            Set(value As ObservableCollection(Of SolvedRevitFile))
                SetValue(SolvedRevitFilesProperty, value)
            End Set
        End Property

        Public Property CADLinks As ObservableCollection(Of CADLinkModel)
            Get
                Return GetValue(CADLinksProperty)
            End Get
            Set(value As ObservableCollection(Of CADLinkModel))
                SetValue(CADLinksProperty, value)
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return GetValue(IsExpandedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsExpandedProperty, value)
            End Set
        End Property

        Public Property IsChecked As Boolean
            Get
                Return GetValue(IsCheckedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Sets this set's own IsChecked unconditionally, then handles each child collection in
        ''' turn. CADLinks are never touched.
        ''' </summary>
        Public Sub CheckAll(chk As Boolean)
            Me.IsChecked = chk
            ' Same rule as SolvedRevitFile.CheckAll: a disabled file keeps its own flag, but its
            ' groups are set and its enabled views follow.
            For Each revitfile In Me.SolvedRevitFiles
                If revitfile.IsEnabled Then
                    revitfile.IsChecked = chk
                End If
                For Each groupfile In revitfile.ViewGroups
                    groupfile.IsChecked = chk
                    For Each vw In groupfile.Views
                        If vw.IsEnabled Then
                            vw.IsChecked = chk
                        End If
                    Next
                Next
            Next
            ' Exported groups are always set; only their enabled ExportedViews change.
            For Each expgroup In Me.ExportedViewGroups
                expgroup.IsChecked = chk
                For Each expvw In expgroup.ExportedViews
                    If expvw.IsEnabled Then
                        expvw.IsChecked = chk
                    End If
                Next
            Next
            ' The direct view groups set their own flag here and pass the view-level work to
            ' ViewGroup.CheckAllViews with False as the second argument.
            For Each vg In Me.ViewGroups
                vg.IsChecked = chk
                vg.CheckAllViews(chk, False)
            Next
        End Sub

        ''' <summary>
        ''' Sets IsExpanded on this set, on every file and file-level view group, and on every
        ''' exported-view group. The direct ViewGroups collection and CADLinks are left as they are.
        ''' </summary>
        Public Sub ExpandAll(exp As Boolean)
            Me.IsExpanded = exp
            For Each revitfile In Me.SolvedRevitFiles
                revitfile.IsExpanded = exp
                For Each groupfile In revitfile.ViewGroups
                    groupfile.IsExpanded = exp
                Next
            Next
            For Each expgroup In Me.ExportedViewGroups
                expgroup.IsExpanded = exp
            Next
        End Sub

        ''' <summary>
        ''' Starts expanded and unchecked, with all four collections empty; OptionSet stays Nothing
        ''' until assigned.
        ''' </summary>
        Public Sub New()
            IsExpanded = True
            ViewGroups = New ObservableCollection(Of ViewGroup)
            ExportedViewGroups = New ObservableCollection(Of ExportedViewGroup)
            SolvedRevitFiles = New ObservableCollection(Of SolvedRevitFile)
            CADLinks = New ObservableCollection(Of CADLinkModel)
        End Sub

    End Class

    ''' <summary>
    ''' Groups exported views by Revit view type, for display in a checkable, expandable tree.
    ''' </summary>
    Public Class ExportedViewGroup
        Inherits DependencyObject

        Public Shared NameProperty As DependencyProperty = _
        DependencyProperty.Register("Name", GetType(String), GetType(ExportedViewGroup))
        Public Shared ViewTypeProperty As DependencyProperty = _
        DependencyProperty.Register("ViewType", GetType(Autodesk.Revit.DB.ViewType), GetType(ExportedViewGroup))
        Public Shared ExportedViewsProperty As DependencyProperty = _
        DependencyProperty.Register("ExportedViews", GetType(ObservableCollection(Of ExportedView)), GetType(ExportedViewGroup))
        Public Shared IsExpandedProperty As DependencyProperty = _
       DependencyProperty.Register("IsExpanded", GetType(Boolean), GetType(ExportedViewGroup))
        Public Shared IsCheckedProperty As DependencyProperty = _
     DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(ExportedViewGroup))
        Public Shared IsSelectedProperty As DependencyProperty = _
         DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(ExportedViewGroup))

        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        Public Property ViewType As Autodesk.Revit.DB.ViewType
            Get
                Return GetValue(ViewTypeProperty)
            End Get
            Set(value As Autodesk.Revit.DB.ViewType)
                SetValue(ViewTypeProperty, value)
            End Set
        End Property

        Public Property ExportedViews As ObservableCollection(Of ExportedView)
            Get
                Return GetValue(ExportedViewsProperty)
            End Get
            Set(value As ObservableCollection(Of ExportedView))
                SetValue(ExportedViewsProperty, value)
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return GetValue(IsExpandedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsExpandedProperty, value)
            End Set
        End Property

        Public Property IsChecked As Boolean
            Get
                Return GetValue(IsCheckedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return GetValue(IsSelectedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsSelectedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The group's own flag is always set, while disabled views inside it keep their state.
        ''' </summary>
        Public Sub CheckAll(chk As Boolean)
            Me.IsChecked = chk
            For Each vw In Me.ExportedViews
                If vw.IsEnabled Then
                    vw.IsChecked = chk
                End If
            Next
        End Sub

        ''' <summary>
        ''' The group name is the enum member's text, so ViewType.FloorPlan gives the name
        ''' "FloorPlan". IsSelected is left at its default of False.
        ''' </summary>
        Public Sub New(vt As Autodesk.Revit.DB.ViewType)
            MyBase.New()
            Me.Name = vt.ToString()
            Me.ViewType = vt
            IsExpanded = True ' default
            IsChecked = False ' default
            ExportedViews = New ObservableCollection(Of ExportedView)
        End Sub

    End Class
End Namespace
