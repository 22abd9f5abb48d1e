Imports System
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses


Public Class REGESEntities
    Inherits System.Data.Objects.ObjectContext
    
    Private _RegistroSalidaFicha As ObjectSet(Of RegistroSalidaFicha)
    
    Public Sub New()
        MyBase.New("name=REGESEntities", "REGESEntities")
        Me.ContextOptions.LazyLoadingEnabled = true
    End Sub
    
    Public Sub New(connectionString As String)
        MyBase.New(connectionString, "REGESEntities")
        Me.ContextOptions.LazyLoadingEnabled = true
    End Sub
    
    Public Sub New(connection As System.Data.EntityClient.EntityConnection)
        MyBase.New(connection, "REGESEntities")
        Me.ContextOptions.LazyLoadingEnabled = true
    End Sub
    
    Public ReadOnly Property RegistroSalidaFicha() As ObjectSet(Of RegistroSalidaFicha)
        Get
            If (Me._RegistroSalidaFicha Is Nothing) Then
                Me._RegistroSalidaFicha = MyBase.CreateObjectSet(Of RegistroSalidaFicha)("RegistroSalidaFicha")
            End If
            Return Me._RegistroSalidaFicha
        End Get
    End Property
    
    Public Sub AddToRegistroSalidaFicha(ByVal registroSalidaFicha As RegistroSalidaFicha)
        MyBase.AddObject("RegistroSalidaFicha", registroSalidaFicha)
    End Sub
    
End Class


