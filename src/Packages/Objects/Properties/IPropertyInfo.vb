' Describes a named, typed property that links to its parent and builds its path.
Namespace Packages.Objects.Properties
    Public Interface IPropertyInfo
        ReadOnly Property Name As String
        ReadOnly Property DataType As String
        ReadOnly Property Parent As IPropertyInfo

        Function GetPath(separator As String) As String
    End Interface
End Namespace
