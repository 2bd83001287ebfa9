' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.Images

Namespace TexturePacks.TFCs
    ''' <summary>
    ''' The TFC files of one texture pack export, by name: the first mip written to a name starts
    ''' its file anew, the next ones are appended.
    ''' </summary>
    Public MustInherit Class TFCFactory

        Private ReadOnly _files As New Dictionary(Of String, TFCFile)(StringComparer.OrdinalIgnoreCase)

        Friend Function GetFile(directory As DirectoryInfo, name As String) As TFCFile
            Dim file As TFCFile = Nothing
            If Not _files.TryGetValue(name, file) Then
                file = New TFCFile(name, New FileInfo(Path.Combine(directory.FullName, name & UConstants.TFCExtension)))
                _files.Add(name, file)
            End If
            Return file
        End Function

    End Class

    ''' <summary>
    ''' The texture pack's own TFCs, for textures whose data lies in their package: one per game
    ''' component, named as the component's mapping file.
    ''' </summary>
    Public NotInheritable Class LocalTFCFactory
        Inherits TFCFactory

        Friend Overloads Function GetFile(directory As DirectoryInfo, packageFolder As IPackageFolder) As TFCFile
            If packageFolder Is Nothing Then Throw New ArgumentNullException(NameOf(packageFolder))
            Return GetFile(directory, packageFolder.GameComponent.TFCMappingFileName)
        End Function

    End Class

    ''' <summary>
    ''' The texture pack's TFCs named as the game's, for textures whose mips lie in a TFC.
    ''' </summary>
    Public NotInheritable Class ExternalTFCFactory
        Inherits TFCFactory
    End Class

    ''' <summary>
    ''' A TFC file of a texture pack that mips are appended to.
    ''' </summary>
    Friend NotInheritable Class TFCFile

        Private _isStarted As Boolean

        Public Sub New(name As String, file As FileInfo)
            Me.Name = name
            Me.File = file
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property File As FileInfo

        Public Function Append(mip As IDDSFileMip) As FTextureMipEntry
            Dim data = mip.RawImageData
            Using stream As New FileStream(File.FullName, If(_isStarted, FileMode.Append, FileMode.Create), FileAccess.Write)
                _isStarted = True
                Dim offset = CInt(stream.Position)
                stream.Write(data, 0, data.Length)
                Return New FTextureMipEntry(mip.SizeX, mip.SizeY, offset, data.Length)
            End Using
        End Function

    End Class
End Namespace
