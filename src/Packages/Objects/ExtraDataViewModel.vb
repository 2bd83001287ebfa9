' Exposes an object adapter's scanned extra data for display. The data is fetched once in the
' constructor and never refreshed afterwards.
Imports UPK.Presentation
Imports UPK.Utils.Adapters.Objects

Namespace Packages.Objects

Public Class ExtraDataViewModel
    Inherits ViewModelBase

    Private _Items As IEnumerable(Of IScannedExtraData)

    Public Sub New(adapter As IObjectAdapter)
        _Items = adapter.GetScannedExtraData()
    End Sub

    Public ReadOnly Property Items As IEnumerable(Of IScannedExtraData)
        Get
            Return _Items
        End Get
    End Property

End Class

End Namespace
