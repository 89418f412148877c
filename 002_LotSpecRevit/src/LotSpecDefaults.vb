' Finds the lotspec.xml path for a Revit document and holds shared constants and small helpers for
' display lists and number formatting. GetLotSpecXML chooses the folder. For cloud models it joins
' an app-level workspace root with a project folder stored on the document. For workshared models
' it uses the central model's folder, and otherwise the document's own folder. GetProjectDir(doc)
' builds on that path, and GetLotSpecXML returns an empty string on every failure path.
Imports System.IO
Imports Autodesk.Revit.DB
Imports LotSpec.Models.AutoDim
Imports LotSpec.Revit.Models

Public Module LotSpecDefaults
    Public DefaultPrimarySolveViewName As String = "*LotSpec Solve*"
    Public EditOptionsPaletteId As String = "{7DC8BDC3-769B-4C09-98AE-CE480F222995}"
    Public QuickSheetsPaletteId As String = "{f70319dd-3462-4f3b-b6c2-618ede4c1e83}"
    Public ServerPaletteId As String = "{51D82FE2-B8C6-4A47-9B89-A12770BB093F}"

    Public Function GetProjectDir(doc As Document) As DirectoryInfo
        Dim lotSpecXML = GetLotSpecXML(doc)
        Dim fi As FileInfo = New FileInfo(lotSpecXML)
        GetProjectDir = fi.Directory
    End Function

    Public Function GetProjectDir(path As String) As DirectoryInfo
        Dim fi As FileInfo = New FileInfo(path)
        GetProjectDir = fi.Directory
    End Function

    ''' <summary>
    ''' A non-empty result means only that a folder was found; the file itself is never checked for
    ''' existence.
    ''' </summary>
    Public Function GetLotSpecXML(doc As Document) As String
        If (doc IsNot Nothing AndAlso Not String.IsNullOrEmpty(doc.PathName)) Then
            Dim cpFullpath As String = ""
            Dim revitPath As String
            If doc.IsModelInCloud Then
                Dim workLocUncRoot = SettingTools.GetAppSetting("WorkspaceLocation")
                Dim projFolder = SettingTools.GetGeneralProjectSetting(doc, MySchemas.LotSpecProjectFolderSchema(), False)
                If (String.IsNullOrEmpty(workLocUncRoot) OrElse String.IsNullOrEmpty(projFolder)) Then
                    Return ""
                End If
                Try
                    ' The two settings are joined with no separator, so one of them must supply
                    ' it: "\\srv\work\" and "Proj1" give "\\srv\work\Proj1\lotspec.xml".
                    cpFullpath = Path.GetFullPath(workLocUncRoot & projFolder) & "\lotspec.xml"
                    Dim fi As FileInfo = New FileInfo(cpFullpath)
                    ' Only the folder must exist here; a missing lotspec.xml still returns the
                    ' path.
                    If fi.Directory.Exists Then
                        Return cpFullpath
                    Else
                        Return ""
                    End If
                Catch sex As Exception
                    Return ""
                End Try
            Else
                If doc.IsWorkshared Then
                    Dim central As ModelPath = doc.GetWorksharingCentralModelPath
                    ' An empty central path means no central model location is available, so no
                    ' folder can be derived.
                    If central.Empty Then
                        Return ""
                    End If
                    revitPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(central)
                Else 'assume a single user environment
                    revitPath = doc.PathName
                End If
                Try
                    Dim fi As FileInfo = New FileInfo(revitPath)
                    Dim centralPath = fi.DirectoryName
                    GetLotSpecXML = centralPath & "\lotspec.xml"
                Catch esx As Exception
                    Return ""
                End Try
            End If
        Else
            Return ""
        End If
    End Function

    Public Function GetIntAutoDimWallModes() As List(Of EnumModel)
        Dim allWallModes As New List(Of EnumModel)
        ' Each enum member becomes one entry, named after the member, with its integer value.
        For Each ty As IntAutoDimWallMode In [Enum].GetValues(GetType(IntAutoDimWallMode))
            allWallModes.Add(New EnumModel(ty.ToString(), CType(ty, Integer)))
        Next

        ' Values 3, 2 and 1 get readable labels; any other value keeps its enum member name.
        For Each enmodel As EnumModel In allWallModes
            If (enmodel.Value = 3) Then
                enmodel.Name = "Exterior Only"
            ElseIf (enmodel.Value = 2) Then
                enmodel.Name = "Interior Only"
            ElseIf (enmodel.Value = 1) Then
                enmodel.Name = "Both Sides"
            End If
        Next

        Return allWallModes
    End Function

    ''' <summary>
    ''' Uses the "N" format, which applies current-culture group separators: "1234.5" with 2 places
    ''' gives "1,234.50" in en-US. Empty or unparsable input formats 1 instead, giving "1.00".
    ''' </summary>
    Public Function FormatStringToDecimal(val As String, NumPlaces As Integer) As String
        If String.IsNullOrEmpty(val) Then
            val = String.Format("{0:N" & NumPlaces & "}", 1)
        Else
            Dim nVal As Double
            Try
                nVal = CDbl(val)
                val = String.Format("{0:N" & NumPlaces & "}", nVal)
            Catch ex1 As Exception
                val = String.Format("{0:N" & NumPlaces & "}", 1)
            End Try
        End If
        Return val
    End Function
End Module
