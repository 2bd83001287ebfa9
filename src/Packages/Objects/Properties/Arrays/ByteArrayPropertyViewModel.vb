Imports UPK.Presentation.Dialogs
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.Properties.Arrays
    ''' <summary>
    ''' Array property whose items are not told apart, shown as hex like an unsupported property;
    ''' its type shows the item count.
    ''' </summary>
    Public Class ByteArrayPropertyViewModel
        Inherits UnsupportedPropertyViewModel

        Public Sub New(value As FObjectArrayPropertyAdapter, parent As IPropertyInfo, propertyDisplayer As IDialogDisplayer)
            MyBase.New(value, parent, propertyDisplayer)
            _Count = value.Count
        End Sub

        Public ReadOnly Property Count As Integer

        Public Overrides ReadOnly Property TagType As String
            Get
                ' A count of 3 appends "[3]".
                Return $"{MyBase.TagType}[{Count}]"
            End Get
        End Property
    End Class
End Namespace
