' Presents a matrix as four rows, one quaternion editor per plane. Each row is wrapped with its
' index 0 to 3 out of 4 and the flag True, in the slot that the object-property editor fills from
' ShowName.
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    Public Class MatrixViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Public Sub New(value As FMatrix)
            _properties.Add(New IndexedEditableValueViewModel("X Plane", 0, 4, New QuatViewModel(value.X), True))
            _properties.Add(New IndexedEditableValueViewModel("Y Plane", 1, 4, New QuatViewModel(value.Y), True))
            _properties.Add(New IndexedEditableValueViewModel("Z Plane", 2, 4, New QuatViewModel(value.Z), True))
            _properties.Add(New IndexedEditableValueViewModel("W Plane", 3, 4, New QuatViewModel(value.W), True))
            ' Runs only after all four rows are in the list.
            InitProperties()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Matrix"
            End Get
        End Property
    End Class
End Namespace
