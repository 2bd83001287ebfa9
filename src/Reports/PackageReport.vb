' Holds one package's report figures as plain settable properties with no logic: texture and
' instance counts, their duplicate counts, and a recommendation text.
Namespace Reports

    Public Class PackageReport
        Public Property PackageName As String
        Public Property SingleTextureCount As Integer
        Public Property SingleDuplicateCount As Integer
        Public Property MultiInstanceCount As Integer
        Public Property MultiDuplicateCount As Integer

        Public Property Recommendation As String
    End Class

End Namespace
