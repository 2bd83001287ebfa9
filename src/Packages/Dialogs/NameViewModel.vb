' Defines three read-only row types for package tables: names, object exports and object imports.
' Each row stores the index given by the caller plus strings read from the adapter once, at
' construction, so later changes to the adapter are not reflected. The export and import
' constructors reject Nothing, while NameViewModel stores any value as given, including Nothing.
Imports UPK.Utils.Adapters

Imports UPK.Presentation

Namespace Packages.Dialogs
Public Class NameViewModel : Inherits ViewModelBase

    Private ReadOnly _Index As Integer
    Public ReadOnly Property Index As Integer
        Get
            Return _Index
        End Get
    End Property

    Private ReadOnly _Value As String
    Public ReadOnly Property Value As String
        Get
            Return _Value
        End Get
    End Property

    Public Sub New(index As Integer, value As String)
        _Index = index
        _Value = value
    End Sub

End Class

Public Class ObjectExportViewModel : Inherits ViewModelBase

    Private ReadOnly _Index As Integer
    Public ReadOnly Property Index As Integer
        Get
            Return _Index
        End Get
    End Property

    Private ReadOnly _ClassName As String
    Public ReadOnly Property ClassName As String
        Get
            Return _ClassName
        End Get
    End Property

    Private ReadOnly _Name As String
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' ObjectName is converted to text once, here, so the row keeps a plain string and not a
    ''' reference to the adapter.
    ''' </summary>
    Public Sub New(index As Integer, value As IObjectExportAdapter)
        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))

        _Index = index
        _ClassName = value.ClassName
        _Name = value.ObjectName.ToString()
    End Sub

End Class

Public Class ObjectImportViewModel : Inherits ViewModelBase

    Private ReadOnly _Index As Integer
    Public ReadOnly Property Index As Integer
        Get
            Return _Index
        End Get
    End Property

    Private ReadOnly _PackageName As String
    Public ReadOnly Property PackageName As String
        Get
            Return _PackageName
        End Get
    End Property

    Private ReadOnly _TypeName As String
    Public ReadOnly Property TypeName As String
        Get
            Return _TypeName
        End Get
    End Property

    Private ReadOnly _Name As String
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' All three import fields go through ToString, so none of PackageName, TypeName or Name may be
    ''' Nothing.
    ''' </summary>
    Public Sub New(index As Integer, value As IObjectImportAdapter)
        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))

        _Index = index
        _PackageName = value.PackageName.ToString()
        _TypeName = value.TypeName.ToString()
        _Name = value.Name.ToString()
    End Sub

End Class
End Namespace
