' Presents a box as three indexed child rows, Min, Max and IsValid, each with its own editor. The
' rows are built from the given box, and the base collection is initialized only after all three
' are added.
Imports UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes
Imports UPK.Presentation
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.Structures
    Public Class BoxViewModel
        Inherits EditableObjectDataCollectionViewModelBase
        ''' <summary>
        ''' Initializes a new instance of the BoxViewModel class.
        ''' </summary>
        ''' <param name="value">The FBox object containing the box information.</param>
        Public Sub New(value As FBox)
            _properties.Add(New IndexedEditableValueViewModel("Min", 0, 3, New VectorViewModel(value.Min), True))
            _properties.Add(New IndexedEditableValueViewModel("Max", 1, 3, New VectorViewModel(value.Max), True))
            ' IsValid is edited as a byte. The callback writes the chosen byte straight back into
            ' the same box instance passed to the constructor.
            _properties.Add(New IndexedEditableValueViewModel("IsValid", 2, 3, New BoolAsByteViewModel(value.IsValid, Sub(x As Byte)
                                                                                                                          value.IsValid = x
                                                                                                                      End Sub), True))
            InitProperties()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "Box"
            End Get
        End Property
    End Class
End Namespace
