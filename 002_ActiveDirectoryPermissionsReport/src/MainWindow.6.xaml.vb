Partial Public Class MainWindow
    Inherits Infragistics.Windows.Ribbon.XamRibbonWindow

End Class
