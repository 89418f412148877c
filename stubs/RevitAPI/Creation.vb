' Stand-in for the Revit API (RevitAPI.dll): Document.Create, the factory for dimensions and detail curves.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.Creation

    Public Class Document
        Private ReadOnly _doc As Autodesk.Revit.DB.Document

        Friend Sub New(doc As Autodesk.Revit.DB.Document)
            _doc = doc
        End Sub

        ''' <summary>
        ''' Creates without checking for an open transaction, whereas Revit throws outside one.
        ''' </summary>
        Public Function NewDimension(view As View, line As Line, references As ReferenceArray, dimensionType As DimensionType) As Dimension
            Return New Dimension(view, line, references, dimensionType)
        End Function

        Public Function NewDimension(view As View, line As Line, references As ReferenceArray) As Dimension
            Return New Dimension(view, line, references, Nothing)
        End Function

        Public Function NewDetailCurve(view As View, geometryCurve As Curve) As DetailCurve
            Return DetailCurve.Make(view, geometryCurve)
        End Function
    End Class

End Namespace
