' Holds the identity of one element of an array property and two change-tracking values that the
' owning array view model watches. The name, index and element type are fixed at construction.
' IsDirty and SizeDiff raise PropertyChanged only when their value really changes, so the parent
' re-aggregates only on real edits. Save is an empty hook that subclasses override to write the
' element back.
Imports UPK.Presentation

Namespace Packages.Objects
    Public MustInherit Class ArrayItemViewModelBase
        Inherits ViewModelBase

        Public Sub New(arrayName As String, arrayIndex As Integer, arrayType As String)
            _ArrayName = arrayName
            _ArrayIndex = arrayIndex
            _ArrayType = arrayType
        End Sub

        Private ReadOnly _ArrayName As String
        Public ReadOnly Property ArrayName As String
            Get
                Return _ArrayName
            End Get
        End Property

        Private ReadOnly _ArrayIndex As Integer
        Public ReadOnly Property ArrayIndex As Integer
            Get
                Return _ArrayIndex
            End Get
        End Property

        Private ReadOnly _ArrayType As String
        Public ReadOnly Property ArrayType As String
            Get
                Return _ArrayType
            End Get
        End Property

        Private _isDirty As Boolean
        Public Property IsDirty As Boolean
            Get
                Return _isDirty
            End Get
            Set(value As Boolean)
                ' An equal value returns early, so assigning the current state raises no
                ' notification and triggers no re-aggregation in the parent.
                If value = _isDirty Then
                    Return
                End If

                _isDirty = value
                OnPropertyChanged(NameOf(IsDirty))
            End Set
        End Property

        ''' <summary>
        ''' Size change attributed to this element; the owning array view model sums it over all of
        ''' its items.
        ''' </summary>
        Private _sizeDiff As Integer
        Public Property SizeDiff As Integer
            Get
                Return _sizeDiff
            End Get
            Set(value As Integer)
                If value = _sizeDiff Then
                    Return
                End If

                _sizeDiff = value
                OnPropertyChanged(NameOf(SizeDiff))
            End Set
        End Property

        ''' <summary>
        ''' Empty by default, so items with nothing to write are harmless when the parent saves
        ''' every item.
        ''' </summary>
        Public Overridable Sub Save()

        End Sub
    End Class
End Namespace
