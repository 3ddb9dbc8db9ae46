' Stand-in for MahApps.Metro's MetroWindow: a plain WPF Window with the two properties the plug-in's
' BaseWindow sets. The window keeps the system title bar, so neither property changes how it looks.
Imports System.Windows
Imports System.Windows.Controls

Namespace MahApps.Metro.Controls

    Public Class MetroWindow
        Inherits Window

        Public Shared ReadOnly TitleCharacterCasingProperty As DependencyProperty =
            DependencyProperty.Register("TitleCharacterCasing", GetType(CharacterCasing), GetType(MetroWindow), New PropertyMetadata(CharacterCasing.Upper))

        Public Shared ReadOnly WindowTransitionsEnabledProperty As DependencyProperty =
            DependencyProperty.Register("WindowTransitionsEnabled", GetType(Boolean), GetType(MetroWindow), New PropertyMetadata(True))

        ''' <summary>Casing of the title text.</summary>
        Public Property TitleCharacterCasing As CharacterCasing
            Get
                Return CType(GetValue(TitleCharacterCasingProperty), CharacterCasing)
            End Get
            Set(value As CharacterCasing)
                SetValue(TitleCharacterCasingProperty, value)
            End Set
        End Property

        ''' <summary>Whether the window's content plays a transition when it opens.</summary>
        Public Property WindowTransitionsEnabled As Boolean
            Get
                Return CBool(GetValue(WindowTransitionsEnabledProperty))
            End Get
            Set(value As Boolean)
                SetValue(WindowTransitionsEnabledProperty, value)
            End Set
        End Property
    End Class

End Namespace
