' Stand-in for resources that Mono's System.Data.Entity (Entity Framework 4) is built without: the
' XML schemas that it checks models against (here empty ones, which reject nothing) and the SQL Server
' provider manifest (here the store types that this project's models use). On .NET Framework these
' are part of System.Data.Entity and this is not needed. The host calls Registrar once at start; Mono
' then takes the resources that System.Data.Entity lacks from this assembly.
Namespace EntityRecursos

    Public Module Recursos

        Public Sub Registrar()
            AddHandler AppDomain.CurrentDomain.ResourceResolve, AddressOf Resolver
        End Sub

        Private Function Resolver(ByVal sender As Object, ByVal e As ResolveEventArgs) As Reflection.Assembly
            If e.Name.StartsWith("System.Data.Resources.") Then Return GetType(Recursos).Assembly
            Return Nothing
        End Function

    End Module

End Namespace
