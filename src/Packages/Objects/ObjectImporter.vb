' Imports a binary data export into an object through its adapter, in three steps that callers run
' in order. First the export is loaded and the user picks which original properties to preserve
' and which imported ones to keep. Next the user maps the name entries and object references that
' the object uses. Finally the import is finished with the preserved properties and the mappings,
' and any results are shown. The first step's result carries the loaded properties and preserved
' names into the last step, and the first two steps return Nothing when their dialog is cancelled.
Imports UPK.Explorer.Packages.Dialogs.ImportObjects
Imports UPK.Explorer.Packages.Dialogs.SelectImportProperties
Imports UPK.Utils
Imports UPK.Utils.Adapters.Objects
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core

Namespace Packages.Objects
Public Class ObjectImporter
#Region "Methods"

    Public Async Function LoadBinaryDataExport(adapter As IObjectAdapter, [file] As ObjectBinaryDataExport, sourceObjectName As String, dialogService As IPackageDialogService) As Task(Of LoadBinaryDataExportResult)

        Dim loadImportResult = adapter.LoadBinaryDataExport([file])
        Dim preservedPropertyNames As String() = {}

        ' The selection dialog appears only when either side has properties; otherwise no property
        ' is removed and the preserved list stays empty.
        If loadImportResult.OriginalProperties.Any() OrElse loadImportResult.ImportProperties.Any() Then
            Dim original = loadImportResult.OriginalProperties.Select(Function(x) x.Name).ToArray()
            Dim import = loadImportResult.ImportProperties.Select(Function(x) x.Name).ToArray()
            Dim vm = New Dialogs.SelectImportProperties.MainViewModel(sourceObjectName, adapter.ObjectId.ToString(), original, import, loadImportResult.DefaultExclusions, loadImportResult.MandatoryImports)
            Await dialogService.ShowDialogAsync(vm)
            If vm.IsCancelled Then Return Nothing

            ' Original properties whose box is still checked are the ones kept; their names are
            ' matched again when the import is finished.
            preservedPropertyNames = vm.Properties.Where(Function(x) x.IsOriginalChecked).Select(Function(x) x.PropertyName).ToArray


            ' Imported properties whose box is unchecked are removed from the adapter at once,
            ' before the import is finished.
            adapter.RemoveProperties(vm.Properties.Where(Function(x) Not x.IsImportChecked).Select(Function(x) x.PropertyName).ToArray)
        End If

        Return New LoadBinaryDataExportResult With {.LoadImportResult = loadImportResult, .PreservedPropertyNames = preservedPropertyNames}
    End Function

    Public Async Function GetImportRemappings(adapter As IObjectAdapter, [file] As ObjectBinaryDataExport, sourceObjectName As String, dialogService As IPackageDialogService) As Task(Of ReferenceRemapper)

        Dim nameEntries = [file].NameEntries
        Dim referencedNameEntries = adapter.GetNameIndices([file].Profile)
        ' Keeps only the name entries that this object refers to; for example, entries with
        ' indices 1, 2 and 3, with only index 2 used, leave just entry 2.
        nameEntries = nameEntries.Where(Function(ne) referencedNameEntries.Any(Function(ni) ni.NameIndex = ne.Index)).ToArray()

        Dim objectReferences = [file].ObjectReferences
        Dim referencedObjectReferences = adapter.GetObjectReferences([file].Profile)
        objectReferences = objectReferences.Where(Function(oe) referencedObjectReferences.Any(Function(ni) ni.Index = oe.Index)).ToArray()

        ' Are there any remappings ?
        If (nameEntries.Any() OrElse objectReferences.Any()) Then


            Dim vm = dialogService.CreateImportObjectsDialog(sourceObjectName, adapter.ObjectId.ToString(), adapter.ExportObject.Group?.ReferenceName, nameEntries, objectReferences)
            Await dialogService.ShowDialogAsync(vm)
            If vm.IsCancelled Then Return Nothing

            Return New ReferenceRemapper(vm.GetNameRemappings(), vm.GetObjectReferenceRemappings())
        End If

        ' An empty remapper means there is nothing to remap, while Nothing means the user
        ' cancelled.
        Return New ReferenceRemapper(New NameEntryRemapping() {}, New ObjectReferenceEntryRemapping() {})
    End Function


    Public Async Function FinalizeImport(adapter As IObjectAdapter, [file] As ObjectBinaryDataExport, loadBinaryDataExportResult As LoadBinaryDataExportResult, remappings As ReferenceRemapper, sourceObjectName As String, dialogService As IPackageDialogService) As Task(Of Boolean)

        ' Passes only the original properties whose names were preserved in the first step,
        ' together with the imported size and the remappings.
        Dim importPropertiesResults = adapter.FinalizeObjectImport(loadBinaryDataExportResult.LoadImportResult.OriginalProperties.Where(Function(x) loadBinaryDataExportResult.PreservedPropertyNames.Contains(x.Name)).ToArray(),
                                                                   loadBinaryDataExportResult.LoadImportResult.ImportedPropertiesSize, remappings, [file].Profile)
        If importPropertiesResults.Any() Then
            Dim vm = New UPK.Explorer.Dialogs.ErrorReportViewModel($"{sourceObjectName} import result", "Severity", "Message", importPropertiesResults)
            Await dialogService.ShowDialogAsync(vm)
        End If

        ' Warnings still show the report but count as success; the import fails only if a result
        ' has the key "Error".
        Return Not importPropertiesResults.Any(Function(x) x.Key = "Error")
    End Function

#End Region
End Class
End Namespace
