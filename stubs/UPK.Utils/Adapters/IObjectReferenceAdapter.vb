' Stands in for the maker's UPK.Utils library.
Imports UPK.Utils.Core

Namespace Adapters
    ''' <summary>
    ''' A reference to an object, held in an object's data. ToString gives the referenced object's
    ''' name (IPackageAdapter.GetObjectReferenceString).
    ''' </summary>
    Public Interface IObjectReferenceAdapter
        ReadOnly Property Value As UObjectReference
        ''' <summary>Makes the reference point to another object index.</summary>
        Sub Update(index As Integer)
        ''' <summary>True for the object index 0 (no object).</summary>
        ReadOnly Property IsNull As Boolean
    End Interface

    ''' <summary>
    ''' A name held in an object's data. ToString gives the name as text.
    ''' </summary>
    Public Interface INameAdapter
        ReadOnly Property NameIndex As UNameIndex
        ''' <summary>Makes the name another entry of the name table; the index must be in the table.</summary>
        Sub Update(value As UNameIndex)
    End Interface

    Friend NotInheritable Class ObjectReferenceAdapter
        Implements IObjectReferenceAdapter

        Private ReadOnly _package As IPackageAdapter

        Public Sub New(package As IPackageAdapter, index As Integer)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            _package = package
            Update(index)
        End Sub

        Public ReadOnly Property Value As UObjectReference Implements IObjectReferenceAdapter.Value

        Public Sub Update(index As Integer) Implements IObjectReferenceAdapter.Update
            _Value = New UObjectReference(index)
        End Sub

        Public ReadOnly Property IsNull As Boolean Implements IObjectReferenceAdapter.IsNull
            Get
                Return Value.Index = 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(_package.GetObjectReferenceString(Value.Index), $"Invalid object reference {Value.Index}")
        End Function
    End Class

    Friend NotInheritable Class NameAdapter
        Implements INameAdapter

        Private ReadOnly _names As NameTable

        Public Sub New(names As NameTable, value As UNameIndex)
            If names Is Nothing Then Throw New ArgumentNullException(NameOf(names))
            _names = names
            Update(value)
        End Sub

        Public ReadOnly Property NameIndex As UNameIndex Implements INameAdapter.NameIndex

        Public Sub Update(value As UNameIndex) Implements INameAdapter.Update
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            If Not _names.HasIndex(value.NameIndex) Then Throw New ArgumentOutOfRangeException(NameOf(value), $"Name index {value.NameIndex} is outside the name table.")
            _NameIndex = FObjectImport.Copy(value)
        End Sub

        Public Overrides Function ToString() As String
            Dim name = _names.GetName(NameIndex.NameIndex)
            Return If(NameIndex.Suffix > 0, $"{name}_{NameIndex.Suffix - 1}", name)
        End Function
    End Class
End Namespace
