' Holds a property's name, data type and optional parent link. GetPath walks those links to build
' a separator-joined path.
Namespace Packages.Objects.Properties
    Public Class PropertyInfo
        Implements IPropertyInfo

#Region "Fields"
        ''' <summary>
        ''' Assigned only in the constructors shown here.
        ''' </summary>
        Private _Name As String
        Private _DataType As String
        Private _Parent As IPropertyInfo
#End Region

#Region "Properties"
        Public ReadOnly Property Name As String Implements IPropertyInfo.Name
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property DataType As String Implements IPropertyInfo.DataType
            Get
                Return _DataType
            End Get
        End Property

        Public ReadOnly Property Parent As IPropertyInfo Implements IPropertyInfo.Parent
            Get
                Return _Parent
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Leaves Parent as Nothing, so this node is a root and GetPath returns only its name.
        ''' </summary>
        Public Sub New(name As String, dataType As String)
            _Name = name
            _DataType = dataType
        End Sub

        Public Sub New(name As String, dataType As String, parent As IPropertyInfo)
            Me.New(name, dataType)
            _Parent = parent
        End Sub
#End Region

#Region "Methods"
        Public Function GetPath(separator As String) As String Implements IPropertyInfo.GetPath
            ' Recurses up the parent chain and joins names from the root down. For example, a root
            ' "Actor" with child "Location" and separator "." gives "Actor.Location".
            Return If(Parent Is Nothing, Name, $"{Parent.GetPath(separator)}{separator}{Name}")
        End Function
#End Region
    End Class
End Namespace
