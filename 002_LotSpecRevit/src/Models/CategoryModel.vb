Imports System.Windows
Imports Autodesk.Revit.DB

Namespace Models

    ' ********************************************************************************
    Public Class CategoryModel
        Inherits DependencyObject


        ' *  PROPERTY DECLARATIONS
        ' ********************************************************************************

        Public Shared CategoryProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Category), GetType(Category), GetType(CategoryModel))

        ''' <summary>
        ''' IsChecked is registered without metadata, so its default is False until the constructor
        ''' sets it. WPF bindings read and write the value through this field with GetValue and
        ''' SetValue, not through the IsChecked wrapper, so logic added to the wrapper is skipped
        ''' when the UI changes the value.
        ''' </summary>
        Public Shared IsCheckedProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(IsChecked), GetType(Boolean), GetType(CategoryModel))

        ''' <summary>
        ''' NameOf keeps the registered name in step with the property, so bindings that use the
        ''' name still resolve after a rename.
        ''' </summary>
        Public Shared NameProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Name), GetType(String), GetType(CategoryModel))


        ' *  PROPERTIES
        ' ********************************************************************************

        Public Property Category() As Category
            Get
                ' GetValue returns Object, which is converted implicitly to Category on return.
                ' The value is Nothing until it is set.
                Return GetValue(CategoryProperty)
            End Get
            Set(value As Category)
                ' SetValue notifies bound targets of the change.
                SetValue(CategoryProperty, value)
            End Set
        End Property

        Public Property IsChecked() As Boolean
            Get
                ' The stored value is a boxed Boolean, which unboxes on return.
                Return GetValue(IsCheckedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        Public Property Name() As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(value As String)
                SetValue(NameProperty, value)
            End Set
        End Property


        ' ********************************************************************************
        Public Sub New(_Cat As Category, Optional _IsChecked As Boolean = True)
            ' A Nothing category is allowed; Name is then empty rather than Nothing.
            Category = _Cat
            ' Entries start checked unless the caller passes False.
            IsChecked = _IsChecked
            ' The check comes first because reading Name on a Nothing category would throw.
            If _Cat IsNot Nothing Then
                ' Name is copied once and does not follow later renames of the category.
                Name = _Cat.Name
            Else
                Name = ""
            End If
        End Sub

    End Class

End Namespace
