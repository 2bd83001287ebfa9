Imports UPK.Presentation

Namespace TexturePacks
    ''' <summary>
    ''' A row of the texture pack tab: a texture id and the DDS file that replaces it.
    ''' </summary>
    Public Class DDSSummaryViewModel
        Inherits ViewModelBase

        Private ReadOnly _key As String
        Private ReadOnly _textureInfo As TextureImportInfo

        Public Sub New(key As String, info As TextureImportInfo)
            If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
            If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))

            _key = key
            _textureInfo = info
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return _key
            End Get
        End Property

        Public ReadOnly Property TextureInfo As TextureImportInfo
            Get
                Return _textureInfo
            End Get
        End Property

        ''' <summary>True when the DDS file cannot replace the texture.</summary>
        Public ReadOnly Property HasError As Boolean
            Get
                Return _textureInfo.ImportErrorMessage IsNot Nothing
            End Get
        End Property

    End Class
End Namespace
