' Declares a WPF user control type that adds no members beyond UserControl.
Imports System.Windows.Controls

Namespace Packages.Objects.ValueEditors.Structures

    Public Class UnknownDataView
        Inherits UserControl

    End Class

End Namespace
