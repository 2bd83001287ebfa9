' Stands in for the maker's UPK.Utils library.
Imports System.IO
Imports System.Linq
Imports UPK.Utils.GameProfiles

Namespace ExternalStorages
    ''' <summary>
    ''' Finds the files that hold data stored outside a package.
    ''' </summary>
    Public Interface IExternalStorageResolver
        ''' <summary>The texture file cache of that name (it may not exist).</summary>
        Function GetTFCFile(tfcName As String) As FileInfo
    End Interface

    ''' <summary>
    ''' Resolves a TFC name to the file &lt;name&gt;.tfc in the folder of the packages; for a DLC,
    ''' in its folder or else in the base game's.
    ''' </summary>
    Public Class ExternalStorageResolver
        Implements IExternalStorageResolver

        Private ReadOnly _directories As DirectoryInfo()

        Public Sub New(gameComponent As IGameComponent)
            If gameComponent Is Nothing Then Throw New ArgumentNullException(NameOf(gameComponent))
            _directories = {gameComponent.PackageFolder.Directory, gameComponent.Game.Components(0).PackageFolder.Directory}
        End Sub

        ''' <summary>The first folder's file when no folder has it.</summary>
        Public Function GetTFCFile(tfcName As String) As FileInfo Implements IExternalStorageResolver.GetTFCFile
            If String.IsNullOrEmpty(tfcName) Then Throw New ArgumentNullException(NameOf(tfcName))
            Dim files = _directories.Select(Function(x) New FileInfo(Path.Combine(x.FullName, tfcName & UConstants.TFCExtension))).ToArray()
            Return If(files.FirstOrDefault(Function(x) x.Exists), files(0))
        End Function
    End Class
End Namespace
