' Mirrors the entry-record module for RegistroSalidaFicha rows, using the REGESEntities context
' and the FichaSalida model metadata. Each call creates and disposes its own context, so nothing
' is tracked between calls. Add is the only method that builds its context from
' GetEntityConnectionString; the others use the parameterless constructor. Changes and deletions
' are matched on CLAVEUNICA, which must identify exactly one row.
Imports System.Reflection
Imports ApiRes_2.REGESEntities
Public Module RegistroSalidaFichaDAL
    Public Sub Add(ByVal objRegistroSalidaFicha As RegistroSalidaFicha)
        'Setup new Class using EntityConnection string
        Using objREGESEntities As New REGESEntities(GetEntityConnectionString())

            'Add newRegistroSalidaFicha into the context
            objREGESEntities.RegistroSalidaFicha.AddObject(objRegistroSalidaFicha)
            'Call Save Changes
            objREGESEntities.SaveChanges()

        End Using
    End Sub




    ''' <summary>
    ''' Wraps a SqlClient connection string, built from the fixed server and catalog plus the user
    ''' and password read from My.Settings, inside an EntityClient string that names the provider
    ''' and the model metadata.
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
            ' Lets a single connection keep more than one result set open at once.
            .MultipleActiveResultSets = True
        End With
        ' Build the SqlConnection connection string.
        Dim sProviderString As String = sProviderConnection.ToString()
        Dim eConnectionString As New System.Data.EntityClient.EntityConnectionStringBuilder
        With eConnectionString
            ' Set the Metadata location.
            .Provider = sProviderName
            .ProviderConnectionString = sProviderString
            ' These resource names point at the FichaSalida model embedded in a loaded assembly,
            ' so they must match that model.
            .Metadata = "res://*/FichaSalida.csdl|res://*/FichaSalida.ssdl|res://*/FichaSalida.msl"
        End With
        Return eConnectionString.ToString()

    End Function

    Public Sub Update(ByVal objRegistroSalidaFicha As RegistroSalidaFicha)
        Using objREGESEntities As New REGESEntities()

            ' Loading the stored row by key gives the context a tracked entity to receive the new
            ' values. Single fails if the key matches no row or more than one row.
            objREGESEntities.RegistroSalidaFicha.Attach( _
                (From r In objREGESEntities.RegistroSalidaFicha
                 Where r.CLAVEUNICA = objRegistroSalidaFicha.CLAVEUNICA).Single())

            ' Only the scalar properties that differ from the loaded row become part of the UPDATE
            ' issued by SaveChanges.
            objREGESEntities.RegistroSalidaFicha.ApplyCurrentValues(objRegistroSalidaFicha)
            objREGESEntities.SaveChanges()
        End Using
    End Sub

    Public Sub Delete(ByVal objRegistroSalidaFicha As RegistroSalidaFicha, ByVal cLAVEUNICA As Integer)
        Using objREGESEntities As New REGESEntities()
            ' The object passed in is replaced by the row found for cLAVEUNICA. Single throws on
            ' zero or duplicate matches, which stops the delete.
            objRegistroSalidaFicha = (From r In objREGESEntities.RegistroSalidaFicha
                           Where r.CLAVEUNICA = cLAVEUNICA).Single()
            objREGESEntities.RegistroSalidaFicha.Attach(objRegistroSalidaFicha)
            objREGESEntities.RegistroSalidaFicha.DeleteObject(objRegistroSalidaFicha)
            objREGESEntities.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing if no row matches the key.
    ''' </summary>
    Public Function GetSingle1(ByVal objRegistroSalidaFicha As RegistroSalidaFicha, ByVal cLAVEUNICA As Integer) As RegistroSalidaFicha
        Using objREGESEntities As New REGESEntities()
            Return (From r In objREGESEntities.RegistroSalidaFicha
                    Where r.CLAVEUNICA = cLAVEUNICA).FirstOrDefault()
        End Using
    End Function

    Public Function GetAll1(ByVal objRegistroSalidaFicha As RegistroSalidaFicha) As List(Of RegistroSalidaFicha)
        Using objREGESEntities As New REGESEntities()
            ' The list is filled while the context is still open, so it stays usable after the
            ' context is disposed.
            Return objREGESEntities.RegistroSalidaFicha.ToList()
        End Using
    End Function
End Module
