' Defines the Revit external commands behind the LotSpec options and option-label tools. Revit
' calls each class's Execute with the active document. Two commands collect elements, build option
' models through OptionTools and show a dialog: one for the Project Information property option
' and one for text-note options. The label commands all follow one pattern: open a named
' transaction, make a single OptionLabelTools call, and commit. Add commands pass a flag that is
' False everywhere except the error-label command. Delete commands pass a label schema and the
' active view.
Imports System.Windows.Interop
Imports System.Windows.Media.Animation
Imports Autodesk.Revit
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports System.Windows
Imports System.Linq
Imports LotSpec.Revit.Models
Imports LotSpec.Revit.Views
Imports LotSpec.Common
Imports LotSpec.Common.Models
Imports LotSpec.Revit.Utils

Namespace Commands
#Region "Option Definition"
    ''' <summary>
    ''' Manual transaction mode means Revit opens no transaction for this command, so every model
    ''' change must happen inside transactions started by the code it calls, here
    ''' OptionTools.SavePropertyOptions.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddEditProjectInfoPropertyOption
        Implements IExternalCommand
        ''' <summary>
        ''' Builds an editable property option for the project's single Project Information element,
        ''' shows it in a modal dialog and saves it only when the user confirms; the command reports
        ''' success either way.
        ''' </summary>
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            ' The UIApplication is kept for its main window handle, which becomes the dialog's
            ' owner below.
            Dim uiapp As UIApplication = commandData.Application
            Dim app As ApplicationServices.Application = commandData.Application.Application
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            ' Get Project Information element
            Dim opt As PropertyOpt = OptionTools.GetPropertyOption(doc, doc.ProjectInformation, True)
            ' The Project Information element is appended to the option's element list, and that
            ' list's count later becomes the dialog's SelElemCount.
            opt.Elems.Add(doc.ProjectInformation)

            ' The option is prepared before the dialog receives it, so the dialog starts from
            ' prepared data rather than the raw model.
            opt.PrepareForEdit(doc)

            ' The dialog is created for the active view, although the option it edits belongs to
            ' Project Information rather than to that view.
            Dim addeditop As New EditPropertyOpt(doc.ActiveView)
            addeditop.EditOpt = opt
            ' A second option is fetched for the same element, this time with the flag False, and
            ' prepared the same way. It gives the dialog a separate baseline to set beside the
            ' edited copy.
            addeditop.OriginalOpt = OptionTools.GetPropertyOption(doc, opt.Elem, False)
            addeditop.OriginalOpt.PrepareForEdit(doc)
            ' The option's first condition becomes the selected condition when the dialog opens.
            addeditop.EditOpt.SelCond = opt.Conditions.Item(0)
            ' For this command the count reflects the Project Information element appended above.
            addeditop.SelElemCount = opt.Elems.Count
            ' Modal use means ShowDialog blocks Execute until the user closes the window, so the
            ' save below runs inside this command call.
            addeditop.IsModalDialog = True
            addeditop.Title = "Property Option - Project Information"
            ' Marks the edited option as not being the active view's own property option.
            addeditop.IsActiveViewPropertyOpt = False
            ' Passes the LotSpec XML location resolved for this document so the dialog can read
            ' project settings from it.
            addeditop.lspecFile = LotSpecDefaults.GetLotSpecXML(doc)
            ' WPF windows cannot take a Win32 owner directly, so WindowInteropHelper assigns
            ' Revit's main window handle as owner. The dialog then stays above Revit and is not
            ' left behind it.
            Dim helper As New Windows.Interop.WindowInteropHelper(addeditop)
            helper.Owner = uiapp.MainWindowHandle
            ' ShowDialog returns a nullable Boolean: True only when the dialog sets DialogResult
            ' True. False or Nothing from cancelling or closing fails this test, and nothing is
            ' saved.
            If addeditop.ShowDialog() = True Then
                ' Saves EditOpt as the dialog leaves it; this is the object assigned above unless
                ' the dialog replaced it.
                OptionTools.SavePropertyOptions(doc, addeditop.EditOpt)
            End If

            ' Succeeded is returned whether the user saved or cancelled.
            Return Result.Succeeded
        End Function
    End Class

    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddEditTextOption
        Implements IExternalCommand

        ''' <summary>
        ''' Finds the text notes to work on, using the current selection first and a pick prompt
        ''' second. It then opens the edit dialog when they share one text option, or the selection
        ''' dialog otherwise.
        ''' </summary>
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            ' A UIDocument wrapping the active document supplies the selection and view refresh
            ' used below.
            Dim uiDocument = New UIDocument(doc)

            ' Takes only text notes from what is already selected in the active view, so a mixed
            ' selection still counts if it holds at least one note.
            Dim selectedTextNotes As List(Of Element) = ProjectTools.GetSelectionFromActiveView(uiDocument, BuiltInCategory.OST_TextNotes)

            ' The user is prompted only when the existing selection held no text notes.
            If selectedTextNotes.Count < 1 Then
                ' SelTextOptionFilter limits what can be picked during the prompt.
                selectedTextNotes = UserInput.SelectElems(uiDocument, New SelTextOptionFilter(), "Select Text Note(s) to Add/Edit Text Option", False)
            End If

            ' Both a Nothing result and an empty list end the command as Cancelled, so no dialog
            ' opens.
            If selectedTextNotes Is Nothing OrElse selectedTextNotes.Count < 1 Then Return Result.Cancelled

            ' For example, three notes sharing one text option give a one-item list, while three
            ' notes spread over two options give two items.
            Dim distinctTextOptions As List(Of TextOpt) = OptionTools.GetDistinctTextOptions(doc, selectedTextNotes)
            ' Exactly one distinct option goes straight to its edit dialog. Zero or several
            ' options fall through to the selection dialog.
            If distinctTextOptions.Count = 1 Then
                ' The ids of every gathered note are collected so they can be shown as Revit's
                ' selection.
                Dim selectedIds As List(Of ElementId) = New List(Of ElementId)
                For Each e As Element In selectedTextNotes
                    selectedIds.Add(e.Id)
                Next
                ' SetElementIds replaces the current selection, so after a pick prompt the user
                ' still sees which notes the edit covers.
                uiDocument.Selection.SetElementIds(selectedIds)
                ' Refreshing redraws the view so the new selection highlight shows before the
                ' dialog appears.
                uiDocument.RefreshActiveView()
                ' The dialog is opened through the shared application instance with the single
                ' option found.
                ExtApp.thisApp.ShowEditTextOptDialog(commandData.Application, distinctTextOptions(0))

            Else
                ' The selection dialog receives every distinct option and the number of notes
                ' picked; with three notes and two options it receives two options and the count
                ' 3.
                ExtApp.thisApp.ShowSelTextOptDialog(commandData.Application, distinctTextOptions, selectedTextNotes.Count)
            End If

            ' Succeeded is returned as soon as the dialog call returns.
            Return Result.Succeeded
        End Function
    End Class

    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class MatchInPlaceOptions
        Implements IExternalCommand

        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document

            Dim uiDocument = New UIDocument(doc)

            Return Result.Succeeded
        End Function
    End Class
