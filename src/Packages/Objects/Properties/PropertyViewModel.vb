' Concrete property view model that takes all display values from PropertyViewModelBase, always
' reports a single row and does nothing on save.
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.Properties
Public Class PropertyViewModel
    Inherits PropertyViewModelBase

    Public Sub New(ByVal value As FObjectPropertyAdapterBase,
                   ByVal parent As IPropertyInfo)
        MyBase.New(value, parent)
    End Sub

    Public Overrides ReadOnly Property RowCount As Integer
        Get
            Return 1
        End Get
    End Property

    Protected Overrides Sub OnSave()
        ' Nothing here is editable, so there is nothing to write back.
        Return
    End Sub
End Class
End Namespace
