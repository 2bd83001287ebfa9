' Exposes a property adapter's name, tag type, value text and flags for binding, reading each one
' from the adapter on every get. The constructor also builds a PropertyInfo from the adapter's
' name and tag type together with the parent info. Subclasses supply RowCount and OnSave. Disposal
' clears the adapter reference, so the pass-through getters throw if they are read afterwards.
Imports System.Windows.Threading
Imports UPK.Presentation
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.Properties
Public MustInherit Class PropertyViewModelBase
    Inherits EditableObjectDataViewModelBase

    Private _value As FObjectPropertyAdapterBase

    Private ReadOnly _propInfo As IPropertyInfo

    Sub New(ByVal value As FObjectPropertyAdapterBase,
            ByVal parent As IPropertyInfo)
        _value = value
        ' Built once here and held read-only, so PropInfo keeps the name and tag type captured at
        ' construction and stays usable after disposal.
        _propInfo = New PropertyInfo(value.Name, value.TagType, parent)
    End Sub

    Public Overridable ReadOnly Property TagName As String
        Get
            Return _value.Name
        End Get
    End Property

    Public ReadOnly Property PropInfo As IPropertyInfo
        Get
            Return _propInfo
        End Get
    End Property

    Public Overrides ReadOnly Property DataType As String
        Get
            ' DataType goes through the overridable TagType, so an override of TagType changes
            ' both.
            Return TagType
        End Get
    End Property

    Public Overridable ReadOnly Property TagType As String
        Get
            Return _value.TagType
        End Get
    End Property

    Public Overridable ReadOnly Property IsUnknownName As Boolean
        Get
            Return _value.IsUnknownName
        End Get
    End Property

    Public Overridable ReadOnly Property Value As String
        Get
            Return _value.ValueString
        End Get
    End Property

    Public Overridable ReadOnly Property IsSupported As Boolean
        Get
            Return _value.IsSupported
        End Get
    End Property

    Public Overridable ReadOnly Property ShowName As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        ' Releases the adapter before the base disposal runs.
        _value = Nothing
        MyBase.OnDispose()
    End Sub

End Class
End Namespace