#End Region

#Region "Option Label Commands"
    ''' <summary>
    ''' Adds object option labels through OptionLabelTools inside one undoable transaction.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddObjectOptionLabels
        Implements IExternalCommand
        ''' <summary>
        ''' The named transaction wraps the whole label pass, so it appears as one entry in Revit's
        ''' undo list.
        ''' </summary>
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            ' The Using block disposes the transaction; if the call below throws before Commit,
            ' Revit rolls back the started but uncommitted transaction and leaves no partial
            ' labels.
            Using transaction As New Transaction(doc, "Add Object Option Labels")
                transaction.Start()

                ' The False flag is what separates this pass from the error-label pass, which
                ' calls a related routine with True.
                OptionLabelTools.AddAllObjectOptionLabels(doc, False)

                ' Commit must run before the Using block ends, or the labels added above are
                ' rolled back.
                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Deletes object option labels using the same transaction pattern as the add commands.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class DeleteObjectOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Delete Object Option Labels")
                transaction.Start()

                ' The schema selects which kind of label is removed, and the active view is passed
                ' along as the view to work in.
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.ObjectOptionLabelSchema(), doc.ActiveView)

                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Adds property option labels in one committed transaction.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddPropertyOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Add Property Option Labels")
                transaction.Start()

                ' Same False flag as the other add commands.
                OptionLabelTools.AddAllPropertyOptionLabels(doc, False)

                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Removes property option labels identified by their schema.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class DeletePropertyOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Delete Property Option Labels")
                transaction.Start()
                ' Passing a different schema from the other delete commands is what limits this
                ' call to property option labels.
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.PropertyOptionLabelSchema(), doc.ActiveView)
                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Adds text option labels in one committed transaction.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddTextOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Add Text Option Labels")
                transaction.Start()
                ' Adds labels for text options with the flag False.
                OptionLabelTools.AddAllTextOptionLabels(doc, False)
                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Removes text option labels identified by their schema.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class DeleteTextOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Delete Text Option Labels")
                transaction.Start()

                ' Only labels matching the text-option schema are targeted, with the active view
                ' as the view argument.
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.TextOptionLabelSchema(), doc.ActiveView)

                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class
    ''' <summary>
    ''' Adds transform option labels in one committed transaction.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddTransformOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Add Property Option Labels")
                transaction.Start()
                ' Adds labels for transform options with the flag False.
                OptionLabelTools.AddAllTransformOptionLabels(doc, False)
                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class
    ''' <summary>
    ''' Removes transform option labels identified by their schema.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class DeleteTransformOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Delete Transform Option Labels")
                transaction.Start()
                ' Removal is limited to the transform-option label schema, with the active view as
                ' the view argument.
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.TransformOptionLabelSchema(), doc.ActiveView)
                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Adds exterior opening auto-dimension labels in one committed transaction.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddExtOpeningAutoDimLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Add Exterior Opening Auto Dim Labels")
                transaction.Start()
                ' Adds labels for exterior openings with the flag False.
                OptionLabelTools.AddAllExtOpeningAutoDimLabels(doc, False)
                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class
    ''' <summary>
    ''' Removes exterior opening auto-dimension labels identified by their schema.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class DeleteExtOpeningAutoDimLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Delete Exterior Opening Auto Dim Labels")
                transaction.Start()
                ' Only labels matching the exterior opening schema are targeted.
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.ExtOpeningAutoDimLabelSchema(), doc.ActiveView)
                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Adds interior auto-dimension wall override labels in one committed transaction.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddIntAutoDimWallOverrideLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Add Interior Auto Dimension Wall Override Labels")
                transaction.Start()
                ' Adds the wall override labels with the flag False.
                OptionLabelTools.AddAllIntAutoDimWallOverrideLabels(doc, False)
                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class
    ''' <summary>
    ''' Removes interior auto-dimension wall override labels identified by their schema.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class DeleteIntAutoDimWallOverrideLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Delete Interior Auto Dimension Wall Override Labels")
                transaction.Start()
                ' Only labels matching the wall override schema are targeted.
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.IntAutoDimWallOverrideLabelSchema(), doc.ActiveView)
                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Adds interior auto-dimension line labels in one committed transaction.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddIntAutoDimLineLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Add Interior Auto Dimension Line Labels")
                transaction.Start()
                ' Adds the line labels with the flag False.
                OptionLabelTools.AddAllIntAutoDimLineLabels(doc, False)
                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class
    ''' <summary>
    ''' Removes interior auto-dimension line labels identified by their schema.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class DeleteIntAutoDimLineLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Delete Interior Auto Dimension Line Labels")
                transaction.Start()
                ' Only labels matching the interior dimension line schema are targeted.
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.IntAutoDimLineLabelsSchema(), doc.ActiveView)
                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Adds every label kind handled by OptionLabelTools.AddAllOptionLabels in a single
    ''' transaction, so one undo removes them all.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddAllOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Dim LotSpecXmlFile As String = LotSpecDefaults.GetLotSpecXML(doc)
            Dim projSettings As ProjectSettings = LotSpecXml.GetProjectSettings(LotSpecXmlFile)

            Using transaction As New Transaction(doc, "Add All Option Labels")
                transaction.Start()

                ' With False this is the full label pass. The error-label command calls the same
                ' routine, differing only in this flag.
                OptionLabelTools.AddAllOptionLabels(doc, False)

                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Removes every label kind from one call inside one transaction.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class DeleteAllOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Delete All Option Labels")
                transaction.Start()

                ' No schema is passed, so the kinds removed are decided inside
                ' DeleteAllOptionLabels; only the active view is given.
                OptionLabelTools.DeleteAllOptionLabels(doc, doc.ActiveView)

                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class


    ''' <summary>
    ''' Runs the same all-labels routine as AddAllOptionLabels but with its flag set to True.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddErrorOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Dim LotSpecXmlFile As String = LotSpecDefaults.GetLotSpecXML(doc)
            Dim projSettings As ProjectSettings = LotSpecXml.GetProjectSettings(LotSpecXmlFile)

            Using transaction As New Transaction(doc, "Add Error Option Labels")
                transaction.Start()

                ' True is the only difference from the all-labels command, so any change to
                ' AddAllOptionLabels affects both commands.
                OptionLabelTools.AddAllOptionLabels(doc, True)

                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddEditLocationOption
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute

            Return Result.Succeeded
        End Function
    End Class

    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddLocationOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Add Location Option Labels")
                transaction.Start()

                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class DeleteLocationOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Delete Location Option Labels")
                transaction.Start()

                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Opens the scope box option dialog.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddEditScopeBoxOption
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            ' No transaction is opened here, so any model change made from the dialog must start
            ' its own transaction.
            ExtApp.thisApp.ShowScopeBoxOptDialog(commandData.Application)
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Adds scope box option labels in one committed transaction.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class AddScopeBoxOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Add Scope Box Option Labels")
                transaction.Start()

                ' Adds labels for scope box options with the flag False.
                OptionLabelTools.AddAllScopeBoxOptionLabels(doc, False)

                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class

    ''' <summary>
    ''' Removes scope box option labels identified by their schema.
    ''' </summary>
    <Transaction(TransactionMode.Manual)>
    <Regeneration(RegenerationOption.Manual)>
    Public Class DeleteScopeBoxOptionLabels
        Implements IExternalCommand
        Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
            Dim doc As Document = commandData.Application.ActiveUIDocument.Document
            Using transaction As New Transaction(doc, "Delete Scope Box Option Labels")
                transaction.Start()

                ' Only labels matching the scope box schema are targeted, with the active view as
                ' the view argument.
                OptionLabelTools.DeleteOptionLabels(doc, MySchemas.ScopeBoxOptionLabelSchema(), doc.ActiveView)

                transaction.Commit()
            End Using
            Return Result.Succeeded
        End Function
    End Class
#End Region

End Namespace
