Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.Packages

Namespace Reports
''' <summary>
''' Result of scanning one package file: its status and message, with what was read of its
''' signature before the scan stopped.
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
        Me.Signature = signature
        Me.CompressionFlag = compressionFlag
        Me.IsFullyCompressed = isFullyCompressed
        Me.Status = status
        Me.Message = message
    End Sub

    Public ReadOnly Property UpkFile As FileInfo
    Public ReadOnly Property RootDirectory As DirectoryInfo
    Public ReadOnly Property Signature As PackageId
    Public ReadOnly Property CompressionFlag As CompressionFlag?
    Public ReadOnly Property IsFullyCompressed As Boolean?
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
