' Stand-in for the Windows API Code Pack's save dialog: written from the calls in src (see README).
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace Dialogs
    ''' <summary>
    ''' A save file dialog; ShowDialog hands on to WPF's Microsoft.Win32.SaveFileDialog.
    ''' </summary>
    Public Class CommonSaveFileDialog

        Public Property Title As String
        ''' <summary>The file name the dialog proposes.</summary>
        Public Property DefaultFileName As String
        Public Property InitialDirectory As String
        ''' <summary>Added to a name typed without one; with or without its dot.</summary>
        Public Property DefaultExtension As String
        Public ReadOnly Property Filters As New Collection(Of CommonFileDialogFilter)
        ''' <summary>The chosen file, once ShowDialog gave Ok.</summary>
        Public ReadOnly Property FileName As String

        Public Function ShowDialog() As CommonFileDialogResult
            Dim dialog As New Microsoft.Win32.SaveFileDialog() With {
                .Title = Title,
                .FileName = DefaultFileName,
                .InitialDirectory = InitialDirectory,
                .DefaultExt = DefaultExtension,
                .AddExtension = True,
                .Filter = String.Join("|", Filters.Select(Function(x) x.ToFilter()))
            }
            If dialog.ShowDialog() <> True Then Return CommonFileDialogResult.Cancel
            _FileName = dialog.FileName
            Return CommonFileDialogResult.Ok
        End Function
    End Class

    ''' <summary>
    ''' A file type of a dialog: a display name and its extensions, separated by commas or
    ''' semicolons (".fbx", "*.fbx" and "fbx" are the same).
    ''' </summary>
    Public Class CommonFileDialogFilter

        Public Sub New(displayName As String, extensionList As String)
            Me.DisplayName = displayName
            Extensions = extensionList.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(x) x.Trim().TrimStart("*"c).TrimStart("."c)).ToArray()
        End Sub

        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property Extensions As IReadOnlyList(Of String)

        ''' <summary>The filter in the form of WPF's dialogs: "name (*.a;*.b)|*.a;*.b".</summary>
        Friend Function ToFilter() As String
            Dim patterns = String.Join(";", Extensions.Select(Function(x) "*." & x))
            Return $"{DisplayName} ({patterns})|{patterns}"
        End Function
    End Class

    ''' <summary>How a dialog was closed.</summary>
    Public Enum CommonFileDialogResult
        None
        Ok
        Cancel
    End Enum
End Namespace
