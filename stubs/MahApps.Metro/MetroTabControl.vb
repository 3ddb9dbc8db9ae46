' Stand-in for MahApps.Metro's MetroTabControl and MetroTabItem: the plain WPF TabControl and TabItem.
Imports System.Windows.Controls

Namespace MahApps.Metro.Controls

    Public Class MetroTabControl
        Inherits TabControl
    End Class

    Public Class MetroTabItem
        Inherits TabItem
    End Class

End Namespace
