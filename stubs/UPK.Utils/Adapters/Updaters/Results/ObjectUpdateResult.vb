' Stands in for the maker's UPK.Utils library.
Imports UPK.Utils.Adapters.Objects

Namespace Adapters.Updaters.Results
    ''' <summary>
    ''' What saving an edited object gives the package save: the object and how it changed.
    ''' </summary>
    Public Class ObjectUpdateResult

        Public Sub New(adapter As IObjectAdapter, isRenamed As Boolean, mustUpdateToc As Boolean, markedAsDeleted As Boolean, propertiesSizeDiff As Integer, originalSize As Integer, newSize As Integer)
            If adapter Is Nothing Then Throw New ArgumentNullException(NameOf(adapter))
            Me.Adapter = adapter
            Me.IsRenamed = isRenamed
            Me.MustUpdateToc = mustUpdateToc
            Me.MarkedAsDeleted = markedAsDeleted
            Me.PropertiesSizeDiff = propertiesSizeDiff
            Me.OriginalSize = originalSize
            Me.NewSize = newSize
        End Sub

        Public ReadOnly Property Adapter As IObjectAdapter
        Public ReadOnly Property IsRenamed As Boolean
        ''' <summary>True when the object's data changed, so the export table's size and offsets change.</summary>
        Public ReadOnly Property MustUpdateToc As Boolean
        Public ReadOnly Property MarkedAsDeleted As Boolean
        Public ReadOnly Property PropertiesSizeDiff As Integer
        Public ReadOnly Property OriginalSize As Integer
        Public ReadOnly Property NewSize As Integer
    End Class
End Namespace
