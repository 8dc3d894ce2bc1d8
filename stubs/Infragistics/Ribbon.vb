' Stand-in for Infragistics.Windows.Ribbon (XamRibbonWindow, RibbonWindowContentHost, XamRibbon,
' ApplicationMenu, RibbonTabItem, RibbonGroup and the ribbon tools), as thin classes over the
' framework's System.Windows.Controls.Ribbon and plain WPF controls.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports WpfRibbon = System.Windows.Controls.Ribbon

<Assembly: System.Windows.Markup.XmlnsDefinition("http://infragistics.com/Ribbon", "Infragistics.Windows.Ribbon")>

Namespace Infragistics.Windows.Ribbon

    ''' <summary>The main window: a plain Window that holds a RibbonWindowContentHost.</summary>
    Public Class XamRibbonWindow
        Inherits Window
    End Class

    ''' <summary>Shows the Ribbon at the top, the StatusBar at the bottom and the Content between them.</summary>
    Public Class RibbonWindowContentHost
        Inherits ContentControl

        Public Shared ReadOnly RibbonProperty As DependencyProperty = DependencyProperty.Register("Ribbon", GetType(XamRibbon), GetType(RibbonWindowContentHost))
        Public Shared ReadOnly StatusBarProperty As DependencyProperty = DependencyProperty.Register("StatusBar", GetType(Object), GetType(RibbonWindowContentHost))

        Public Property Ribbon As XamRibbon
            Get
                Return DirectCast(GetValue(RibbonProperty), XamRibbon)
            End Get
            Set(value As XamRibbon)
                SetValue(RibbonProperty, value)
            End Set
        End Property

        Public Property StatusBar As Object
            Get
                Return GetValue(StatusBarProperty)
            End Get
            Set(value As Object)
                SetValue(StatusBarProperty, value)
            End Set
        End Property

        Public Sub New()
            Dim dock As New FrameworkElementFactory(GetType(DockPanel))
            dock.AppendChild(Part("Ribbon", System.Windows.Controls.Dock.Top))
            dock.AppendChild(Part("StatusBar", System.Windows.Controls.Dock.Bottom))
            dock.AppendChild(Part("Content", Nothing))
            Template = New ControlTemplate(GetType(RibbonWindowContentHost)) With {.VisualTree = dock}
        End Sub

        Private Shared Function Part(propertyName As String, dockTo As Dock?) As FrameworkElementFactory
            Dim presenter As New FrameworkElementFactory(GetType(ContentPresenter))
            presenter.SetBinding(ContentPresenter.ContentProperty, New Binding(propertyName) With {.RelativeSource = RelativeSource.TemplatedParent})
            If dockTo.HasValue Then presenter.SetValue(DockPanel.DockProperty, dockTo.Value)
            Return presenter
        End Function
    End Class

    ''' <summary>The ribbon. Its Tabs are its items; ApplicationMenu is the framework ribbon's own.</summary>
    Public Class XamRibbon
        Inherits WpfRibbon.Ribbon

        Public ReadOnly Property Tabs As ItemCollection
            Get
                Return Items
            End Get
        End Property
    End Class

    ''' <summary>The application menu; its items are ButtonTools. A click on one closes the menu.</summary>
    Public Class ApplicationMenu
        Inherits WpfRibbon.RibbonApplicationMenu

        Public Sub New()
            Me.AddHandler(Primitives.ButtonBase.ClickEvent, New RoutedEventHandler(Sub() IsDropDownOpen = False))
        End Sub
    End Class

    ''' <summary>A ribbon tab; its items are RibbonGroups.</summary>
    Public Class RibbonTabItem
        Inherits WpfRibbon.RibbonTab

        Public ReadOnly Property RibbonGroups As IEnumerable(Of RibbonGroup)
            Get
                Return Items.OfType(Of RibbonGroup)()
            End Get
        End Property
    End Class

    Public Class RibbonGroup
        Inherits WpfRibbon.RibbonGroup
    End Class

    Public Class ButtonTool
        Inherits WpfRibbon.RibbonButton
    End Class

    Public Class CheckBoxTool
        Inherits WpfRibbon.RibbonCheckBox
    End Class

    Public Class RadioButtonTool
        Inherits WpfRibbon.RibbonRadioButton
    End Class

    ''' <summary>An editable combo box that shows NullText, greyed, while it is empty.</summary>
    Public Class ComboEditorTool
        Inherits ComboBox

        Public Shared ReadOnly NullTextProperty As DependencyProperty = DependencyProperty.Register("NullText", GetType(String), GetType(ComboEditorTool),
            New PropertyMetadata(String.Empty, Sub(d, e) DirectCast(d, ComboEditorTool).ShowNullText()))

        Public Property NullText As String
            Get
                Return CStr(GetValue(NullTextProperty))
            End Get
            Set(value As String)
                SetValue(NullTextProperty, value)
            End Set
        End Property

        Public Sub New()
            IsEditable = True
            AddHandler Loaded, Sub() ShowNullText()
        End Sub

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property Is TextProperty Then ShowNullText()
        End Sub

        ' The hint is painted as the background of the empty box and removed once there is text.
        Private Sub ShowNullText()
            If String.IsNullOrEmpty(Text) AndAlso Not String.IsNullOrEmpty(NullText) Then
                Dim hint As New TextBlock With {.Text = NullText, .Foreground = Brushes.Gray, .Margin = New Thickness(3, 0, 0, 0)}
                Background = New VisualBrush(hint) With {.Stretch = Stretch.None, .AlignmentX = AlignmentX.Left}
            Else
                ClearValue(BackgroundProperty)
            End If
        End Sub
    End Class

End Namespace
