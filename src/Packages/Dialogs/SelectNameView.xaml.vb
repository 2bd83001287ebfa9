' Keeps the grid's selected row scrolled into view; the null-conditional check covers a missing
' grid or cleared selection.
Imports System.Windows.Controls

Namespace Packages.Dialogs
Public Class SelectNameView
    Private Sub _datagrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _datagrid?.SelectedItem IsNot Nothing Then
            _datagrid.ScrollIntoView(_datagrid.SelectedItem)
        End If
    End Sub
End Class
End Namespace
