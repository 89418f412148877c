' Stand-in for the X-Ray BIM export (CGVisions.Revit.XRAY.dll): the database path, the house code and name
' from the project information, and the element collector that writes the document's elements as XML.
Imports System.IO
Imports System.Xml.Linq
Imports Autodesk.Revit.DB

Namespace CGVisions.Revit.XRAY.API

    Public Module Utils
        Private databasePath As String = ""

        Public Function getDatabasePath() As String
            Return databasePath
        End Function

        Public Sub setDatabasePath(path As String)
            databasePath = path
        End Sub

        Public Function getHouseCodeFromProject(doc As Document) As String
            Return GetProjectInfoText(doc, "House Code")
        End Function

        Public Function getHouseNameFromProject(doc As Document) As String
            Return GetProjectInfoText(doc, "House Name")
        End Function

        Private Function GetProjectInfoText(doc As Document, name As String) As String
            Dim p As Parameter = doc.ProjectInformation?.LookupParameter(name)
            If p Is Nothing Then Return ""
            Return p.AsString()
        End Function
    End Module

End Namespace

Namespace CGVisions.Revit.XRAY.API.Models

    Public Structure Configuration
        Public name As String
        Public code As String
        Public description As String
        Public options As List(Of OptionInformation)
    End Structure

    Public Class OptionInformation
        Public code As String
        Public description As String
    End Class

End Namespace

Namespace CGVisions.Revit.XRAY.API.ScanningEngine

    Public Class ElementCollector

        Public Enum OptionSupport
            [DEFAULT]
        End Enum

        Public Sub Collect_AsBIMPipelineXML(doc As Document, stream As Stream, opt As OptionSupport, includeParameters As Boolean, includeTypes As Boolean)
            Dim root As New XElement("BIMPipeline",
                New XAttribute("HouseCode", API.Utils.getHouseCodeFromProject(doc)),
                New XAttribute("HouseName", API.Utils.getHouseNameFromProject(doc)),
                CollectElements(doc, includeParameters, includeTypes))
            Save(root, stream)
        End Sub

        Public Sub Collect_AsBuilt_AsXML(doc As Document, stream As Stream, opt As OptionSupport, cfg As Models.Configuration)
            Dim options As New XElement("Options")
            If cfg.options IsNot Nothing Then
                For Each oi In cfg.options
                    options.Add(New XElement("Option", New XAttribute("Code", If(oi.code, "")), New XAttribute("Description", If(oi.description, ""))))
                Next
            End If
            Dim root As New XElement("AsBuilt",
                New XAttribute("HouseCode", API.Utils.getHouseCodeFromProject(doc)),
                New XAttribute("HouseName", API.Utils.getHouseNameFromProject(doc)),
                New XElement("Configuration",
                    New XAttribute("Code", If(cfg.code, "")), New XAttribute("Name", If(cfg.name, "")),
                    New XAttribute("Description", If(cfg.description, "")), options),
                CollectElements(doc, True, False))
            Save(root, stream)
        End Sub

        Private Function CollectElements(doc As Document, includeParameters As Boolean, includeTypes As Boolean) As XElement
            Dim elems As New XElement("Elements")
            Dim collector As New FilteredElementCollector(doc)
            If Not includeTypes Then collector = collector.WhereElementIsNotElementType()
            For Each e As Element In collector
                Dim xe As New XElement("Element",
                    New XAttribute("Id", e.Id.IntegerValue),
                    New XAttribute("UniqueId", If(e.UniqueId, "")),
                    New XAttribute("Category", If(e.Category Is Nothing, "", e.Category.Name)),
                    New XAttribute("Name", If(e.Name, "")))
                If includeParameters Then
                    For Each p As Parameter In e.Parameters
                        xe.Add(New XElement("Parameter", New XAttribute("Name", p.Definition.Name),
                            New XAttribute("Value", If(If(p.AsValueString(), p.AsString()), ""))))
                    Next
                End If
                elems.Add(xe)
            Next
            Return elems
        End Function

        ' The callers hand over the stream and never close it, so the XML writer closes it.
        Private Sub Save(root As XElement, stream As Stream)
            Dim settings As New Xml.XmlWriterSettings With {.Indent = True, .CloseOutput = True}
            Using w = Xml.XmlWriter.Create(stream, settings)
                root.Save(w)
            End Using
        End Sub

    End Class

End Namespace
