Imports UPK.Explorer.Packages.Dialogs
Imports UPK.Presentation.Dialogs

Namespace Packages
    ''' <summary>
    ''' Makes the dialogs of a package's editors and shows them, as an IDialogDisplayer.
    ''' </summary>
    Public Interface IPackageDialogService
        Inherits IDialogDisplayer

        ''' <summary>The name picker, opened on a name index and suffix of the package's name table.</summary>
        Function CreateSelectNameViewModel(nameIndex As Integer, suffix As Integer) As SelectNameViewModel
        ''' <summary>The object picker, opened on an object index; typeFilter (may be Nothing) limits the classes shown.</summary>
        Function CreateSelectObjectReferenceViewModel(reference As Integer, typeFilter As String) As SelectObjectReferenceViewModel
    End Interface
End Namespace
