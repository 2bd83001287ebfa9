' Bundles the result of loading an object import with a sequence of preserved property names.
Imports UPK.Utils.Adapters.Objects

Namespace Packages.Objects
Public Class LoadBinaryDataExportResult
  Public Property LoadImportResult As LoadObjectImportResult
  Public Property PreservedPropertyNames As IEnumerable(Of String)
End Class
End Namespace
