Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.Packages

Namespace Reports
''' <summary>
''' Result of scanning one package file: its status and message. What the scan read of the
''' signature and compression is passed in but not kept: the report shows none of it.
''' </summary>
Public Class PackageScanResult

    Public Sub New(upkFile As FileInfo,
                   rootDirectory As DirectoryInfo,
                   signature As PackageId,
                   compressionFlag As CompressionFlag?,
                   isFullyCompressed As Boolean?,
                   status As ParsingStatus,
                   message As String)
        If upkFile Is Nothing Then Throw New ArgumentNullException(NameOf(upkFile))

        Me.UpkFile = upkFile
        Me.RootDirectory = rootDirectory
        Me.Status = status
        Me.Message = message
    End Sub

    Public ReadOnly Property UpkFile As FileInfo
    Public ReadOnly Property RootDirectory As DirectoryInfo
    Public ReadOnly Property Status As ParsingStatus
    Public ReadOnly Property Message As String

    ''' <summary>
    ''' The file's path below the scanned folder, or its full path when it lies outside it.
    ''' </summary>
    Public ReadOnly Property RelativePath As String
        Get
            Dim root = RootDirectory?.FullName.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            If RootDirectory IsNot Nothing AndAlso UpkFile.FullName.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
                Return UpkFile.FullName.Substring(root.Length)
            End If
            Return UpkFile.FullName
        End Get
    End Property

End Class
End Namespace
