' Declares a WPF content control type that adds no members to ContentControl.
Imports System.Windows

Namespace Packages.Objects.ValueEditors

    Public Class ValueEditorContentControl
        Inherits System.Windows.Controls.ContentControl

    End Class

End Namespace
