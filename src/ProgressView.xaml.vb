Imports System.Windows.Controls

''' <summary>
''' Declares a WPF user control type built on UserControl.
''' </summary>
Public Class ProgressView
    Inherits UserControl

End Class
