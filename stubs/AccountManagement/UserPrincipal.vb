' Stand-in for System.DirectoryServices.AccountManagement, which Mono lacks: there is no directory here,
' so the current principal is the local account that the program runs as.
Namespace System.DirectoryServices.AccountManagement
    Public Class UserPrincipal
        Public ReadOnly Property Name As String = Environment.UserName
        ''' <summary>A local account has no user principal name.</summary>
        Public ReadOnly Property UserPrincipalName As String = Nothing

        Public Shared ReadOnly Property Current As UserPrincipal
            Get
                Return New UserPrincipal
            End Get
        End Property
    End Class
End Namespace
