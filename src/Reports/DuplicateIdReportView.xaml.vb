' Declares a WPF user control type with no members beyond UserControl.
Imports System.Windows.Controls

Namespace Reports

    Public Class DuplicateIdReportView
        Inherits UserControl

    End Class

End Namespace
