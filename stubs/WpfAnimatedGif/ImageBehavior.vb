' Stand-in for WpfAnimatedGif (WpfAnimatedGif.dll): the ImageBehavior attached property that the add-ins touch to load the assembly.
Imports System.Windows

Namespace WpfAnimatedGif

    Public NotInheritable Class ImageBehavior
        Public Shared ReadOnly AutoStartProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("AutoStart", GetType(Boolean), GetType(ImageBehavior), New PropertyMetadata(True))
    End Class

End Namespace
