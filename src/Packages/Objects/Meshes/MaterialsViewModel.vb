' Presents a mesh's distinct material references as editable object-reference rows, each labelled
' "Material". Any failure while gathering them is caught and stored as an error message, so
' construction itself never fails once a mesh is given.
Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes
Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Meshes


Namespace Packages.Objects.Meshes
Public Class MaterialsViewModel
  Inherits EditableObjectDataCollectionViewModelBase

  Private ReadOnly _value As IMeshAdapter
  Private _ErrorMessage As String


  ''' <summary>
  ''' A null mesh throws ArgumentNullException; package and dialogService only reach each reference
  ''' editor.
  ''' </summary>
  Public Sub New(value As IMeshAdapter, package As IPackageAdapter, dialogService As IPackageDialogService)
    If value Is Nothing Then
      Throw New ArgumentNullException(NameOf(value))
    End If
    _value = value

    ' An exception stops the loop, but rows added before it stay and its message is kept.
    Try
      For Each mat In value.GetUniqueMaterialReferences()
        _properties.Add(
          New NamedEditableValueViewModel(
              "Material",
              New ObjectReferenceViewModel(mat, UConstants.Material, package, dialogService),
              True
            )
        )
      Next
    Catch ex As Exception
      _ErrorMessage = ex.Message
    End Try

    ' This runs after the loop even when it failed, over whatever rows exist.
    InitProperties()
  End Sub

  Public Overrides ReadOnly Property DataType As String
    Get
      Return "Materials"
    End Get
  End Property

  Public ReadOnly Property ErrorMessage As String
    Get
      Return _ErrorMessage
    End Get
  End Property

  Public ReadOnly Property HasError As Boolean
    Get
      Return Not String.IsNullOrEmpty(ErrorMessage)
    End Get
  End Property
End Class
End Namespace
