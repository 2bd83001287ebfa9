' Copies the Integer pitch, yaw and roll of an FRotator adapter into private fields, so edits stay
' local until DoSave. Each setter skips equal values; otherwise it stores the value, sets IsDirty
' and raises PropertyChanged with its own name. DoSave writes the three fields back in one Update
' call.
Imports UPK.Explorer.UI.Common.ViewModels
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core
Namespace Packages.Objects
  Public Class RotatorPropertyViewModel
    Inherits PropertyViewModelBase(Of FObjectPropertyAdapter(Of FRotator))

    Private _pitchValue As Integer
    Private _yawValue As Integer
    Private _rollValue As Integer

    Public Sub New(value As FObjectPropertyAdapter(Of FRotator))
      MyBase.New(value)

      _pitchValue = value.Value.Pitch
      _yawValue = value.Value.Yaw
      _rollValue = value.Value.Roll
    End Sub

    Public Property PitchValue As Integer
      Get
        Return _pitchValue
      End Get
      Set(value As Integer)
        ' Integer comparison is exact, so setting 100 when the field already holds 100 changes
        ' nothing and raises nothing.
        If (value = _pitchValue) Then Return

        _pitchValue = value
        IsDirty = True
        OnPropertyChanged("PitchValue")
      End Set
    End Property

    Public Property YawValue As Integer
      Get
        Return _yawValue
      End Get
      Set(value As Integer)
        If (value = _yawValue) Then Return

        _yawValue = value
        IsDirty = True
        OnPropertyChanged("YawValue")
      End Set
    End Property

    Public Property RollValue As Integer
      Get
        Return _rollValue
      End Get
      Set(value As Integer)
        If (value = _rollValue) Then Return

        _rollValue = value
        IsDirty = True
        OnPropertyChanged("RollValue")
      End Set
    End Property

    Public Overrides Sub DoSave()
      ' Arguments go in Pitch, Yaw, Roll order, all three each time.
      _value.Value.Update(PitchValue, YawValue, RollValue)
    End Sub
  End Class
End Namespace
