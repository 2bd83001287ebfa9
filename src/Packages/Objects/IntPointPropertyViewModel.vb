' Edits an integer point. The constructor copies X and Y from the adapter's value. The setters
' change them locally, marking the model dirty and notifying bindings only on a real change.
' DoSave writes both back together.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core

Namespace Packages.Objects
Public Class IntPointPropertyViewModel
    Inherits PropertyViewModelBase(Of FObjectPropertyAdapter(Of FIntPoint))

    Private _xValue As Integer
    Private _yValue As Integer

    Public Sub New(value As FObjectPropertyAdapter(Of FIntPoint))
        MyBase.New(value)
        _xValue = value.Value.X
        _yValue = value.Value.Y
    End Sub

    Public Property XValue() As Integer
        Get
            Return _xValue
        End Get
        Set(ByVal value As Integer)
            ' Setting an equal value returns early, so IsDirty stays unchanged.
            If value <> _xValue Then
                _xValue = value
                IsDirty = True
                OnPropertyChanged("XValue")
            End If
        End Set
    End Property

    Public Property YValue() As Integer
        Get
            Return _yValue
        End Get
        Set(ByVal value As Integer)
            If value <> _yValue Then
                _yValue = value
                IsDirty = True
                OnPropertyChanged("YValue")
            End If
        End Set
    End Property

    Public Overrides Sub DoSave()
        ' Both coordinates are written in one Update call, X first and then Y.
        _value.Value.Update(Me.XValue, Me.YValue)
    End Sub
End Class
End Namespace
