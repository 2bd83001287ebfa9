' Edits a 4x4 matrix as sixteen separate floats. The constructor flattens the adapter value's four
' vectors X, Y, Z and W into fields named vector-then-component. Each property setter updates one
' field, marks the model dirty and notifies bindings only when the value actually changes. DoSave
' writes each vector back with a single four-component Update call. All edits stay local until
' DoSave runs, and the fields alone hold the pending state between construction and saving.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Core

Namespace Packages.Objects
Public Class MatrixPropertyViewModel
    Inherits PropertyViewModelBase(Of FObjectPropertyAdapter(Of FMatrix))

    ''' <summary>
    ''' These are the components of vector X. In each field name, the first letter is the vector and
    ''' the second is the component, so _xzValue is X.Z.
    ''' </summary>
    Private _xxValue As Single
    Private _xyValue As Single
    Private _xzValue As Single
    Private _xwValue As Single
    ''' <summary>
    ''' These are the components of vector Y, copied from value.Value.Y.
    ''' </summary>
    Private _yxValue As Single
    Private _yyValue As Single
    Private _yzValue As Single
    Private _ywValue As Single
    ''' <summary>
    ''' These are the components of vector Z, copied from value.Value.Z.
    ''' </summary>
    Private _zxValue As Single
    Private _zyValue As Single
    Private _zzValue As Single
    Private _zwValue As Single
    ''' <summary>
    ''' These are the components of vector W, copied from value.Value.W.
    ''' </summary>
    Private _wxValue As Single
    Private _wyValue As Single
    Private _wzValue As Single
    Private _wwValue As Single

    Public Sub New(value As FObjectPropertyAdapter(Of FMatrix))
        MyBase.New(value)
        ' Fields are filled vector by vector in X, Y, Z, W component order, the same order DoSave
        ' passes them back. Swapping any pair here or there would transpose the saved matrix.
        _xxValue = value.Value.X.X
        _xyValue = value.Value.X.Y
        _xzValue = value.Value.X.Z
        _xwValue = value.Value.X.W
        _yxValue = value.Value.Y.X
        _yyValue = value.Value.Y.Y
        _yzValue = value.Value.Y.Z
        _ywValue = value.Value.Y.W
        _zxValue = value.Value.Z.X
        _zyValue = value.Value.Z.Y
        _zzValue = value.Value.Z.Z
        _zwValue = value.Value.Z.W
        _wxValue = value.Value.W.X
        _wyValue = value.Value.W.Y
        _wzValue = value.Value.W.Z
        _wwValue = value.Value.W.W
    End Sub

    ''' <summary>
    ''' These are the X-vector properties. Bindings must use the names given to OnPropertyChanged,
    ''' such as "XXValue", or the view will not refresh.
    ''' </summary>
    Public Property XXValue() As Single
        Get
            Return _xxValue
        End Get
        Set(ByVal value As Single)
            ' The comparison is exact, so a change as small as 1E-7 still marks the model dirty.
            ' NaN never equals itself, so assigning NaN always marks dirty and notifies again.
            If value <> _xxValue Then
                _xxValue = value
                IsDirty = True
                OnPropertyChanged("XXValue")
            End If
        End Set
    End Property

    Public Property XYValue() As Single
        Get
            Return _xyValue
        End Get
        Set(ByVal value As Single)
            If value <> _xyValue Then
                _xyValue = value
                IsDirty = True
                OnPropertyChanged("XYValue")
            End If
        End Set
    End Property

    Public Property XZValue() As Single
        Get
            Return _xzValue
        End Get
        Set(ByVal value As Single)
            If value <> _xzValue Then
                _xzValue = value
                IsDirty = True
                OnPropertyChanged("XZValue")
            End If
        End Set
    End Property

    Public Property XWValue() As Single
        Get
            Return _xwValue
        End Get
        Set(ByVal value As Single)
            If value <> _xwValue Then
                _xwValue = value
                IsDirty = True
                OnPropertyChanged("XWValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' These are the Y-vector properties, following the same compare, mark-dirty and notify pattern
    ''' as the X properties.
    ''' </summary>
    Public Property YXValue() As Single
        Get
            Return _yxValue
        End Get
        Set(ByVal value As Single)
            If value <> _yxValue Then
                _yxValue = value
                IsDirty = True
                OnPropertyChanged("YXValue")
            End If
        End Set
    End Property

    Public Property YYValue() As Single
        Get
            Return _yyValue
        End Get
        Set(ByVal value As Single)
            If value <> _yyValue Then
                _yyValue = value
                IsDirty = True
                OnPropertyChanged("YYValue")
            End If
        End Set
    End Property

    Public Property YZValue() As Single
        Get
            Return _yzValue
        End Get
        Set(ByVal value As Single)
            If value <> _yzValue Then
                _yzValue = value
                IsDirty = True
                OnPropertyChanged("YZValue")
            End If
        End Set
    End Property

    Public Property YWValue() As Single
        Get
            Return _ywValue
        End Get
        Set(ByVal value As Single)
            If value <> _ywValue Then
                _ywValue = value
                IsDirty = True
                OnPropertyChanged("YWValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' These are the Z-vector properties. Each setter touches only its own field, so editing one
    ''' cell never changes another.
    ''' </summary>
    Public Property ZXValue() As Single
        Get
            Return _zxValue
        End Get
        Set(ByVal value As Single)
            If value <> _zxValue Then
                _zxValue = value
                IsDirty = True
                OnPropertyChanged("ZXValue")
            End If
        End Set
    End Property

    Public Property ZYValue() As Single
        Get
            Return _zyValue
        End Get
        Set(ByVal value As Single)
            If value <> _zyValue Then
                _zyValue = value
                IsDirty = True
                OnPropertyChanged("ZYValue")
            End If
        End Set
    End Property

    Public Property ZZValue() As Single
        Get
            Return _zzValue
        End Get
        Set(ByVal value As Single)
            If value <> _zzValue Then
                _zzValue = value
                IsDirty = True
                OnPropertyChanged("ZZValue")
            End If
        End Set
    End Property

    Public Property ZWValue() As Single
        Get
            Return _zwValue
        End Get
        Set(ByVal value As Single)
            If value <> _zwValue Then
                _zwValue = value
                IsDirty = True
                OnPropertyChanged("ZWValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' These are the W-vector properties, the last group.
    ''' </summary>
    Public Property WXValue() As Single
        Get
            Return _wxValue
        End Get
        Set(ByVal value As Single)
            If value <> _wxValue Then
                _wxValue = value
                IsDirty = True
                OnPropertyChanged("WXValue")
            End If
        End Set
    End Property

    Public Property WYValue() As Single
        Get
            Return _wyValue
        End Get
        Set(ByVal value As Single)
            If value <> _wyValue Then
                _wyValue = value
                IsDirty = True
                OnPropertyChanged("WYValue")
            End If
        End Set
    End Property

    Public Property WZValue() As Single
        Get
            Return _wzValue
        End Get
        Set(ByVal value As Single)
            If value <> _wzValue Then
                _wzValue = value
                IsDirty = True
                OnPropertyChanged("WZValue")
            End If
        End Set
    End Property

    Public Property WWValue() As Single
        Get
            Return _wwValue
        End Get
        Set(ByVal value As Single)
            ' As with every cell, IsDirty is set before the notification fires, so a handler
            ' reacting to WWValue already sees the model as modified.
            If value <> _wwValue Then
                _wwValue = value
                IsDirty = True
                OnPropertyChanged("WWValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each Update call receives a vector's X, Y, Z and W components in that order. The calls run
    ''' for vectors X, Y, Z and W, mirroring the constructor's reads.
    ''' </summary>
    Public Overrides Sub DoSave()
        _value.Value.X.Update(XXValue, XYValue, XZValue, XWValue)
        _value.Value.Y.Update(YXValue, YYValue, YZValue, YWValue)
        _value.Value.Z.Update(ZXValue, ZYValue, ZZValue, ZWValue)
        _value.Value.W.Update(WXValue, WYValue, WZValue, WWValue)
    End Sub
End Class
End Namespace