'''<summary>
'''There are no comments for RegistroSalidaFicha in the schema.
'''</summary>
<EdmEntityTypeAttribute(NamespaceName:="REGESModel", Name:="RegistroSalidaFicha"),  _
 Serializable(),  _
 DataContractAttribute(IsReference:=true)>  _
Public Class RegistroSalidaFicha
    Inherits EntityObject
    
    Private _CLAVEUNICA As Integer
    Private _NumeroRegistro As String
    Private _FechaCaptura As String
    Private _OficinaSal As Nullable(Of Integer)
    Private _DepSalida As Nullable(Of Integer)
    Private _TipoDocumento As Nullable(Of Integer)
    Private _USUARIO As String
    Private _Destino As String
    Private _EstadoElv As Nullable(Of Integer)
    Private _Seguridad As Nullable(Of Integer)
    Private _TipoOrigen As Nullable(Of Integer)
    Private _TipoFichero As Nullable(Of Integer)
    Private _TipoRemitente As Nullable(Of Integer)
    Private _Ncoleg As Nullable(Of Integer)
    Private _DNI As String
    Private _ApeNom As String
    Private _EXPNIE As String
    Private _FICHERO As String
    Private _PROGRAMASALIDA As String
    Private _RESUMEN As String
    Private _ANIO As Nullable(Of Integer)
    Private _NombreOrgano As String
    Private _USER_REG As String
    
    '''<summary>
    '''Create a new RegistroSalidaFicha object.
    '''</summary>
    '''<param name="cLAVEUNICA">Initial value of the CLAVEUNICA property.</param>
    Public Shared Function CreateRegistroSalidaFicha(cLAVEUNICA As Integer) As RegistroSalidaFicha
        Dim registroSalidaFicha As New RegistroSalidaFicha()
        registroSalidaFicha.CLAVEUNICA = cLAVEUNICA
        Return registroSalidaFicha
    End Function
    
    '''<summary>
    '''There are no comments for Property CLAVEUNICA in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=true, IsNullable:=false),  _
     DataMemberAttribute()>  _
    Public Property CLAVEUNICA() As Integer
        Get
            Return Me._CLAVEUNICA
        End Get
        Set
            If (Me._CLAVEUNICA <> value) Then
                Me.ReportPropertyChanging("CLAVEUNICA")
                Me._CLAVEUNICA = StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("CLAVEUNICA")
            End If
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property NumeroRegistro in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property NumeroRegistro() As String
        Get
            Return Me._NumeroRegistro
        End Get
        Set
            Me.ReportPropertyChanging("NumeroRegistro")
            Me._NumeroRegistro = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("NumeroRegistro")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property FechaCaptura in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property FechaCaptura() As String
        Get
            Return Me._FechaCaptura
        End Get
        Set
            Me.ReportPropertyChanging("FechaCaptura")
            Me._FechaCaptura = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("FechaCaptura")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property OficinaSal in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property OficinaSal() As Nullable(Of Integer)
        Get
            Return Me._OficinaSal
        End Get
        Set
            Me.ReportPropertyChanging("OficinaSal")
            Me._OficinaSal = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("OficinaSal")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property DepSalida in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property DepSalida() As Nullable(Of Integer)
        Get
            Return Me._DepSalida
        End Get
        Set
            Me.ReportPropertyChanging("DepSalida")
            Me._DepSalida = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("DepSalida")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property TipoDocumento in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property TipoDocumento() As Nullable(Of Integer)
        Get
            Return Me._TipoDocumento
        End Get
        Set
            Me.ReportPropertyChanging("TipoDocumento")
            Me._TipoDocumento = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("TipoDocumento")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property USUARIO in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property USUARIO() As String
        Get
            Return Me._USUARIO
        End Get
        Set
            Me.ReportPropertyChanging("USUARIO")
            Me._USUARIO = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("USUARIO")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property Destino in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Destino() As String
        Get
            Return Me._Destino
        End Get
        Set
            Me.ReportPropertyChanging("Destino")
            Me._Destino = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Destino")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property EstadoElv in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property EstadoElv() As Nullable(Of Integer)
        Get
            Return Me._EstadoElv
        End Get
        Set
            Me.ReportPropertyChanging("EstadoElv")
            Me._EstadoElv = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("EstadoElv")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property Seguridad in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Seguridad() As Nullable(Of Integer)
        Get
            Return Me._Seguridad
        End Get
        Set
            Me.ReportPropertyChanging("Seguridad")
            Me._Seguridad = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Seguridad")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property TipoOrigen in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property TipoOrigen() As Nullable(Of Integer)
        Get
            Return Me._TipoOrigen
        End Get
        Set
            Me.ReportPropertyChanging("TipoOrigen")
            Me._TipoOrigen = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("TipoOrigen")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property TipoFichero in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property TipoFichero() As Nullable(Of Integer)
        Get
            Return Me._TipoFichero
        End Get
        Set
            Me.ReportPropertyChanging("TipoFichero")
            Me._TipoFichero = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("TipoFichero")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property TipoRemitente in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property TipoRemitente() As Nullable(Of Integer)
        Get
            Return Me._TipoRemitente
        End Get
        Set
            Me.ReportPropertyChanging("TipoRemitente")
            Me._TipoRemitente = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("TipoRemitente")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property Ncoleg in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Ncoleg() As Nullable(Of Integer)
        Get
            Return Me._Ncoleg
        End Get
        Set
            Me.ReportPropertyChanging("Ncoleg")
            Me._Ncoleg = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Ncoleg")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property DNI in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property DNI() As String
        Get
            Return Me._DNI
        End Get
        Set
            Me.ReportPropertyChanging("DNI")
            Me._DNI = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("DNI")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property ApeNom in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property ApeNom() As String
        Get
            Return Me._ApeNom
        End Get
        Set
            Me.ReportPropertyChanging("ApeNom")
            Me._ApeNom = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("ApeNom")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property EXPNIE in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property EXPNIE() As String
        Get
            Return Me._EXPNIE
        End Get
        Set
            Me.ReportPropertyChanging("EXPNIE")
            Me._EXPNIE = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("EXPNIE")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property FICHERO in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property FICHERO() As String
        Get
            Return Me._FICHERO
        End Get
        Set
            Me.ReportPropertyChanging("FICHERO")
            Me._FICHERO = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("FICHERO")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property PROGRAMASALIDA in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property PROGRAMASALIDA() As String
        Get
            Return Me._PROGRAMASALIDA
        End Get
        Set
            Me.ReportPropertyChanging("PROGRAMASALIDA")
            Me._PROGRAMASALIDA = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("PROGRAMASALIDA")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property RESUMEN in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property RESUMEN() As String
        Get
            Return Me._RESUMEN
        End Get
        Set
            Me.ReportPropertyChanging("RESUMEN")
            Me._RESUMEN = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("RESUMEN")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property ANIO in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property ANIO() As Nullable(Of Integer)
        Get
            Return Me._ANIO
        End Get
        Set
            Me.ReportPropertyChanging("ANIO")
            Me._ANIO = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("ANIO")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property NombreOrgano in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property NombreOrgano() As String
        Get
            Return Me._NombreOrgano
        End Get
        Set
            Me.ReportPropertyChanging("NombreOrgano")
            Me._NombreOrgano = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("NombreOrgano")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property USER_REG in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property USER_REG() As String
        Get
            Return Me._USER_REG
        End Get
        Set
            Me.ReportPropertyChanging("USER_REG")
            Me._USER_REG = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("USER_REG")
        End Set
    End Property
    
End Class
