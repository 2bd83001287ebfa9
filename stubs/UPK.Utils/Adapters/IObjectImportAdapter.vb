' Stands in for the maker's UPK.Utils library.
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
    End Interface

    Friend NotInheritable Class ObjectImport
        Implements IObjectImportAdapter

        Public Sub New(packageName As String, typeName As String, outerIndex As Integer, name As String)
            Me.PackageName = packageName
            Me.TypeName = typeName
            Me.OuterIndex = outerIndex
            Me.Name = name
        End Sub

        Public ReadOnly Property PackageName As String Implements IObjectImportAdapter.PackageName
        Public ReadOnly Property TypeName As String Implements IObjectImportAdapter.TypeName
        Public ReadOnly Property OuterIndex As Integer
        Public ReadOnly Property Name As String Implements IObjectImportAdapter.Name
    End Class
End Namespace
