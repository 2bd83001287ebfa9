Imports UPK.Explorer.Packages.Objects.ValueEditors.Structures
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.Properties
    ''' <summary>
    ''' The properties tab of an object: one row per property, with the editor PropertyFactory gives
    ''' it. The dialog service also shows the properties' own dialogs.
    ''' </summary>
    Public Class MainViewModel
        Inherits ObjectPropertyCollectionViewModel

        Private _hasError As Boolean

        Public Sub New(value As IObjectAdapter, dialogService As IPackageDialogService)
            MyBase.New(GetProperties(value), Nothing, Nothing, dialogService, dialogService)
            _SerializedDataSize = value.SerializedDataSize
        End Sub

        ''' <summary>
        ''' The bytes of the object's data after its properties, which no tab of this object may
        ''' understand.
        ''' </summary>
        Public ReadOnly Property SerializedDataSize As Long

        ''' <summary>
        ''' Set by the object's view model when reading the rest of the object failed.
        ''' </summary>
        Public Property HasError As Boolean
            Get
                Return _hasError
            End Get
            Set(value As Boolean)
                If value <> _hasError Then
                    _hasError = value
                    OnPropertyChanged(NameOf(HasError))
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Properties"
            End Get
        End Property

        Private Shared Function GetProperties(value As IObjectAdapter) As ObjectPropertyCollection
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            Return value.Properties
        End Function
    End Class
End Namespace
