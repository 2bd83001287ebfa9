' Takes a one-time snapshot of a mesh adapter's bone name and its skeleton's bone names, converted
' to strings, for read-only display. Nothing is re-read after construction. If loading fails, the
' exception is not passed on; its message is kept and exposed through ErrorMessage and HasError.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Collections.Generic
Imports System.Linq
Imports UPK.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes

Namespace Meshes
    Public Class BonesViewModel
        Inherits ViewModelBase

        Private ReadOnly _value As IMeshAdapter
        Private _HasBoneName As Boolean
        Private _BoneName As String
        Private _SkeletonBoneNames As IEnumerable(Of String)
        Private _ErrorMessage As String

        Public Sub New(value As IMeshAdapter)
            If (value Is Nothing) Then
                Throw New ArgumentNullException(NameOf(value))
            End If

            _value = value

            Try
                ' The null-conditional leaves _BoneName as Nothing when the adapter returns no
                ' bone name, so HasBoneName becomes False.
                _BoneName = value.GetBoneName()?.ToString()
                ' This reads the BoneName property, so it must stay after the assignment above.
                _HasBoneName = Not String.IsNullOrEmpty(BoneName)
                ' ToArray enumerates the adapter once here, so bindings see a fixed list. If this
                ' call throws, the list stays Nothing even though the bone name may already be
                ' set.
                _SkeletonBoneNames = value.GetSkeletonBoneNames().Select(Function(x) x.ToString()).ToArray()
            Catch ex As Exception
                ' Only the message survives. Callers learn of the failure through HasError.
                _ErrorMessage = ex.Message
            End Try
        End Sub

        Public ReadOnly Property HasBoneName As Boolean
            Get
                Return _HasBoneName
            End Get
        End Property

        Public ReadOnly Property BoneName As String
            Get
                Return _BoneName
            End Get
        End Property

        Public ReadOnly Property SkeletonBoneNames As IEnumerable(Of String)
            Get
                Return _SkeletonBoneNames
            End Get
        End Property

        Public ReadOnly Property ErrorMessage As String
            Get
                Return _ErrorMessage
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return Not String.IsNullOrEmpty(ErrorMessage)
            End Get
        End Property
    End Class
End Namespace
