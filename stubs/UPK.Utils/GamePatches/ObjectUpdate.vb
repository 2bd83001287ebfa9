' Stands in for the maker's UPK.Utils library.
Imports UPK.Utils.Core

Namespace GamePatches
    ''' <summary>
    ''' An object in a game patch: its place in the export table, its export entry and its data.
    ''' </summary>
    Public Class ObjectUpdate

        Public Sub New(objectExportIndex As Integer, export As FObjectExport, data As Byte())
            If export Is Nothing Then Throw New ArgumentNullException(NameOf(export))
            If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
            Me.ObjectExportIndex = objectExportIndex
            Me.Export = export
            Me.Data = data
        End Sub

        Public ReadOnly Property ObjectExportIndex As Integer
        Public ReadOnly Property Export As FObjectExport
        Public ReadOnly Property Data As Byte()
    End Class
End Namespace
