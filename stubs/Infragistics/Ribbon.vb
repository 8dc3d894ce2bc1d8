' Stand-in for Infragistics.Windows.Ribbon (XamRibbonWindow, RibbonWindowContentHost, XamRibbon,
' ApplicationMenu, RibbonTabItem, RibbonGroup and the ribbon tools), as thin classes over the
' framework's System.Windows.Controls.Ribbon and plain WPF controls.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports WpfRibbon = System.Windows.Controls.Ribbon

<Assembly: System.Windows.Markup.XmlnsDefinition("http://infragistics.com/Ribbon", "Infragistics.Windows.Ribbon")>

Namespace Infragistics.Windows.Ribbon

    ''' <summary>The main window: a plain Window that holds a RibbonWindowContentHost.</summary>
    Public Class XamRibbonWindow
        Inherits Window
    End Class

    ''' <summary>Lays out the Ribbon at the top, the StatusBar at the bottom and the content between them.</summary>
    Public Class RibbonWindowContentHost
        Inherits DockPanel

        Private _Ribbon As XamRibbon
        Private _StatusBar As UIElement

        Public Property Ribbon As XamRibbon
            Get
                Return _Ribbon
            End Get
            Set(value As XamRibbon)
                _Ribbon = value
                DockChild(value, System.Windows.Controls.Dock.Top)
            End Set
        End Property

        Public Property StatusBar As UIElement
            Get
                Return _StatusBar
            End Get
            Set(value As UIElement)
                _StatusBar = value
                DockChild(value, System.Windows.Controls.Dock.Bottom)
            End Set
        End Property

        ' Docked children go first, so the content, added last, fills the space left between them.
        Private Sub DockChild(element As UIElement, side As Dock)
            SetDock(element, side)
            Children.Insert(0, element)
        End Sub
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

        Public Shared ReadOnly NullTextProperty As DependencyProperty = DependencyProperty.Register("NullText", GetType(String), GetType(ComboEditorTool), New PropertyMetadata(String.Empty))

        Private _Hint As NullTextAdorner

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
            AddHandler Loaded, Sub()
                                   If _Hint IsNot Nothing Then Return
                                   _Hint = New NullTextAdorner(Me)
                                   AdornerLayer.GetAdornerLayer(Me)?.Add(_Hint)
                               End Sub
        End Sub

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If (e.Property Is TextProperty OrElse e.Property Is NullTextProperty) AndAlso _Hint IsNot Nothing Then _Hint.InvalidateVisual()
        End Sub

        ' Drawn above the box, whose own template would hide anything painted beneath its text.
        Private Class NullTextAdorner
            Inherits Adorner

            Public Sub New(box As ComboEditorTool)
                MyBase.New(box)
                IsHitTestVisible = False
            End Sub

            Protected Overrides Sub OnRender(dc As DrawingContext)
                Dim box = DirectCast(AdornedElement, ComboEditorTool)
                If Not String.IsNullOrEmpty(box.Text) OrElse String.IsNullOrEmpty(box.NullText) Then Return
                Dim hint As New FormattedText(box.NullText, Globalization.CultureInfo.CurrentCulture, box.FlowDirection,
                                              New Typeface(box.FontFamily, box.FontStyle, box.FontWeight, box.FontStretch), box.FontSize, Brushes.Gray,
                                              VisualTreeHelper.GetDpi(box).PixelsPerDip)
                dc.DrawText(hint, New Point(box.Padding.Left + 3, (box.ActualHeight - hint.Height) / 2))
            End Sub
        End Class
    End Class

End Namespace
