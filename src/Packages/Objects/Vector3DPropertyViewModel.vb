' Copies X, Y and Z of an FVector3D adapter into private fields, so UI edits stay local until
' DoSave. Each setter skips an equal value; otherwise it stores the value, sets IsDirty and raises
' PropertyChanged with the property's own name. DoSave writes all three fields back through one
' Update call.
Imports UPK.Explorer.UI.Common.ViewModels
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core
Namespace Packages.Objects
  Public Class Vector3DPropertyViewModel
    Inherits PropertyViewModelBase(Of FObjectPropertyAdapter(Of FVector3D))

    Private _xValue As Single
    Private _yValue As Single
    Private _zValue As Single

    Public Sub New(value As FObjectPropertyAdapter(Of FVector3D))
      MyBase.New(value)

      _xValue = value.Value.X
      _yValue = value.Value.Y
      _zValue = value.Value.Z
    End Sub

    Public Property XValue As Single
      Get
        Return _xValue
      End Get
      Set(value As Single)
        ' Assigning the current value again raises no notification and leaves IsDirty unchanged.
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

    Public Property ZValue As Single
      Get
        Return _zValue
      End Get
      Set(value As Single)
        If (value = _zValue) Then Return

        _zValue = value
        IsDirty = True
        OnPropertyChanged("ZValue")
      End Set
    End Property

    Public Overrides Sub DoSave()
      ' Writes the components in X, Y, Z order through the public getters, all three each time.
      _value.Value.Update(XValue, YValue, ZValue)
    End Sub
  End Class
End Namespace
