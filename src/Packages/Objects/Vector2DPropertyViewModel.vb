' Copies X and Y of an FVector2D adapter into private fields, so edits stay local until DoSave.
' Each setter skips an equal value; otherwise it stores the value, sets IsDirty and raises
' PropertyChanged with its own name.
Imports UPK.Explorer.UI.Common.ViewModels
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core

Namespace Packages.Objects
  Public Class Vector2DPropertyViewModel
    Inherits PropertyViewModelBase(Of FObjectPropertyAdapter(Of FVector2D))

    Private _xValue As Single
    Private _yValue As Single

    Public Sub New(value As FObjectPropertyAdapter(Of FVector2D))
      MyBase.New(value)

      _xValue = value.Value.X
      _yValue = value.Value.Y
    End Sub

    Public Property XValue As Single
      Get
        Return _xValue
      End Get
      Set(value As Single)
        ' Setting the current value again raises no notification and leaves IsDirty as it was.
        If (value = _xValue) Then Return

        _xValue = value
        IsDirty = True
        OnPropertyChanged("XValue")
      End Set
    End Property

    Public Property YValue As Single
      Get
        Return _yValue
      End Get
      Set(value As Single)
        If (value = _yValue) Then Return

        _yValue = value
        IsDirty = True
        OnPropertyChanged("YValue")
      End Set
    End Property

    Public Overrides Sub DoSave()
      ' Both components are written together, X first, even if only one changed.
      _value.Value.Update(XValue, YValue)
    End Sub
  End Class
End Namespace
