Imports System.IO
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Attributes
Imports System.Windows.Media.Imaging
Imports System.Windows.Documents

Namespace Commands
    ''' <summary>
    ''' With manual transactions, any model change would need its own Transaction. These commands
    ''' only read from the model.
    ''' </summary>
    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class Beta
        Implements IExternalCommand

        ''' <summary>
        ''' Execute Method required to implement IExternalCommandIt therefore requires 
        ''' Commands implementing IExternalCommand to define this method, allowing for invocation by Revit.
        ''' </summary>
        ''' <param name="commandData">Instance of type <see cref="ExternalCommandData" /></param>
        ''' <param name="message">Instance of type <see cref="String" />. A failure message string.</param>
        ''' <param name="elements">Instance of type <see cref="ElementSet" />. A data structure containing a set of model elements.</param>
        ''' <returns>The result of the external command.</returns>
        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            Dim assem As System.Reflection.Assembly
            Dim version As System.Diagnostics.FileVersionInfo

            assem = System.Reflection.Assembly.GetExecutingAssembly
            ' FileVersion comes from the add-in DLL's file version resource, not from its assembly
            ' version.
            version = System.Diagnostics.FileVersionInfo.GetVersionInfo(assem.Location)

            MessageBox.Show("You are using LotSpec Beta Version: " & version.FileVersion, "LotSpec",
                            MessageBoxButton.OK, MessageBoxImage.Information)

            Return Result.Succeeded
        End Function

    End Class

    <Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
    Public Class Test
        Implements IExternalCommand

        ''' <summary>
        ''' Execute Method required to implement IExternalCommandIt therefore requires 
        ''' Commands implementing IExternalCommand to define this method, allowing for invocation by Revit.
        ''' </summary>
        ''' <param name="commandData">Instance of type <see cref="ExternalCommandData" /></param>
        ''' <param name="message">Instance of type <see cref="String" />. A failure message string.</param>
        ''' <param name="elements">Instance of type <see cref="ElementSet" />. A data structure containing a set of model elements.</param>
        ''' <returns>The result of the external command.</returns>
        Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result _
            Implements IExternalCommand.Execute

            ' This requires an open project, because ActiveUIDocument is Nothing when none is
            ' open.
            Dim revitDoc As Document = commandData.Application.ActiveUIDocument.Document
            Dim uiDoc As UIDocument = New UIDocument(revitDoc)

            Dim xmlString As String
            xmlString = LotSpecDefaults.GetLotSpecXML(revitDoc)

            Dim prjct As LotSpec.Common.Models.ProjectSettings
            prjct = LotSpec.Common.LotSpecXml.GetProjectSettings(xmlString)

            Dim o As LotSpec.Common.Models.OptSet
            o = New LotSpec.Common.Models.OptSet("A.2CF", "Elevation A, 2 Car Front Garage")

            LotSpec.Common.LotSpecXml.GetOptSet(xmlString, o, True)

            Return Result.Succeeded
        End Function

        Public Sub SaveDocumentPagesToImages(ByVal docSeq As FixedDocumentSequence, ByVal dirPath As String)
            ' If output directory path is null or empty, just return
            If String.IsNullOrEmpty(dirPath) Then Return

            ' Guarantee there is back slash (\) at the end of the directory path
            ' so that the final path built by adding page index put right to the
            ' directory path.
            If dirPath.Chars(dirPath.Length - 1) <> "\"c Then dirPath += "\"
            ' The folder is never created, so a missing folder returns silently with nothing
            ' saved.
            If Not IO.Directory.Exists(dirPath) Then Return

            Dim imageStreams As IO.MemoryStream() = Nothing
            Try
                Dim pageCount As Integer = docSeq.DocumentPaginator.PageCount

                ' A document with no pages gives an empty array, so both loops are skipped and no
                ' files are written.
                Dim docPageArray As DocumentPage() = New DocumentPage(pageCount - 1) {}
                For i As Integer = 0 To pageCount - 1
                    docPageArray(i) = docSeq.DocumentPaginator.GetPage(i)
                Next

                imageStreams = New IO.MemoryStream(docPageArray.Count - 1) {}
                For i As Integer = 0 To docPageArray.Count - 1
                    Dim docPage = docPageArray(i)
                    imageStreams(i) = New IO.MemoryStream()

                    ' If RenderTargetBitmap is changed to use one of the scaled 
                    ' values of the document page (that you can get from Dpi
                    ' attached property) or zero, you will see that the size of
                    ' page will be shrink or expand according to the set DPI value.
                    Dim rtb As New Media.Imaging.RenderTargetBitmap(
                        CInt(docPage.Size.Width),
                        CInt(docPage.Size.Height),
                        96D,
                        96D,
                        Media.PixelFormats.Default)
                    rtb.Render(docPage.Visual)

                    Dim jpegImage As New Media.Imaging.JpegBitmapEncoder()
                    ' 100 is the top of the encoder's 1 to 100 range and gives the least
                    ' compression.
                    jpegImage.QualityLevel = 100

                    jpegImage.Frames.Add(BitmapFrame.Create(rtb))
                    jpegImage.Save(imageStreams(i))
                    ' CreateNew throws an IOException if the file already exists, so a folder that
                    ' already holds Page_1.jpg stops the export at that page. Page numbers start
                    ' at 1 while the index starts at 0.
                    Dim fs As New IO.FileStream(dirPath & "Page_" & CStr(i + 1) & ".jpg",
                                                                                            IO.FileMode.CreateNew)
                    ' GetBuffer returns the whole internal buffer, which can be longer than the
                    ' encoded data, so only Length bytes are written.
                    fs.Write(imageStreams(i).GetBuffer(), 0, CInt(imageStreams(i).Length))
                    fs.Close()

                    ' rewind stream so that it can be used again by other object(s).
                    imageStreams(i).Position = 0
                Next
            Catch ex As Exception
                Throw ex
            Finally
                ' Release resource if image streams were allocated
                If imageStreams IsNot Nothing Then
                    ' This also runs when a page fails partway, and streams for pages not yet
                    ' reached are still Nothing.
                    For Each imageStream In imageStreams
                        If imageStream IsNot Nothing Then
                            imageStream.Close()
                            imageStream.Dispose()
                        End If
                    Next
                End If
            End Try
        End Sub
    End Class
End Namespace
