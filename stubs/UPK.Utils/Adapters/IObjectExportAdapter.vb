' Stands in for the maker's UPK.Utils library.
Imports UPK.Utils.Core

Namespace Adapters
    ''' <summary>
    ''' One entry of a package's export table.
    ''' </summary>
    Public Interface IObjectExportAdapter
        ReadOnly Property ObjectId As ObjectId
        ReadOnly Property ObjectName As String
        ReadOnly Property ClassName As String
        ''' <summary>Where the object's data lies in the package.</summary>
        ReadOnly Property SerializedData As SerializedData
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

        Public Sub New(classIndex As Integer, outerIndex As Integer, objectName As String, serializedData As SerializedData)
            Me.ClassIndex = classIndex
            Me.OuterIndex = outerIndex
            Me.ObjectName = objectName
            Me.SerializedData = serializedData
        End Sub

        Public ReadOnly Property ClassIndex As Integer
        Public ReadOnly Property OuterIndex As Integer
        Public ReadOnly Property ObjectName As String Implements IObjectExportAdapter.ObjectName
        Public ReadOnly Property SerializedData As SerializedData Implements IObjectExportAdapter.SerializedData
        ''' <summary>Set once the whole export table is read.</summary>
        Public Property ClassName As String Implements IObjectExportAdapter.ClassName
        ''' <summary>Set once the whole export table is read.</summary>
        Public Property ObjectId As ObjectId Implements IObjectExportAdapter.ObjectId
    End Class
End Namespace
