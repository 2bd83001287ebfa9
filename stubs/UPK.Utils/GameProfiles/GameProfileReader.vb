' Stands in for the maker's UPK.Utils library.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Xml.Linq
Imports UPK.Utils.Adapters

Namespace GameProfiles
    ''' <summary>
    ''' Finds the game of a folder from its game profile, the file GameProfile.xml (its form is in
    ''' README.md), and holds the object descriptors that package adapters use. Callers reach its
    ''' members through the namespace, as GameProfiles.GetGames (a module named GameProfiles would
    ''' hide the namespace in GameProfiles.Platforms).
    ''' </summary>
    Public Module GameProfileReader

        Friend Const ProfileFileName As String = "GameProfile.xml"
        Private ReadOnly _objectDescriptors As New ObjectDescriptorTable()

        Public ReadOnly Property ObjectDescriptors As ObjectDescriptorTable
            Get
                Return _objectDescriptors
            End Get
        End Property

        ''' <summary>
        ''' The game described by the nearest GameProfile.xml in the folder of file (or in directory
        ''' when file is Nothing) or one of its parents. A profile flagged Development counts only
        ''' when isDevelopment is True. Without a profile that counts, the result is one unknown game
        ''' for directory (or the file's folder) when includeUnknownGames is True, else nothing.
        ''' </summary>
        Public Function GetGames(file As FileInfo, directory As DirectoryInfo, includeUnknownGames As Boolean, isDevelopment As Boolean) As IEnumerable(Of IGame)
            Dim start = If(file?.Directory, directory)
            If start Is Nothing Then Throw New ArgumentNullException(NameOf(directory))

            Dim folder = start
            While folder IsNot Nothing
                Dim profileFile As New FileInfo(Path.Combine(folder.FullName, ProfileFileName))
                If profileFile.Exists Then
                    Dim game = ReadProfile(profileFile, isDevelopment)
                    If game IsNot Nothing Then Return {game}
                    Exit While
                End If
                folder = folder.Parent
            End While

            If Not includeUnknownGames Then Return Enumerable.Empty(Of IGame)()
            Return {New Game(If(directory, start), Nothing, True, Platforms.Unknown, False, Enumerable.Empty(Of String)())}
        End Function

        ''' <summary>
        ''' Reads one profile; Nothing when it is flagged Development and isDevelopment is False.
        ''' </summary>
        Private Function ReadProfile(profileFile As FileInfo, isDevelopment As Boolean) As Game
            Dim root = XDocument.Load(profileFile.FullName).Root
            If root.Name.LocalName <> "GameProfile" Then Throw New InvalidDataException($"{profileFile.FullName}: the root element must be GameProfile.")

            Dim flags = If(CStr(root.Attribute("Flags")), "").Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim unknownFlag = flags.FirstOrDefault(Function(x) x <> "EnableCustomTFCs" AndAlso x <> "Development")
            If unknownFlag IsNot Nothing Then Throw New InvalidDataException($"{profileFile.FullName}: unknown flag {unknownFlag}.")
            If flags.Contains("Development") AndAlso Not isDevelopment Then Return Nothing

            Dim platform = Platforms.Unknown
            Dim platformName = CStr(root.Attribute("Platform"))
            If platformName IsNot Nothing AndAlso Not [Enum].TryParse(platformName, True, platform) Then
                Throw New InvalidDataException($"{profileFile.FullName}: unknown platform {platformName}.")
            End If

            Dim game As New Game(profileFile.Directory,
                                 CStr(root.Attribute("DisplayName")),
                                 False,
                                 platform,
                                 flags.Contains("EnableCustomTFCs"),
                                 root.Elements("ExcludedFile").Select(Function(x) CStr(x.Attribute("Name"))).Where(Function(x) Not String.IsNullOrEmpty(x)))

            For Each dlc In root.Elements("DLC")
                Dim dlcFolder = CStr(dlc.Attribute("Folder"))
                If String.IsNullOrEmpty(dlcFolder) Then Throw New InvalidDataException($"{profileFile.FullName}: a DLC element has no Folder.")
                dlcFolder = dlcFolder.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
                game.AddDLC(New DirectoryInfo(Path.Combine(profileFile.DirectoryName, dlcFolder)), CStr(dlc.Attribute("DisplayName")))
            Next

            Return game
        End Function

    End Module
End Namespace
