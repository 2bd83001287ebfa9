' Stands in for the maker's UPK.Utils library.
Imports UPK.Utils.Core
Imports UPK.Utils.Packages

Namespace Adapters
    ''' <summary>
    ''' One entry of a package's export table.
    ''' </summary>
    Public Interface IObjectExportAdapter
        ReadOnly Property ObjectId As ObjectId
        ''' <summary>The object's name; ToString gives it as text.</summary>
        ReadOnly Property ObjectName As INameAdapter
        ReadOnly Property ClassName As String
        ''' <summary>Where the object's data lies in the package.</summary>
        ReadOnly Property SerializedData As SerializedData
        ''' <summary>The entry's position in the export table (its object index - 1).</summary>
        ReadOnly Property Index As Integer
        ''' <summary>The entry as it is stored.</summary>
        ReadOnly Property Value As FObjectExport
        ''' <summary>The outer of the object; Nothing for an object without one.</summary>
        ReadOnly Property Group As ObjectTableReference
    End Interface

    ''' <summary>
    ''' The place of an object's data in the package file.
    ''' </summary>
    Public NotInheritable Class SerializedData

        Friend Sub New(offset As Integer, size As Integer)
            Me.Offset = offset
            Me.Size = size
        End Sub

        Public ReadOnly Property Offset As Integer
        Public ReadOnly Property Size As Integer
    End Class

    Friend NotInheritable Class ObjectExport
        Implements IObjectExportAdapter

        Private ReadOnly _package As UPKPackage

        Public Sub New(package As UPKPackage, value As FObjectExport)
            If package Is Nothing Then Throw New ArgumentNullException(NameOf(package))
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            _package = package
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As FObjectExport Implements IObjectExportAdapter.Value
        ''' <summary>Set when the entry is put in the export table.</summary>
        Public Property Index As Integer Implements IObjectExportAdapter.Index
        ''' <summary>A deleted export keeps its entry (object indexes do not move), without data.</summary>
        Public Property IsDeleted As Boolean

        Public ReadOnly Property ClassIndex As Integer
            Get
                Return Value.ClassIndex
            End Get
        End Property

        Public ReadOnly Property OuterIndex As Integer
            Get
                Return Value.OuterIndex
            End Get
        End Property

        Public ReadOnly Property ObjectName As INameAdapter Implements IObjectExportAdapter.ObjectName
            Get
                Return New NameAdapter(_package.NameTable, Value.ObjectName)
            End Get
        End Property

        Public ReadOnly Property SerializedData As SerializedData Implements IObjectExportAdapter.SerializedData
            Get
                Return New SerializedData(Value.SerialOffset, Value.SerialSize)
            End Get
        End Property

        Public ReadOnly Property Group As ObjectTableReference Implements IObjectExportAdapter.Group
            Get
                Return If(OuterIndex = 0, Nothing, New ObjectTableReference(_package, OuterIndex))
            End Get
        End Property

        ''' <summary>Set whenever the export table or a name in it changes.</summary>
        Public Property ClassName As String Implements IObjectExportAdapter.ClassName
        ''' <summary>Set whenever the export table or a name in it changes.</summary>
        Public Property ObjectId As ObjectId Implements IObjectExportAdapter.ObjectId
    End Class
End Namespace
