' Stores and reads RegistroEntradaFicha records through an Entity Framework object context. Each
' method opens its own context and disposes it on exit, so no tracked state carries over between
' calls. Add builds its context from the connection string assembled by GetEntityConnectionString,
' while Update, Delete, GetSingle1 and GetAll1 use the context's parameterless constructor. Update
' and Delete first look the row up by CLAVEUNICA, so the key must match exactly one stored row.
Imports System.Reflection
Imports ApiRes_2.REGESEntities1
Public Module RegistroEntradaFichaDAL
    Public Sub Add(ByVal objRegistroEntradaFicha As RegistroEntradaFicha)
        'Setup new Class using EntityConnection string
        Using objREGESEntities As New REGESEntities1(GetEntityConnectionString())

            'Add newRegistroEntradaFicha into the context
            objREGESEntities.RegistroEntradaFicha.AddObject(objRegistroEntradaFicha)
            'Call Save Changes
            objREGESEntities.SaveChanges()

        End Using
    End Sub

    

    ''' <summary>
    ''' Builds the string in two layers: a SQL Server provider string from the server, catalog and
    ''' the credentials in My.Settings, then an EntityClient string that wraps it with the provider
    ''' name and the FichaEntrada model metadata.
    ''' </summary>
    Public Function GetEntityConnectionString() As String

        Dim sProviderName As String = "System.Data.SqlClient"
        Const sDatabase As String = "REGES"
        Const sDataSource As String = "dbhost.example"
        Dim sUserName As String = My.Settings.UsuarioBD
        Dim sPassword As String = My.Settings.ClaveBD
        Dim sProviderConnection As New SqlClient.SqlConnectionStringBuilder
        ' Set the properties for the data source.
        With sProviderConnection
            .DataSource = sDataSource
            .InitialCatalog = sDatabase
            ' Add UserName and Password when IntegratedSecurity is false
            .UserID = sUserName
            .Password = sPassword
            .ApplicationName = "EntityFramework"
            ' Multiple active result sets let one connection keep several readers open at the same
            ' time.
            .MultipleActiveResultSets = True
        End With
        ' Build the SqlConnection connection string.
        Dim sProviderString As String = sProviderConnection.ToString()
        Dim eConnectionString As New System.Data.EntityClient.EntityConnectionStringBuilder
        With eConnectionString
            ' Set the Metadata location.
            .Provider = sProviderName
            .ProviderConnectionString = sProviderString
            .Metadata = "res://*/FichaEntrada.csdl|res://*/FichaEntrada.ssdl|res://*/FichaEntrada.msl"
        End With
        Return eConnectionString.ToString()

    End Function

    Public Sub Update(ByVal objRegistroEntradaFicha As RegistroEntradaFicha)
        Using objREGESEntities As New REGESEntities1()

            ' The query loads the stored row so that ApplyCurrentValues has a tracked entity with
            ' the same key. Single throws when no row, or more than one row, has that CLAVEUNICA.
            objREGESEntities.RegistroEntradaFicha.Attach( _
                (From r In objREGESEntities.RegistroEntradaFicha
                 Where r.CLAVEUNICA = objRegistroEntradaFicha.CLAVEUNICA).Single())

            ' Copies the incoming object's scalar values onto the tracked entity, so SaveChanges
            ' writes only the columns whose values differ.
            objREGESEntities.RegistroEntradaFicha.ApplyCurrentValues(objRegistroEntradaFicha)
            objREGESEntities.SaveChanges()
        End Using
    End Sub

    Public Sub Delete(ByVal objRegistroEntradaFicha As RegistroEntradaFicha, ByVal cLAVEUNICA As Integer)
        Using objREGESEntities As New REGESEntities1()
            ' The row is loaded by the cLAVEUNICA argument and replaces the object passed in.
            ' Single throws when zero or several rows match, so nothing is deleted in that case.
            objRegistroEntradaFicha = (From r In objREGESEntities.RegistroEntradaFicha
                           Where r.CLAVEUNICA = cLAVEUNICA).Single()
            objREGESEntities.RegistroEntradaFicha.Attach(objRegistroEntradaFicha)
            objREGESEntities.RegistroEntradaFicha.DeleteObject(objRegistroEntradaFicha)
            objREGESEntities.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row has the key.
    ''' </summary>
    Public Function GetSingle1(ByVal objRegistroEntradaFicha As RegistroEntradaFicha, ByVal cLAVEUNICA As Integer) As RegistroEntradaFicha
        Using objREGESEntities As New REGESEntities1()
            Return (From r In objREGESEntities.RegistroEntradaFicha
                    Where r.CLAVEUNICA = cLAVEUNICA).FirstOrDefault()
        End Using
    End Function

    Public Function GetAll1(ByVal objRegistroEntradaFicha As RegistroEntradaFicha) As List(Of RegistroEntradaFicha)
        Using objREGESEntities As New REGESEntities1()
            ' ToList runs the query before the Using block disposes the context, so the caller
            ' gets loaded objects rather than a deferred query.
            Return objREGESEntities.RegistroEntradaFicha.ToList()
        End Using
    End Function
End Module
