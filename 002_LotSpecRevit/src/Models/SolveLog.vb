' Records one solve run as dependency properties a view can bind to: its type, project and output
' paths, user, chosen options, export and mirror flags, and the Revit and LotSpec failure messages
' gathered during it. The constructor stamps StartTime. UpdateSolveHistory later appends the whole
' record as one SolveLog element to an XML history file, reading the elapsed time from the clock
' at that moment. Revit failure descriptions pass through RemoveInvalidXmlChars before being
' written so the document can be saved.
Imports LotSpec.Common.Models
Imports System.Xml
Imports System.Windows
Imports System.Collections.ObjectModel

Namespace Models
Public Class SolveLog
    Inherits DependencyObject

    Public Shared FailedProperty As DependencyProperty = DependencyProperty.Register("Failed", GetType(Boolean), GetType(SolveLog))
    Public Property Failed As Boolean
        Get
            Return GetValue(FailedProperty)
        End Get
        Set(value As Boolean)
            SetValue(FailedProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Written to the history as its Int32 conversion, not by name.
    ''' </summary>
    Public Shared SolveTypeProperty As DependencyProperty = DependencyProperty.Register("SolveType", GetType(SolveRequest), GetType(SolveLog))
    Public Property SolveType As SolveRequest
        Get
            Return GetValue(SolveTypeProperty)
        End Get
        Set(value As SolveRequest)
            SetValue(SolveTypeProperty, value)
        End Set
    End Property
    Public Shared ProjectFileNameProperty As DependencyProperty = DependencyProperty.Register("ProjectFileName", GetType(String), GetType(SolveLog))
    Public Property ProjectFileName As String
        Get
            Return GetValue(ProjectFileNameProperty)
        End Get
        Set(value As String)
            SetValue(ProjectFileNameProperty, value)
        End Set
    End Property
    Public Shared SolvedFilePathProperty As DependencyProperty = DependencyProperty.Register("SolvedFilePath", GetType(String), GetType(SolveLog))
    Public Property SolvedFilePath As String
        Get
            Return GetValue(SolvedFilePathProperty)
        End Get
        Set(value As String)
            SetValue(SolvedFilePathProperty, value)
        End Set
    End Property
    Public Shared UserProperty As DependencyProperty = DependencyProperty.Register("User", GetType(String), GetType(SolveLog))
    Public Property User As String
        Get
            Return GetValue(UserProperty)
        End Get
        Set(value As String)
            SetValue(UserProperty, value)
        End Set
    End Property
    Public Shared LotSpecFailureMessagesProperty As DependencyProperty = DependencyProperty.Register("LotSpecFailureMessages", GetType(List(Of FailureMessage)), GetType(SolveLog))
    Public Property LotSpecFailureMessages As List(Of FailureMessage)
        Get
            Return GetValue(LotSpecFailureMessagesProperty)
        End Get
        Set(value As List(Of FailureMessage))
            SetValue(LotSpecFailureMessagesProperty, value)
        End Set
    End Property
    Public Shared RevitFailureMessagesProperty As DependencyProperty = DependencyProperty.Register("RevitFailureMessages", GetType(List(Of FailureMessageModel)), GetType(SolveLog))
    Public Property RevitFailureMessages As List(Of FailureMessageModel)
        Get
            Return GetValue(RevitFailureMessagesProperty)
        End Get
        Set(value As List(Of FailureMessageModel))
            SetValue(RevitFailureMessagesProperty, value)
        End Set
    End Property
    Public Shared StartTimeProperty As DependencyProperty = DependencyProperty.Register("StartTime", GetType(DateTime), GetType(SolveLog))
    Public Property StartTime As DateTime
        Get
            Return GetValue(StartTimeProperty)
        End Get
        Set(value As DateTime)
            SetValue(StartTimeProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' UpdateSolveHistory does not read FinishTime or SolveTime; it computes both from Date.Now
    ''' when it writes the entry.
    ''' </summary>
    Public Shared FinishTimeProperty As DependencyProperty = DependencyProperty.Register("FinishTime", GetType(DateTime), GetType(SolveLog))
    Public Property FinishTime As DateTime
        Get
            Return GetValue(FinishTimeProperty)
        End Get
        Set(value As DateTime)
            SetValue(FinishTimeProperty, value)
        End Set
    End Property
    Public Shared SolveTimeProperty As DependencyProperty = DependencyProperty.Register("SolveTime", GetType(Double), GetType(SolveLog))
    Public Property SolveTime As Double
        Get
            Return GetValue(SolveTimeProperty)
        End Get
        Set(value As Double)
            SetValue(SolveTimeProperty, value)
        End Set
    End Property
    Public Shared OptionSetProperty As DependencyProperty = DependencyProperty.Register("OptionSet", GetType(String), GetType(SolveLog))
    Public Property OptionSet As String
        Get
            Return GetValue(OptionSetProperty)
        End Get
        Set(value As String)
            SetValue(OptionSetProperty, value)
        End Set
    End Property
    Public Shared SelectedOptionsProperty As DependencyProperty = DependencyProperty.Register("SelectedOptions", GetType(ObservableCollection(Of OptSel)), GetType(SolveLog))
    Public Property SelectedOptions As ObservableCollection(Of OptSel)
        Get
            Return GetValue(SelectedOptionsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSel))
            SetValue(SelectedOptionsProperty, value)
        End Set
    End Property
    Public Shared ExportFBXProperty As DependencyProperty = DependencyProperty.Register("ExportFBX", GetType(Boolean), GetType(SolveLog))
    Public Property ExportFBX As Boolean
        Get
            Return GetValue(ExportFBXProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExportFBXProperty, value)
        End Set
    End Property
    Public Shared ExportIFCProperty As DependencyProperty = DependencyProperty.Register("ExportIFC", GetType(Boolean), GetType(SolveLog))
    Public Property ExportIFC As Boolean
        Get
            Return GetValue(ExportIFCProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExportIFCProperty, value)
        End Set
    End Property
    Public Shared ExportXrayProperty As DependencyProperty = DependencyProperty.Register("ExportXray", GetType(Boolean), GetType(SolveLog))
    Public Property ExportXray As Boolean
        Get
            Return GetValue(ExportXrayProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExportXrayProperty, value)
        End Set
    End Property
    Public Shared MirrorProperty As DependencyProperty = DependencyProperty.Register("Mirror", GetType(Boolean), GetType(SolveLog))
    Public Property Mirror As Boolean
        Get
            Return GetValue(MirrorProperty)
        End Get
        Set(value As Boolean)
            SetValue(MirrorProperty, value)
        End Set
    End Property
    Public Shared ExecuteRoutinesProperty As DependencyProperty = DependencyProperty.Register("ExecuteRoutines", GetType(Boolean), GetType(SolveLog))
    Public Property ExecuteRoutines As Boolean
        Get
            Return GetValue(ExecuteRoutinesProperty)
        End Get
        Set(value As Boolean)
            SetValue(ExecuteRoutinesProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Nullable so a bound checkbox can show an indeterminate state.
    ''' </summary>
    Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean?), GetType(SolveLog))
    Public Property IsChecked As Boolean?
        Get
            Return GetValue(IsCheckedProperty)
        End Get
        Set(value As Boolean?)
            SetValue(IsCheckedProperty, value)
        End Set
    End Property
    Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(SolveLog))
    Public Property IsSelected As Boolean
        Get
            Return GetValue(IsSelectedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' StartTime is taken here, so the logged solve time runs from construction to the
    ''' UpdateSolveHistory call. Strings start empty and collections start as empty lists, so the
    ''' serializer can iterate them and build attributes from them without meeting Nothing.
    ''' </summary>
    Sub New(_type As SolveRequest)
        SolveType = _type
        StartTime = Date.Now
        ProjectFileName = ""
        SolvedFilePath = ""
        User = ""
        SelectedOptions = New ObservableCollection(Of OptSel)
        RevitFailureMessages = New List(Of FailureMessageModel)
        LotSpecFailureMessages = New List(Of FailureMessage)
    End Sub

    ''' <summary>
    ''' Appends this log to the history file at _path. If the file does not exist, it is created
    ''' with a SolveHistory root; otherwise the entry goes under whatever root the existing file
    ''' has, and Save rewrites the whole file. Any exception is discarded, for example from an
    ''' unreadable or malformed file or a Nothing value handed to an XAttribute. The caller then
    ''' gets no signal and the entry is not added.
    ''' </summary>
    Sub UpdateSolveHistory(_path As String)
        Try
            Dim xDoc As New Xml.Linq.XDocument
            xDoc = Nothing
            If IO.File.Exists(_path) Then
                xDoc = Xml.Linq.XDocument.Load(_path)
            Else
                ' Encoding and standalone are passed as Nothing, so the declaration carries only
                ' the version.
                xDoc = New Xml.Linq.XDocument(New Xml.Linq.XDeclaration("1.0", Nothing, Nothing))
                xDoc.Add(New Xml.Linq.XElement("SolveHistory"))
            End If


            Dim _xLog As New Xml.Linq.XElement("SolveLog")
            ' XAttribute writes Boolean values through XmlConvert as lowercase true or false.
            _xLog.Add(New Xml.Linq.XAttribute("Failed", Failed))
            _xLog.Add(New Xml.Linq.XAttribute("ProjectFileName", ProjectFileName))
            _xLog.Add(New Xml.Linq.XAttribute("SolvedFilePath", SolvedFilePath))
            _xLog.Add(New Xml.Linq.XAttribute("User", User))
            ' Custom format with the month unpadded, a two-digit day and year, and 24-hour time;
            ' the / and : are replaced by the current culture's separators.
            _xLog.Add(New Xml.Linq.XAttribute("StartTime", StartTime.ToString("M/dd/yy HH:mm:ss")))
            _xLog.Add(New Xml.Linq.XAttribute("FinishTime", Date.Now.ToString("M/dd/yy HH:mm:ss")))
            ' Elapsed minutes rounded to two places: a start at 10:00:00 and a write at 10:03:30
            ' give 3.5. Date.Now is read again here, so the result can differ slightly from the
            ' FinishTime attribute above.
            _xLog.Add(New Xml.Linq.XAttribute("SolveTime", Math.Round((Date.Now - StartTime).TotalMinutes, 2)))
            _xLog.Add(New Xml.Linq.XAttribute("SolveType", Convert.ToInt32(SolveType)))
            _xLog.Add(New Xml.Linq.XAttribute("ExportFBX", ExportFBX))
            _xLog.Add(New Xml.Linq.XAttribute("ExportIFC", ExportIFC))
            _xLog.Add(New Xml.Linq.XAttribute("ExportXRAY", ExportXray))
            _xLog.Add(New Xml.Linq.XAttribute("Mirror", Mirror))
            _xLog.Add(New Xml.Linq.XAttribute("ExecuteSolveRoutines", ExecuteRoutines))
            ' OptionSet is the one string checked for Nothing, because XAttribute rejects a null
            ' value; the other strings rely on the constructor's empty defaults.
            If OptionSet IsNot Nothing Then _xLog.Add(New Xml.Linq.XAttribute("OptSet", OptionSet))

            Dim _xOSels As New Xml.Linq.XElement("OptSels")
            ' Sorted by Code so two runs with the same options produce identical OptSels, whatever
            ' order the options were chosen in.
            For Each os As OptSel In SelectedOptions.OrderBy(Function(osTmp) osTmp.Code).ToList
                Dim _xOSel As New Xml.Linq.XElement("OptSel", os.Code)
                _xOSels.Add(_xOSel)
            Next
            _xLog.Add(_xOSels)

            Dim _xRevitMessages As New Xml.Linq.XElement("RevitFailureMessages")
            For Each fm As FailureMessageModel In RevitFailureMessages
                ' The cleaned text is written back to the model, so the stripped characters are
                ' also gone from the in-memory message. Without this step, Save would throw on
                ' control characters and the catch would drop the entry.
                fm.Description = RemoveInvalidXmlChars(fm.Description)

                Dim _xRevitMessage As New Xml.Linq.XElement("FailureMessage")
                _xRevitMessage.Add(New Xml.Linq.XElement("Severity", fm.Severity.ToString))
                _xRevitMessage.Add(New Xml.Linq.XElement("DefaultResolution", fm.DefaultResolution))
                _xRevitMessage.Add(New Xml.Linq.XElement("Description", fm.Description))
                Dim _xFailEls As New Xml.Linq.XElement("FailingElements")
                ' Each id is read as Integer and becomes its own ElementId child; an empty id list
                ' still writes an empty FailingElements element.
                For Each _elId As Integer In fm.FailingElementIds
                    Dim _xFailEl As New Xml.Linq.XElement("ElementId", _elId)
                    _xFailEls.Add(_xFailEl)
                Next
                _xRevitMessage.Add(_xFailEls)
                Dim _xAddEls As New Xml.Linq.XElement("AdditionalElements")
                For Each _elId As Integer In fm.AdditionalElementIds
                    Dim _xAddEl As New Xml.Linq.XElement("ElementId", _elId)
                    _xAddEls.Add(_xAddEl)
                Next
                _xRevitMessage.Add(_xAddEls)
                _xRevitMessages.Add(_xRevitMessage)

            Next
            _xLog.Add(_xRevitMessages)

            ' Each LotSpec failure becomes a FailureMessage element with StackTrace and Message
            ' children. Both message lists use the same element name, and only the parent element
            ' tells them apart.
            Dim _xLotspecMessages As New Xml.Linq.XElement("LotSpecFailureMessages")
            For Each fm As FailureMessage In LotSpecFailureMessages
                Dim _xLotSpecMessage As New Xml.Linq.XElement("FailureMessage")
                _xLotSpecMessage.Add(New Xml.Linq.XElement("StackTrace", fm.StackTrace))
                _xLotSpecMessage.Add(New Xml.Linq.XElement("Message", fm.Message))
                _xLotspecMessages.Add(_xLotSpecMessage)
            Next
            _xLog.Add(_xLotspecMessages)

            ' Root is either the existing file's root or the new SolveHistory element, so entries
            ' accumulate in call order.
            xDoc.Root.Add(_xLog)
            xDoc.Save(_path)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Keeps each char for which XmlConvert.IsXmlChar is true: "A" + Chr(1) + "B" becomes "AB".
    ''' Surrogate halves fail that test one at a time, so characters outside the Basic Multilingual
    ''' Plane are removed as well. Nothing input throws, and UpdateSolveHistory's catch absorbs it.
    ''' </summary>
    Private Shared Function RemoveInvalidXmlChars(ByVal text As String) As String
        Dim validXmlChars = text.Where(Function(ch) XmlConvert.IsXmlChar(ch)).ToArray()
        Return New String(validXmlChars)
    End Function

    Private Shared Function IsValidXmlString(ByVal text As String) As Boolean
        Try
            XmlConvert.VerifyXmlChars(text)
            Return True
        Catch
            Return False
        End Try
    End Function

End Class
End Namespace
