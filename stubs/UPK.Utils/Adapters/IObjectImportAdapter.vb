' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports UPK.Utils.Core
Imports UPK.Utils.Packages

Namespace Adapters
    ''' <summary>
    ''' One entry of a package's import table: an object of another package.
    ''' </summary>
    Public Interface IObjectImportAdapter
        ''' <summary>The package of the object's class, for example "Engine".</summary>
        ReadOnly Property PackageName As String
        ''' <summary>The object's class name.</summary>
        ReadOnly Property TypeName As String
        ReadOnly Property Name As String
        ''' <summary>The entry as it is stored; a copy, so changing it changes nothing.</summary>
        ReadOnly Property Value As FObjectImport
        ''' <summary>The outer of the object.</summary>
        ReadOnly Property Owner As ObjectTableReference
        ''' <summary>The class name of the outermost import in the owner chain (the entry's own when it has no import owner).</summary>
        ReadOnly Property RootTypeName As String
        ''' <summary>Makes the entry hold other names and another owner; the names must be in the name table.</summary>
        Sub Update(packageName As UNameIndex, typeName As UNameIndex, name As UNameIndex, owner As UObjectReference)
    End Interface

    ''' <summary>The kind of object an object index points to.</summary>
    Public Enum ObjectReferenceType
        Null
        Import
        Export
    End Enum

    ''' <summary>
    ''' An object index held by a table entry (an import's owner, an export's outer), with the kind
    ''' and path name of the object it points to.
    ''' </summary>
    Public NotInheritable Class ObjectTableReference

        Friend Sub New(package As UPKPackage, index As Integer)
            Me.Index = index
            ReferenceType = If(index > 0, ObjectReferenceType.Export, If(index < 0, ObjectReferenceType.Import, ObjectReferenceType.Null))
            ReferenceName = If(package.GetObjectReferenceString(index), $"Invalid object reference {index}")
        End Sub

        Public ReadOnly Property Index As Integer
        Public ReadOnly Property ReferenceType As ObjectReferenceType
        Public ReadOnly Property ReferenceName As String
    End Class

    Friend NotInheritable Class ObjectImport
        Implements IObjectImportAdapter

        Private ReadOnly _package As UPKPackage
        Private _value As FObjectImport

        Public Sub New(package As UPKPackage, value As FObjectImport)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            _package = package
            _value = value
        End Sub

        Public ReadOnly Property PackageName As String Implements IObjectImportAdapter.PackageName
            Get
                Return GetName(_value.PackageName)
            End Get
        End Property

        Public ReadOnly Property TypeName As String Implements IObjectImportAdapter.TypeName
            Get
                Return GetName(_value.TypeName)
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IObjectImportAdapter.Name
            Get
                Return GetName(_value.Name)
            End Get
        End Property

        Public ReadOnly Property OuterIndex As Integer
            Get
                Return _value.Owner.Index
            End Get
        End Property

        Public ReadOnly Property Value As FObjectImport Implements IObjectImportAdapter.Value
            Get
                Return New FObjectImport(_value.PackageName, _value.TypeName, _value.Owner, _value.Name)
            End Get
        End Property

        Public ReadOnly Property Owner As ObjectTableReference Implements IObjectImportAdapter.Owner
            Get
                Return New ObjectTableReference(_package, OuterIndex)
            End Get
        End Property

        Public ReadOnly Property RootTypeName As String Implements IObjectImportAdapter.RootTypeName
            Get
                Dim root As ObjectImport = Me
                Dim seen As New HashSet(Of ObjectImport)
                While root.OuterIndex < 0 AndAlso -root.OuterIndex <= _package.ObjectImports.Count AndAlso seen.Add(root)
                    root = _package.ObjectImports(-root.OuterIndex - 1)
                End While
                Return root.TypeName
            End Get
        End Property

        Public Sub Update(packageName As UNameIndex, typeName As UNameIndex, name As UNameIndex, owner As UObjectReference) Implements IObjectImportAdapter.Update
            _value = FObjectImport.Create(_package.Profile, packageName, typeName, name, owner, _package.NameTable)
        End Sub

        Private Function GetName(value As UNameIndex) As String
            Return New NameAdapter(_package.NameTable, value).ToString()
        End Function
    End Class
End Namespace
