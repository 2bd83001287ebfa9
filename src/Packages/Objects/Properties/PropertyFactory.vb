' Turns one property adapter into the view model that presents and edits it, choosing by the
' adapter's runtime type. Create walks a single If/ElseIf chain of TypeOf tests. Most branches
' wrap a value editor in EditablePropertyViewModel together with the parent path. Typed arrays get
' ArrayPropertyViewModel with a per-element editor factory, and plain arrays get
' ByteArrayPropertyViewModel. Scalar, name and enum editors receive setter lambdas that write
' edits back into the adapter. The dialog service and displayer are passed only to the editors
' that take them.
Imports UPK.Explorer.Packages.Objects.Properties.Arrays
Imports UPK.Explorer.Packages.Objects.ValueEditors.Structures
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Properties.Arrays
Imports UPK.Utils.Core
Imports UPK.Presentation.Dialogs

Namespace Packages.Objects.Properties
    ''' <summary>
    ''' Has no state; its one shared method is the only member, so it is used without an instance.
    ''' </summary>
    Public Class PropertyFactory

        ''' <summary>
        ''' Tests run top to bottom and the first match wins, so a new adapter type must go above
        ''' any broader type it derives from, or the broader branch will claim it. A Nothing value
        ''' fails every TypeOf test and reaches the final Else. Because every branch assigns res,
        ''' the result is never Nothing.
        ''' </summary>
        Public Shared Function Create(value As FObjectPropertyAdapterBase, parent As IPropertyInfo, dialogService As IPackageDialogService, propertyDisplayer As IDialogDisplayer) As PropertyViewModelBase
            Dim res As PropertyViewModelBase = Nothing

            If TypeOf value Is FObjectStrPropertyAdapter Then
                Dim item As FObjectStrPropertyAdapter = DirectCast(value, FObjectStrPropertyAdapter)
                ' The editor starts from ValueString and Format, and each edit it reports is
                ' written back through UpdateStringValue.
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.StringViewModel(item.ValueString, Sub(x) item.UpdateStringValue(x), item.Format))
            ElseIf TypeOf value Is FObjectIntPropertyAdapter Then
                Dim item As FObjectIntPropertyAdapter = DirectCast(value, FObjectIntPropertyAdapter)
                ' Same pattern as the string case: the editor gets the current value and a lambda
                ' that writes edits back. Only the update method called differs per adapter type.
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.IntViewModel(item.Value, Sub(x) item.UpdateIntValue(x)))
            ElseIf TypeOf value Is FObjectBoolAsBytePropertyAdapter Then
                Dim item As FObjectBoolAsBytePropertyAdapter = DirectCast(value, FObjectBoolAsBytePropertyAdapter)
                ' The two boolean adapters both write back through UpdateValue but get separate
                ' editor types, one matching each adapter type.
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.BoolAsByteViewModel(item.Value, Sub(x) item.UpdateValue(x)))
            ElseIf TypeOf value Is FObjectBoolAsInt32PropertyAdapter Then
                Dim item As FObjectBoolAsInt32PropertyAdapter = DirectCast(value, FObjectBoolAsInt32PropertyAdapter)
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.BoolAsInt32ViewModel(item.Value, Sub(x) item.UpdateValue(x)))
            ElseIf TypeOf value Is FObjectBytePropertyAdapter Then
                Dim item As FObjectBytePropertyAdapter = DirectCast(value, FObjectBytePropertyAdapter)
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.ByteViewModel(item.Value, Sub(x) item.UpdateByteValue(x)))
            ElseIf TypeOf value Is FObjectFloatPropertyAdapter Then
                Dim item As FObjectFloatPropertyAdapter = DirectCast(value, FObjectFloatPropertyAdapter)
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.FloatViewModel(item.Value, Sub(x) item.UpdateFloatValue(x)))

                'STRUCTURES
            ElseIf TypeOf value Is FObjectPropertyAdapter(Of FVector2D) Then
                ' Fixed structure branches hand the editor item.Value directly and, unlike the
                ' scalar branches, pass no write-back lambda.
                Dim item As FObjectPropertyAdapter(Of FVector2D) = DirectCast(value, FObjectPropertyAdapter(Of FVector2D))
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.Structures.Vector2DViewModel(item.Value))

            ElseIf TypeOf value Is FObjectPropertyAdapter(Of FVector) Then
                Dim item As FObjectPropertyAdapter(Of FVector) = DirectCast(value, FObjectPropertyAdapter(Of FVector))
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.Structures.VectorViewModel(item.Value))

            ElseIf TypeOf value Is FObjectPropertyAdapter(Of FBox) Then
                Dim item As FObjectPropertyAdapter(Of FBox) = DirectCast(value, FObjectPropertyAdapter(Of FBox))
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.Structures.BoxViewModel(item.Value))

                'INTPOINT
            ElseIf TypeOf value Is FObjectPropertyAdapter(Of FIntPoint) Then
                Dim item As FObjectPropertyAdapter(Of FIntPoint) = DirectCast(value, FObjectPropertyAdapter(Of FIntPoint))
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.Structures.IntPointViewModel(item.Value))

            ElseIf TypeOf value Is FObjectPropertyAdapter(Of FQuat) Then
                Dim item As FObjectPropertyAdapter(Of FQuat) = DirectCast(value, FObjectPropertyAdapter(Of FQuat))
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.Structures.QuatViewModel(item.Value))
                'Matrix
            ElseIf TypeOf value Is FObjectPropertyAdapter(Of FMatrix) Then
                Dim item As FObjectPropertyAdapter(Of FMatrix) = DirectCast(value, FObjectPropertyAdapter(Of FMatrix))
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.Structures.MatrixViewModel(item.Value))
                'Rotator
            ElseIf TypeOf value Is FObjectPropertyAdapter(Of FRotator) Then
                Dim item As FObjectPropertyAdapter(Of FRotator) = DirectCast(value, FObjectPropertyAdapter(Of FRotator))
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.Structures.RotatorViewModel(item.Value))
                'FObjectStructPropertyAdapter
            ElseIf TypeOf value Is FObjectStructPropertyAdapter Then

                Dim item As FObjectStructPropertyAdapter = DirectCast(value, FObjectStructPropertyAdapter)
                ' Only a struct adapter that none of the typed branches above matched lands here.
                ' A PropertyInfo built from the name, TagType and parent gives the editor its own
                ' node in the path. The struct is passed as raw bytes from ValueAsBytes, along
                ' with the displayer.
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.Structures.UnknownStructViewModel(item.TagType, New PropertyInfo(item.Name, item.TagType, parent), item.ValueAsBytes, propertyDisplayer))

                'ObjectPropertyCollection
            ElseIf TypeOf value Is FObjectObjectPropertyAdapter Then
                Dim item As FObjectObjectPropertyAdapter = DirectCast(value, FObjectObjectPropertyAdapter)
                ' The nested collection editor gets the adapter's inner Value and its own
                ' PropertyInfo node, so children build paths under this property. The lambda it
                ' receives calls UpdateSize with the package's Profile.
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.Structures.ObjectPropertyCollectionViewModel(item.Value, New PropertyInfo(item.Name, item.TagType, parent), Sub() item.UpdateSize(item.Package.Profile), dialogService, propertyDisplayer))
            ElseIf TypeOf value Is FObjectReferencePropertyAdapter Then
                Dim p As FObjectReferencePropertyAdapter = DirectCast(value, FObjectReferencePropertyAdapter)

                ' No setter is given here. The editor gets the reference value, Nothing for its
                ' second argument, the owning package and the dialog service.
                res = New EditablePropertyViewModel(p, parent, New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.ObjectReferenceViewModel(p.Value, Nothing, p.Package, dialogService))

                'BASE STRUCT
            ElseIf TypeOf value Is FObjectPropertyAdapter(Of FColor) Then
                Dim item As FObjectPropertyAdapter(Of FColor) = DirectCast(value, FObjectPropertyAdapter(Of FColor))
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.Structures.ColorViewModel(item.Value))

            ElseIf TypeOf value Is FObjectPropertyAdapter(Of FLinearColor) Then
                Dim item As FObjectPropertyAdapter(Of FLinearColor) = DirectCast(value, FObjectPropertyAdapter(Of FLinearColor))
                res = New EditablePropertyViewModel(item, parent, New UPK.Explorer.Packages.Objects.ValueEditors.Structures.LinearColorViewModel(item.Value))

                'ARRAY
            ElseIf TypeOf value Is FObjectArrayPropertyAdapterBase(Of ObjectItem) Then
                ' Each array branch builds ArrayPropertyViewModel with a factory lambda that is
                ' called per element with the element and its PropertyInfo p. Here each ObjectItem
                ' becomes a nested collection editor over its Properties. It gets Nothing where a
                ' single object property gets the UpdateSize callback.
                res = New ArrayPropertyViewModel(Of ObjectItem)(DirectCast(value, FObjectArrayPropertyAdapterBase(Of ObjectItem)), parent, Function(item, p) New ObjectPropertyCollectionViewModel(item.Properties, p, Nothing, dialogService, propertyDisplayer), propertyDisplayer)
            ElseIf TypeOf value Is FObjectArrayPropertyAdapterBase(Of ObjectReference) Then
                Dim adapter As FObjectArrayPropertyAdapterBase(Of ObjectReference) = DirectCast(value, FObjectArrayPropertyAdapterBase(Of ObjectReference))
                ' The adapter is bound to a local so the element lambda can capture its Package
                ' for every reference editor.
                res = New ArrayPropertyViewModel(Of ObjectReference)(adapter, parent, Function(item, p) New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.ObjectReferenceViewModel(item.Adapter, Nothing, adapter.Package, dialogService), propertyDisplayer)
            ElseIf TypeOf value Is FObjectArrayPropertyAdapterBase(Of NameReference) Then
                ' Each name element writes edits back through its own item.Adapter.Update, not
                ' through the array adapter.
                res = New ArrayPropertyViewModel(Of NameReference)(DirectCast(value, FObjectArrayPropertyAdapterBase(Of NameReference)), parent, Function(item, p) New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.NameViewModel(item.Adapter, Sub(x) item.Adapter.Update(x), item.ValueString, dialogService), propertyDisplayer)

                'BASE ARRAY


            ElseIf TypeOf value Is FObjectFixedSizeArrayPropertyAdapter(Of ByteArray) Then
                Dim adapter As FObjectFixedSizeArrayPropertyAdapter(Of ByteArray) = DirectCast(value, FObjectFixedSizeArrayPropertyAdapter(Of ByteArray))
                ' Fixed-size byte arrays show each element as raw bytes through
                ' UnknownDataViewModel, using the array adapter's package and the element's path
                ' p.
                res = New ArrayPropertyViewModel(Of ByteArray)(adapter, parent, Function(item, p) New UPK.Explorer.Packages.Objects.ValueEditors.Structures.UnknownDataViewModel(adapter.Package, p, item.ValueAsBytes, propertyDisplayer), propertyDisplayer)

            ElseIf TypeOf value Is FObjectArrayPropertyAdapter Then
                Dim item As FObjectArrayPropertyAdapter = DirectCast(value, FObjectArrayPropertyAdapter)
                ' This test comes after the typed array cases. A plain FObjectArrayPropertyAdapter
                ' gets ByteArrayPropertyViewModel, which takes the adapter and displayer but no
                ' element factory.
                res = New UPK.Explorer.Packages.Objects.Properties.Arrays.ByteArrayPropertyViewModel(item, parent, propertyDisplayer)

                ' ENUM
            ElseIf TypeOf value Is FObjectByteAsEnumPropertyAdapter1 Then
                Dim p As FObjectByteAsEnumPropertyAdapter1 = DirectCast(value, FObjectByteAsEnumPropertyAdapter1)
                ' The editor receives two independent setters, one calling EnumType.Update and one
                ' calling UpdateByteValue, so the enum type and the byte can change separately.
                res = New EditablePropertyViewModel(p, parent, New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.EnumWithByteViewModel(p.EnumType, p.TagType, p.Value, Sub(x) p.EnumType.Update(x), Sub(x) p.UpdateByteValue(x), dialogService))
            ElseIf TypeOf value Is FObjectByteAsEnumPropertyAdapter8 Then
                Dim p As FObjectByteAsEnumPropertyAdapter8 = DirectCast(value, FObjectByteAsEnumPropertyAdapter8)
                ' Here the value has its own Update method, so EnumWithNameViewModel gets setters
                ' for both EnumType and Value, plus ValueString for display.
                res = New EditablePropertyViewModel(p, parent, New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.EnumWithNameViewModel(p.EnumType, Sub(x) p.EnumType.Update(x), p.Value, Sub(x) p.Value.Update(x), p.TagType, p.ValueString, dialogService))
            ElseIf TypeOf value Is FObjectByteAsNamePropertyAdapter Then
                Dim p As FObjectByteAsNamePropertyAdapter = DirectCast(value, FObjectByteAsNamePropertyAdapter)
                ' Byte-as-name and plain name adapters get identical NameViewModel wiring, each in
                ' its own TypeOf branch.
                res = New EditablePropertyViewModel(p, parent, New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.NameViewModel(p.Value, Sub(x) p.Value.Update(x), p.ValueString, dialogService))
            ElseIf TypeOf value Is FObjectNamePropertyAdapter Then
                Dim p As FObjectNamePropertyAdapter = DirectCast(value, FObjectNamePropertyAdapter)
                res = New EditablePropertyViewModel(p, parent, New UPK.Explorer.Packages.Objects.ValueEditors.SimpleTypes.NameViewModel(p.Value, Sub(x) p.Value.Update(x), p.ValueString, dialogService))
            ElseIf TypeOf value Is FObjectPropertyAdapter Then
                ' Reached only by FObjectPropertyAdapter values that matched none of the earlier
                ' tests. They are shown through UnsupportedPropertyViewModel with the displayer.
                res = New UnsupportedPropertyViewModel(DirectCast(value, FObjectPropertyAdapter), parent, propertyDisplayer)
            Else
                ' Every other adapter base value, including Nothing, falls through to the generic
                ' PropertyViewModel.
                res = New PropertyViewModel(value, parent)
            End If

            Return res
        End Function
    End Class
End Namespace
