' Stand-in for Infragistics.Windows.Controls (XamTabControl, TabItemEx), as the plain WPF tab controls.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.infragistics.com/xaml", "Infragistics.Windows.Controls")>

Namespace Infragistics.Windows.Controls

    Public Class XamTabControl
        Inherits System.Windows.Controls.TabControl
    End Class

    Public Class TabItemEx
        Inherits System.Windows.Controls.TabItem
    End Class

End Namespace
