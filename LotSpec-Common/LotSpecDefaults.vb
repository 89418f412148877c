''' <summary>
''' Folder and file names of a LotSpec project.
''' </summary>
Public Module LotSpecDefaults
    ''' <summary>Folder under the project for solved models.</summary>
    Public SolvedCategory As String = "SOLVED"
    ''' <summary>Suffix of a solved model's name: "House" solves to "House-SOLVED.rvt".</summary>
    Public SolvedExtension As String = "-SOLVED"
    ''' <summary>Folder under the project with one folder per option-set code.</summary>
    Public OptionSetsCategory As String = "OptionSets"
    ''' <summary>Folder under the project for the X-Ray output of option sets.</summary>
    Public OptionSetsXrayCategory As String = "OptionSetsXRAY"
End Module
