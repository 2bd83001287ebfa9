' Base for editable object data: it tracks a dirty flag and a size difference with change
' notification. Save runs the subclass's OnSave only while the item is dirty.
Imports UPK.Presentation

Namespace Packages.Objects

Public MustInherit Class EditableObjectDataViewModelBase
    Inherits ViewModelBase

    Private _isDirty As Boolean
    Private _sizeDiff As Integer

    Public MustOverride ReadOnly Property DataType As String
    Public MustOverride ReadOnly Property RowCount As Integer

    Public Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
        Set
            If Value <> _isDirty Then
                _isDirty = Value

                OnPropertyChanged(NameOf(IsDirty))
            End If
        End Set
    End Property

    Public Property SizeDiff As Integer
        Get
            Return _sizeDiff
        End Get
        Set
            If Value <> _sizeDiff Then
                _sizeDiff = Value

                OnPropertyChanged(NameOf(SizeDiff))
            End If
        End Set
    End Property

    Protected MustOverride Sub OnSave()

    ''' <summary>
    ''' Calling Save on a clean item does nothing. The flag clears only after OnSave returns, so an
    ''' exception leaves the item dirty.
    ''' </summary>
    Public Sub Save()
        If IsDirty Then
            OnSave()

            IsDirty = False
        End If
    End Sub

End Class

End Namespace
