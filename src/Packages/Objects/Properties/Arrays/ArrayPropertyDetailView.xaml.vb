Imports System.Windows
Imports System.Windows.Controls
Imports UPK.Presentation.Dialogs

Namespace Packages.Objects.Properties.Arrays
Class ArrayPropertyDetailView : Inherits UserControl

End Class

''' <summary>
''' Dialog model that wraps one array property for detailed viewing and selection.
''' </summary>
Public Class ArrayPropertyDetailViewModel
    Inherits DialogViewModelBase


    Public Sub New(vm As ArrayPropertyViewModel)
        MyBase.New(True)
        Me._Content = vm
        ' An empty array leaves the selection Nothing.
        Me._selectedItem = vm.Items.FirstOrDefault()
        ' Default to enabling flat list view
        Me._CanShowFlatList = True
        ' If structure - determine total rows of expanded data
        If vm.IsStructure Then
            ' Set flat list view as enabled if fewer then 100 result lines
            ' Should be some real scrolling perforamce issues with very large objects.
            Me._CanShowFlatList = (vm.ExpandedRowCount <= 100)
        End If
        Me._PropInfo = vm.PropInfo
    End Sub

    Private _selectedItem As NamedEditableValueViewModel
    Private _Content As ArrayPropertyViewModel
    Private _CanShowFlatList As Boolean
    Private _PropInfo As IPropertyInfo
    Public ReadOnly Property Content As ArrayPropertyViewModel
        Get
            Return Me._Content
        End Get
    End Property

    ''' <summary>
    ''' Fixed at construction. A structure with 101 expanded rows gives False; non-structures are
    ''' always True.
    ''' </summary>
    Public ReadOnly Property CanShowFlatList As Boolean
        Get
            Return Me._CanShowFlatList
        End Get
    End Property


    Public ReadOnly Property PropInfo As IPropertyInfo
        Get
            Return Me._PropInfo
        End Get
    End Property

    Public Property SelectedItem As NamedEditableValueViewModel
        Get
            Return Me._selectedItem
        End Get
        Set
            ' Compares by reference, so PropertyChanged is raised only when a different instance
            ' is chosen.
            If (Not Object.ReferenceEquals(Value, Me._selectedItem)) Then
                Me._selectedItem = Value
                Me.OnPropertyChanged()
            End If
        End Set
    End Property

End Class

End Namespace
