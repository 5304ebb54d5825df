' Stand-in for the WPF-UI controls library (not served here): only the two controls
' that MainWindow.xaml uses, as plain WPF controls under WPF-UI's xmlns.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.lepo.co/wpfui/2022/xaml", "Wpf.Ui.Controls")>

Namespace Controls
    Public Class TextBox
        Inherits System.Windows.Controls.TextBox
    End Class

    Public Class Button
        Inherits System.Windows.Controls.Button
    End Class
End Namespace
