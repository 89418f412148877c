' Selection filters passed to Selection.PickObject, each limiting what the user may click to one
' kind of element. Most filters compare the element's category id with a BuiltInCategory value and
' reject elements that have no category. The two detail-line filters test the element's .NET type
' instead. SelObjectOptionFilter accepts any element. In every class AllowReference returns False,
' so picks are limited to whole elements rather than faces or edges.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.DB


Public Class SelDoorWindowFilter
    Implements ISelectionFilter

    Public Function AllowElement(element As Element) As Boolean Implements ISelectionFilter.AllowElement
        Dim elemCategory As Category
        elemCategory = element.Category
        ' Some elements have no category; returning early avoids reading Id from Nothing, which
        ' would throw.
        If elemCategory Is Nothing Then Return False
        ' The category's integer id is compared directly with the enum members, which the Case
        ' clause converts to integers.
        Select Case elemCategory.Id.IntegerValue
            Case BuiltInCategory.OST_Windows, BuiltInCategory.OST_Doors
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function AllowReference(refer As Reference, point As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return False
    End Function

End Class

Public Class SelObjectOptionFilter
    Implements ISelectionFilter

    Public Function AllowElement(element As Element) As Boolean Implements ISelectionFilter.AllowElement
        ' Accepts every element; EditTransOptHandler uses this filter when the user picks the
        ' object whose transform option will be edited.
        Return True
    End Function

    Public Function AllowReference(refer As Reference, point As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return False
    End Function

End Class

Public Class SelTextOptionFilter
    Implements ISelectionFilter

    Public Function AllowElement(element As Element) As Boolean Implements ISelectionFilter.AllowElement
        Dim elemCategory As Category
        elemCategory = element.Category
        If elemCategory Is Nothing Then Return False
        Select Case elemCategory.Id.IntegerValue
            Case BuiltInCategory.OST_TextNotes
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function AllowReference(refer As Reference, point As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return False
    End Function

End Class

Public Class SelScopeBoxFilter
    Implements ISelectionFilter

    Public Function AllowElement(element As Element) As Boolean Implements ISelectionFilter.AllowElement
        Dim elemCategory As Category
        elemCategory = element.Category
        If elemCategory Is Nothing Then Return False
        Select Case elemCategory.Id.IntegerValue
            ' OST_VolumeOfInterest is the category that scope boxes belong to.
            Case BuiltInCategory.OST_VolumeOfInterest
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function AllowReference(refer As Reference, point As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return False
    End Function

End Class

Public Class SelReferencePlaneFilter
    Implements ISelectionFilter

    Public Function AllowElement(element As Element) As Boolean Implements ISelectionFilter.AllowElement
        Dim elemCategory As Category
        elemCategory = element.Category
        If elemCategory Is Nothing Then Return False
        Select Case elemCategory.Id.IntegerValue
            ' OST_CLines is the reference plane category; EditTransOptHandler uses this filter for
            ' its rotation and mirror plane picks.
            Case BuiltInCategory.OST_CLines
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function AllowReference(refer As Reference, point As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return False
    End Function

End Class

Public Class SelDetailLineFilter
    Implements ISelectionFilter

    Public Function AllowElement(element As Element) As Boolean Implements ISelectionFilter.AllowElement
        ' The test is on type, not category, so model lines and other curve element classes are
        ' rejected even when they look alike in the view.
        If TypeOf element Is DetailLine Then Return True

        Return False
    End Function

    Public Function AllowReference(refer As Reference, point As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return False
    End Function

End Class

Public Class SelIntDimRefLineFilter
    Implements ISelectionFilter

    Public Function AllowElement(element As Element) As Boolean Implements ISelectionFilter.AllowElement
        ' Accepts straight detail lines and detail NURBS splines; Or evaluates both type tests,
        ' and any other detail curve class is rejected.
        If TypeOf element Is DetailLine Or TypeOf element Is DetailNurbSpline Then Return True

        Return False
    End Function

    Public Function AllowReference(refer As Reference, point As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return False
    End Function

End Class

Public Class SelWallFilter
    Implements ISelectionFilter

    Public Function AllowElement(element As Element) As Boolean Implements ISelectionFilter.AllowElement
        Dim elemCategory As Category
        elemCategory = element.Category
        If elemCategory Is Nothing Then Return False
        Select Case elemCategory.Id.IntegerValue
            ' Only elements in the Walls category pass; anything without a category has already
            ' been rejected.
            Case BuiltInCategory.OST_Walls
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function AllowReference(refer As Reference, point As XYZ) As Boolean Implements ISelectionFilter.AllowReference
        Return False
    End Function

End Class
