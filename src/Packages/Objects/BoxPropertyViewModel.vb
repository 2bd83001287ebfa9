' Edits a box property held by the wrapped adapter. The constructor copies both corners' X, Y and
' Z and the validity value into local fields. Each setter changes one field, marks the model dirty
' and raises change notification for bindings. DoSave writes all seven values back to the
' adapter's box. Nothing reaches the box until DoSave runs.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core

Namespace Packages.Objects
Public Class BoxPropertyViewModel
    Inherits PropertyViewModelBase(Of FObjectPropertyAdapter(Of FBox))

    ''' <summary>
    ''' These are working copies of the minimum and maximum corners. They differ from the stored box
    ''' until DoSave writes them back.
    ''' </summary>
    Private _minxValue As Single
    Private _minyValue As Single
    Private _minzValue As Single
    Private _maxxValue As Single
    Private _maxyValue As Single
    Private _maxzValue As Single
    ''' <summary>
    ''' This is the Boolean form of the box's validity value: any stored value above zero reads as
    ''' True.
    ''' </summary>
    Private _isValid As Boolean

    Public Sub New(value As FObjectPropertyAdapter(Of FBox))
        MyBase.New(value)
        _minxValue = value.Value.Min.X
        _minyValue = value.Value.Min.Y
        _minzValue = value.Value.Min.Z
        _maxxValue = value.Value.Max.X
        _maxyValue = value.Value.Max.Y
        _maxzValue = value.Value.Max.Z
        ' For example, a stored 1 or 255 gives True and 0 gives False.
        _isValid = value.Value.IsValid > 0
    End Sub

    Public Property MinXValue() As Single
        Get
            Return _minxValue
        End Get
        Set(ByVal value As Single)
            ' Assigning an equal value changes nothing, so a binding that pushes back the same
            ' number leaves IsDirty and notifications untouched.
            If value <> _minxValue Then
                _minxValue = value
                IsDirty = True
                OnPropertyChanged("MinXValue")
            End If
        End Set
    End Property

    Public Property MinYValue() As Single
        Get
            Return _minyValue
        End Get
        Set(ByVal value As Single)
            If value <> _minyValue Then
                _minyValue = value
                IsDirty = True
                OnPropertyChanged("MinYValue")
            End If
        End Set
    End Property

    Public Property MinZValue() As Single
        Get
            Return _minzValue
        End Get
        Set(ByVal value As Single)
            If value <> _minzValue Then
                _minzValue = value
                IsDirty = True
                OnPropertyChanged("MinZValue")
            End If
        End Set
    End Property

    Public Property MaxXValue() As Single
        Get
            Return _maxxValue
        End Get
        Set(ByVal value As Single)
            If value <> _maxxValue Then
                _maxxValue = value
                IsDirty = True
                OnPropertyChanged("MaxXValue")
            End If
        End Set
    End Property

    Public Property MaxYValue() As Single
        Get
            Return _maxyValue
        End Get
        Set(ByVal value As Single)
            If value <> _maxyValue Then
                _maxyValue = value
                IsDirty = True
                OnPropertyChanged("MaxYValue")
            End If
        End Set
    End Property

    Public Property MaxZValue() As Single
        Get
            Return _maxzValue
        End Get
        Set(ByVal value As Single)
            If value <> _maxzValue Then
                _maxzValue = value
                IsDirty = True
                OnPropertyChanged("MaxZValue")
            End If
        End Set
    End Property

    Public Property IsValid() As Boolean
        Get
            Return _isValid
        End Get
        Set(ByVal value As Boolean)
            If value <> _isValid Then
                _isValid = value
                IsDirty = True
                OnPropertyChanged("IsValid")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the minimum corner first, then the maximum corner, then the validity flag. Each
    ''' property getter returns its field directly.
    ''' </summary>
    Public Overrides Sub DoSave()
        _value.Value.Min.Update(MinXValue, MinYValue, MinZValue)
        _value.Value.Max.Update(MaxXValue, MaxYValue, MaxZValue)
        ' The flag goes back as byte 1 or 0, so a loaded validity of 255 is stored as 1 once
        ' saved.
        _value.Value.Update(CByte(If(_isValid, 1, 0)))
    End Sub
End Class
End Namespace
