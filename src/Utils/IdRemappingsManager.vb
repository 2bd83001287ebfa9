' Builds and locates per-game id remapping tables that give duplicate texture definitions distinct
' ids. CreateMapping takes identified textures that have several definitions and leaves the most
' instanced definition untouched. Every other definition gets a numeric suffix, and each of its
' instances is recorded under its package through RegisterInstance. The per-package lists are then
' turned into a sorted GameRemapping. GetRemappingFileInfo derives the remapping file path from a
' game profile file, and GetIdRemappingsFile loads that file as XML when it exists.
Imports UPK.Utils.GameProfiles.IdRemappings
Imports UPK.Utils.GameProfiles
Imports UPK.Explorer.Repositories
Imports UPK.Utils.Adapters


Namespace Utils
Public Class IdRemappingsManager
    Shared Function GetIdRemappingsFile(
            gameProfileFileInfo As IO.FileInfo
                       ) As IGameRemapping
        Dim remappingsFileInfo As IO.FileInfo =
            GetRemappingFileInfo(gameProfileFileInfo)
        If Not remappingsFileInfo Is Nothing AndAlso remappingsFileInfo.Exists() Then
            Return GameRemapping.FromXmlFile(remappingsFileInfo.FullName)
        End If
        Return Nothing
    End Function

    Shared Function CreateMapping(
                     repository As Repositories.ITextureRepository,
                     packages As IEnumerable(Of IPackageAdapter)
                                 ) As IGameRemapping
        ' Every package gets a key up front, so packages with no remapped instance still appear in
        ' the result with a Nothing array. Dictionary.Add throws if two packages share the same
        ' lowercase relative path.
        Dim packageRemappingStubs As New Dictionary(Of String, IEnumerable(Of ObjectRemapping))
        For Each package In packages
            packageRemappingStubs.Add(package.RelativePathFileNameLowerCase, Nothing)
        Next

        Dim identifiedTextures() As IdentifiedTexture
        ' Only textures with more than one definition need remapping; a texture with a single
        ' definition keeps its id.
        identifiedTextures = repository.IdentifiedTextures.Where(Function(x) x.Definitions.Count > 1).ToArray()
        For i As Integer = 0 To identifiedTextures.Length - 1
            Dim arrangedDefinitions() As ITextureDefinition
            ' Sorting by instance count descending puts the most used definition at index 0.
            ' OrderByDescending is stable, so definitions with equal counts keep their original
            ' order.
            arrangedDefinitions =
                identifiedTextures(i).Definitions.OrderByDescending(
                            Function(x) x.Instances.Count).ToArray()

            ' Starting at 1 skips the most used definition, and d doubles as the suffix. With
            ' definitions having 5, 3 and 1 instances, the first keeps its id, its 3 instances get
            ' no entry, the next definition's 3 instances get suffix 1 and the last one's instance
            ' gets suffix 2.
            For d As Integer = 1 To arrangedDefinitions.Count - 1
                With arrangedDefinitions(d)
                    For Each instance In .Instances
                        ' Instances are registered before RemapId(d) runs, so the recorded ids are
                        ' the ones read before the definition is remapped.
                        RegisterInstance(packageRemappingStubs, instance, d)
                    Next
                    .RemapId(d)
                End With
            Next d
        Next

        Dim packageRemappings As New List(Of PackageRemapping)
        For Each remapping In packageRemappingStubs
            Dim objectRemappingArray() As ObjectRemapping = Nothing
            If Not remapping.Value Is Nothing Then
                ' ToArray materialises the chained Append sequence built by RegisterInstance.
                ' Sorting by Id, like sorting packages by Path below, makes the output independent
                ' of texture and package order.
                objectRemappingArray = remapping.Value.OrderBy(
                                Function(x) x.Id).ToArray()
            End If
            Dim packageRemapping As PackageRemapping =
                PackageRemapping.Create(remapping.Key, objectRemappingArray)
            packageRemappings.Add(packageRemapping)
        Next

        Return GameRemapping.Create(
            packageRemappings.OrderBy(Function(x) x.Path).ToArray()
                                   )
    End Function

    Shared Function GetRemappingFileInfo(
            gameProfileFileInfo As IO.FileInfo,
            Optional isTexturePack As Boolean = False
                     ) As IO.FileInfo
        ' A Nothing profile yields Nothing, which GetIdRemappingsFile treats as no remapping file.
        If gameProfileFileInfo Is Nothing Then
            Return Nothing
        End If

        ' For a profile at Profiles\Game.xml this gives Profiles\IdRemappings\Game followed by
        ' IdRemappingsFileSuffix. For a texture pack it gives Profiles\Game followed by the
        ' suffix, so the file sits beside the profile.
        Dim gameProfileFileNameWithoutExt As String = IO.Path.GetFileNameWithoutExtension(gameProfileFileInfo.Name)
        Dim gameProfileDirectory As String = gameProfileFileInfo.Directory.FullName
        If Not isTexturePack Then
            gameProfileDirectory = IO.Path.Combine({$"{gameProfileDirectory}\IdRemappings"})
        End If

        Dim remappingsFilePath As String = IO.Path.Combine(gameProfileDirectory, $"{gameProfileFileNameWithoutExt}{UPK.Utils.UConstants.IdRemappingsFileSuffix}")
        Return New IO.FileInfo(remappingsFilePath)
    End Function

    Private Shared Sub RegisterInstance(
                packageRemappingStubs As Dictionary(Of String, IEnumerable(Of ObjectRemapping)),
                instance As IReadOnlyTextureInstance,
                idSuffix As Integer
                                       )
        Dim package As String = instance.Package.RelativePathFileNameLowerCase
        Dim remapping As ObjectRemapping = ObjectRemapping.Create(instance.Id, idSuffix)

        ' The first remapping for a package replaces the Nothing stub with a one-element array,
        ' and later ones chain on through Append. The indexer throws KeyNotFoundException when the
        ' instance's package was not among those passed to CreateMapping.
        If (packageRemappingStubs(package) Is Nothing) Then
            packageRemappingStubs(package) = {remapping}
        Else
            packageRemappingStubs(package) = packageRemappingStubs(package).Append(remapping)
        End If
    End Sub

End Class
End Namespace
