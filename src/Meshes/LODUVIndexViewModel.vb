' Represents one index as a checkable option whose state lives outside the object. The getter and
' setter delegates read and write a single shared selected index, so several instances built over
' the same delegates act as a radio group.
Imports System
Imports UPK.Presentation

Namespace Meshes
    Public Class LODUVIndexViewModel
        Inherits ViewModelBase

        Private ReadOnly _index As Integer
        Private ReadOnly _getValue As Func(Of Integer)
        Private ReadOnly _setValue As Action(Of Integer)

        Public Sub New(index As Integer, getValue As Func(Of Integer), setValue As Action(Of Integer))
            _index = index
            _getValue = getValue
            _setValue = setValue
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        Public Property IsChecked As Boolean
            Get
                Return _getValue.Invoke() = _index
            End Get
            Set(value As Boolean)
                ' Unchecking a checked item does nothing, because the shared value only changes
                ' when another index is chosen. For example, with a shared value of 2, checking
                ' index 1 calls setValue(1).
                If (value <> IsChecked) Then
                    _setValue.Invoke(_index)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Instances do not notify each other when the shared value changes, so the owner calls
        ''' this on each one afterwards.
        ''' </summary>
        Public Sub Refresh()
            OnPropertyChanged(NameOf(IsChecked))
        End Sub
    End Class
End Namespace
