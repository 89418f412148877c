Imports System.IO
Imports Xunit

Public Class ServerAndStartTests

    <Fact>
    Public Sub Probe()
        Dim m As New TestModel()
        Dim h As New LotSpec.Revit.IdleSolveHandler()
        h.Execute(m.UiApp)
    End Sub

    <Fact>
    Public Sub Probe2()
        Dim h As New LotSpec.Revit.Commands.LotSpecAvailability()
        Dim m As New TestModel()
        Assert.False(h.IsCommandAvailable(m.UiApp, Nothing))
    End Sub

    <Fact>
    Public Sub Probe3()
        Dim m As New TestModel()
        LotSpec.Revit.ServerTools.OnIdle(Nothing, EventArgs.Empty)
    End Sub
End Class
