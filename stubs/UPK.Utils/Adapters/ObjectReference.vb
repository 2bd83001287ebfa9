' Stands in for the maker's UPK.Utils library.
Imports System.IO

Namespace Adapters
    ''' <summary>
    ''' An object reference read from a package's data, named through the package's tables.
    ''' </summary>
    Friend NotInheritable Class ObjectReference
        Implements IObjectReferenceAdapter

        Private ReadOnly _name As String

        ''' <summary>Throws InvalidDataException when index is outside the import and export tables.</summary>
        Public Sub New(package As IPackageAdapter, index As Integer)
            If index > package.ObjectExports.Count OrElse -index > package.ObjectImports.Count Then
                Throw New InvalidDataException($"Object index {index} is outside the import and export tables.")
            End If
            Me.Index = index
            _name = If(index > 0, package.ObjectExports(index - 1).ObjectId.ToString(),
                       If(index < 0, package.ObjectImports(-index - 1).Name, "None"))
        End Sub

        Public ReadOnly Property Index As Integer Implements IObjectReferenceAdapter.Index

        Public ReadOnly Property IsNull As Boolean Implements IObjectReferenceAdapter.IsNull
            Get
                Return Index = 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class
End Namespace
