' Stand-in for the Revit API (RevitAPI.dll): the exceptions the API throws.
Namespace Autodesk.Revit.Exceptions

    Public Class ApplicationException
        Inherits System.ApplicationException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ArgumentException
        Inherits ApplicationException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ArgumentNullException
        Inherits ArgumentException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ArgumentOutOfRangeException
        Inherits ArgumentException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ArgumentsInconsistentException
        Inherits ArgumentException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class FileArgumentAlreadyExistsException
        Inherits ArgumentException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class FileArgumentNotFoundException
        Inherits ArgumentException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class FileNotFoundException
        Inherits ApplicationException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class InvalidOperationException
        Inherits ApplicationException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>Thrown when the user cancels a pick.</summary>
    Public Class OperationCanceledException
        Inherits ApplicationException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
