Imports System.IO
Imports System.Runtime.CompilerServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Xunit

' One Revit session at a time: UIApplication.Current and the add-ins' .dll.config files are shared.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A model saved as Plan.rvt in a fresh temp folder, with the example lotspec.xml (and its linked option
''' file) beside it, a level and a floor plan that is the active view, open in a Revit session as Revit
''' would hand it to a command.
''' </summary>
Public Class TestModel
    Public ReadOnly Dir As String
    Public ReadOnly UiApp As UIApplication
    Public ReadOnly Doc As Document
    Public ReadOnly Level As Level
    Public ReadOnly Plan As ViewPlan

    Public Sub New(Optional withLotSpec As Boolean = True)
        Dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "lotspec-" & Guid.NewGuid.ToString("N"))).FullName
        Dim app As New Autodesk.Revit.ApplicationServices.Application()
        UiApp = New UIApplication(app)
        UIApplication.Current = UiApp
        Doc = New Document(app)
        Doc.PathName = Path.Combine(Dir, "Plan.rvt")
        If withLotSpec Then
            For Each f In {"lotspec.xml", "options-common.xml"}
                File.Copy(DataFile(f), Path.Combine(Dir, f))
            Next
        End If
        Level = New Level(Doc, "Level 1", 0)
        Plan = New ViewPlan(Doc, ViewType.FloorPlan, Level, "Level 1")
        Doc.ActiveView = Plan
        UiApp.OpenAndActivateDocument(Doc.PathName)
    End Sub

    Public ReadOnly Property LotSpecFile As String
        Get
            Return Path.Combine(Dir, "lotspec.xml")
        End Get
    End Property

    ''' <summary>What Revit hands a command's Execute.</summary>
    Public ReadOnly Property CommandData As ExternalCommandData
        Get
            Return New ExternalCommandData With {.Application = UiApp}
        End Get
    End Property

    ''' <summary>Runs a command as Revit does and returns its result.</summary>
    Public Function Run(cmd As IExternalCommand) As Result
        Return cmd.Execute(CommandData, "", New ElementSet())
    End Function

    Public Shared Function DataFile(name As String, <CallerFilePath> Optional src As String = "") As String
        Return Path.Combine(Path.GetDirectoryName(src), "Data", name)
    End Function
End Class
