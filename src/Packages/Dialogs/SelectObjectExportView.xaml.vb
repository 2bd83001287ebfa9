' Code-behind for the export grid: each time a row becomes selected, including a preset one, it is
' scrolled into view.
Imports System.Windows

Namespace Packages.Dialogs
  Public Class SelectObjectExportView

    Private Sub DataGrid_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
      Dim grid = TryCast(sender, Controls.DataGrid)
      If grid IsNot Nothing _
      AndAlso grid.SelectedItem IsNot Nothing Then
        _datagrid.ScrollIntoView(grid.SelectedItem)
      End If
    End Sub

  End Class
End Namespace
