Namespace Services
''' <summary>
''' Holds one service instance per type, registered by the object that provides it.
''' </summary>
Public NotInheritable Class ServiceLocator

    Public Shared ReadOnly Instance As New ServiceLocator

    Private ReadOnly _services As New Concurrent.ConcurrentDictionary(Of Type, Object)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A later registration for the same type replaces the earlier one.
    ''' </summary>
    Public Sub RegisterService(Of T)(service As T)
        If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
        _services(GetType(T)) = service
    End Sub

    ''' <summary>
    ''' Nothing when no service of that type is registered.
    ''' </summary>
    Public Function GetService(Of T)() As T
        Dim service As Object = Nothing
        If _services.TryGetValue(GetType(T), service) Then Return DirectCast(service, T)
        Return Nothing
    End Function

End Class
End Namespace
