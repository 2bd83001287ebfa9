' Holds one read-only row of the load-order table. The constructor flattens a PackageInfo into
' display strings by joining parent, source and TFC names with ", ". For example, parents {"A",
' "B"} become "A, B", and an empty list gives an empty string. The index comes from the caller, in
' load order.
Imports UPK.Presentation
Imports UPK.Utils.Adapters

Namespace PackageLoadOrder
Public Class PackageViewModel : Inherits ViewModelBase

    Private ReadOnly _Index As Integer
    Public ReadOnly Property Index As Integer
        Get
            Return _Index
        End Get
    End Property

    Private ReadOnly _Name As String
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Private ReadOnly _ParentNames As String
    Public ReadOnly Property ParentNames As String
        Get
            Return _ParentNames
        End Get
    End Property

    Private ReadOnly _SourceNames As String
    Public ReadOnly Property SourceNames As String
        Get
            Return _SourceNames
        End Get
    End Property

    Private ReadOnly _TFCNames As String
    Public ReadOnly Property TFCNames As String
        Get
            Return _TFCNames
        End Get
    End Property

    Public Sub New(index As Integer,
                   package As PackageInfo)
        ' Only package itself is checked, and its PK is used without a check.
        If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))

        _Index = index
        _Name = package.PK.PackageNameWithoutExtension
        _ParentNames = String.Join(", ", package.PK.ParentPackageNames)
        _SourceNames = String.Join(", ", package.SourcePKs)
        _TFCNames = String.Join(", ", package.PK.TFCNames)
    End Sub

End Class
End Namespace
