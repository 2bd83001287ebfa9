' Stands in for the maker's UPK.Utils library.
Imports UPK.Utils.Adapters.Objects

Namespace Adapters.Updaters.Results
    ''' <summary>
    ''' What saving an edited object gives the package save: the object. How it changed is passed
    ''' in but not kept: the updater reads the object itself.
    ''' </summary>
    Public Class ObjectUpdateResult

        Public Sub New(adapter As IObjectAdapter, isRenamed As Boolean, mustUpdateToc As Boolean, markedAsDeleted As Boolean, propertiesSizeDiff As Integer, originalSize As Integer, newSize As Integer)
            If adapter Is Nothing Then Throw New ArgumentNullException(NameOf(adapter))
            Me.Adapter = adapter
        End Sub

        Public ReadOnly Property Adapter As IObjectAdapter
    End Class
End Namespace
