Imports System.Windows.Media.Imaging
Imports UPK.Presentation

Namespace Images
    ''' <summary>
    ''' Shows one image: the bitmap that GetImage builds, loaded when the view asks for it, or why
    ''' there is none.
    ''' </summary>
    Public MustInherit Class MainViewModelBase
        Inherits ViewModelBase

        Private _image As BitmapImage
        Private _isSupported As Boolean
        Private _isEmpty As Boolean
        Private _errorMessage As String

        Public ReadOnly Property Image As BitmapImage
            Get
                Return _image
            End Get
        End Property

        Public Property IsSupported As Boolean
            Get
                Return _isSupported
            End Get
            Set(value As Boolean)
                _isSupported = value
                OnPropertyChanged(NameOf(IsSupported))
            End Set
        End Property

        Public Property IsEmpty As Boolean
            Get
                Return _isEmpty
            End Get
            Set(value As Boolean)
                _isEmpty = value
                OnPropertyChanged(NameOf(IsEmpty))
            End Set
        End Property

        Public Property ErrorMessage As String
            Get
                Return _errorMessage
            End Get
            Set(value As String)
                _errorMessage = value
                OnPropertyChanged(NameOf(ErrorMessage))
            End Set
        End Property

        ''' <summary>
        ''' Builds the bitmap once, for a supported, not empty image; a failure shows as the error
        ''' message.
        ''' </summary>
        Public Sub LoadImage()
            If _image IsNot Nothing OrElse Not IsSupported OrElse IsEmpty Then Return
            Try
                SetImage(GetImage())
            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
        End Sub

        ''' <summary>Builds the bitmap again, after a setting that changes it.</summary>
        Public Sub Reload()
            SetImage(Nothing)
            LoadImage()
        End Sub

        Protected MustOverride Function GetImage() As BitmapImage

        Protected Overrides Sub OnDispose()
            SetImage(Nothing)
            MyBase.OnDispose()
        End Sub

        Private Sub SetImage(image As BitmapImage)
            _image = image
            OnPropertyChanged(NameOf(Me.Image))
        End Sub

    End Class
End Namespace
