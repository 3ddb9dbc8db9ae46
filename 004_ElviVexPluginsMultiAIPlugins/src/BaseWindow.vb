' Abstract MahApps Metro window base that provides a title-bar icon and applies shared window
' settings in its constructor.
Imports System.Threading.Thread

Public MustInherit Class BaseWindow
    Inherits MahApps.Metro.Controls.MetroWindow

    Public ReadOnly Property FormIcon() As System.Windows.Media.Imaging.BitmapFrame
        Get
            ' A Static local in an instance property is kept per window, so each window builds its
            ' BitmapFrame once, on first access, from a pack URI into this assembly's resources.
            Static _formIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
            If _formIcon Is Nothing Then
                Dim iconUri As New System.Uri("pack://application:,,,/ElviVex.Plugins.MultiAIPlugins;component/Common/Resources/TitleBarIcon_Orange.png", System.UriKind.RelativeOrAbsolute)
                _formIcon = System.Windows.Media.Imaging.BitmapFrame.Create(iconUri)
            End If
            Return _formIcon
        End Get
    End Property

    Public Sub New()
        ' Makes UI resource lookups follow the thread's formatting culture.
        CurrentThread.CurrentUICulture = CurrentThread.CurrentCulture

        MyBase.TitleCharacterCasing = System.Windows.Controls.CharacterCasing.Normal
        MyBase.UseLayoutRounding = True
        MyBase.BorderThickness = New Windows.Thickness(1)
        MyBase.WindowTransitionsEnabled = False
    End Sub
End Class
