Namespace My
    Partial Friend NotInheritable Class MySettings
        ''' <summary>
        ''' Replaces the application-scoped conexion for the rest of the run.
        ''' </summary>
        Public WriteOnly Property ChangeConnectionString() As String
            Set(ByVal value As String)
                Me("conexion") = value
            End Set
        End Property
    End Class
End Namespace
