Imports System
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses


Public Class REGESEntities1
    Inherits System.Data.Objects.ObjectContext
    
    Private _RegistroEntradaFicha As ObjectSet(Of RegistroEntradaFicha)
    
    Public Sub New()
        MyBase.New("name=REGESEntities1", "REGESEntities1")
        Me.ContextOptions.LazyLoadingEnabled = true
    End Sub
    
    Public Sub New(connectionString As String)
        MyBase.New(connectionString, "REGESEntities1")
        Me.ContextOptions.LazyLoadingEnabled = true
    End Sub
    
    Public Sub New(connection As System.Data.EntityClient.EntityConnection)
        MyBase.New(connection, "REGESEntities1")
        Me.ContextOptions.LazyLoadingEnabled = true
    End Sub
    
    Public ReadOnly Property RegistroEntradaFicha() As ObjectSet(Of RegistroEntradaFicha)
        Get
            If (Me._RegistroEntradaFicha Is Nothing) Then
                Me._RegistroEntradaFicha = MyBase.CreateObjectSet(Of RegistroEntradaFicha)("RegistroEntradaFicha")
            End If
            Return Me._RegistroEntradaFicha
        End Get
    End Property
    
    Public Sub AddToRegistroEntradaFicha(ByVal registroEntradaFicha As RegistroEntradaFicha)
        MyBase.AddObject("RegistroEntradaFicha", registroEntradaFicha)
    End Sub
    
End Class


'''<summary>
'''There are no comments for RegistroEntradaFicha in the schema.
'''</summary>
<EdmEntityTypeAttribute(NamespaceName:="REGESModel", Name:="RegistroEntradaFicha"),  _
 Serializable(),  _
 DataContractAttribute(IsReference:=true)>  _
Public Class RegistroEntradaFicha
    Inherits EntityObject
    
    Private _CLAVEUNICA As Integer
    Private _NumeroRegistro As String
    Private _FechaCaptura As String
    Private _OficinaEnt As Nullable(Of Integer)
    Private _DepEnt As Nullable(Of Integer)
    Private _TipoDocumento As Nullable(Of Integer)
    Private _Origen As Nullable(Of Integer)
    Private _EstadoElv As String
    Private _Seguridad As Nullable(Of Integer)
    Private _TipoOrigen As Nullable(Of Integer)
    Private _TipoFichero As Nullable(Of Integer)
    Private _TipoRemitente As Nullable(Of Integer)
    Private _Destino As String
    Private _Ncoleg As Nullable(Of Integer)
    Private _DNI As String
    Private _NEXPNIE As String
    Private _ApeNom As String
    Private _OrganoEnt As String
    Private _NombreOrgano As String
    Private _Fecha As Nullable(Of Date)
    Private _Fichero As String
    Private _Resumen As String
    Private _Anio As Nullable(Of Integer)
    Private _ProgEntrada As String
    Private _USER_REG As String
    
    '''<summary>
    '''Create a new RegistroEntradaFicha object.
    '''</summary>
    '''<param name="cLAVEUNICA">Initial value of the CLAVEUNICA property.</param>
    Public Shared Function CreateRegistroEntradaFicha(cLAVEUNICA As Integer) As RegistroEntradaFicha
        Dim registroEntradaFicha As New RegistroEntradaFicha()
        registroEntradaFicha.CLAVEUNICA = cLAVEUNICA
        Return registroEntradaFicha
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
    '''There are no comments for Property OficinaEnt in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property OficinaEnt() As Nullable(Of Integer)
        Get
            Return Me._OficinaEnt
        End Get
        Set
            Me.ReportPropertyChanging("OficinaEnt")
            Me._OficinaEnt = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("OficinaEnt")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property DepEnt in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property DepEnt() As Nullable(Of Integer)
        Get
            Return Me._DepEnt
        End Get
        Set
            Me.ReportPropertyChanging("DepEnt")
            Me._DepEnt = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("DepEnt")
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
    '''There are no comments for Property Origen in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Origen() As Nullable(Of Integer)
        Get
            Return Me._Origen
        End Get
        Set
            Me.ReportPropertyChanging("Origen")
            Me._Origen = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Origen")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property EstadoElv in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property EstadoElv() As String
        Get
            Return Me._EstadoElv
        End Get
        Set
            Me.ReportPropertyChanging("EstadoElv")
            Me._EstadoElv = StructuralObject.SetValidValue(value, true)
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
    '''There are no comments for Property NEXPNIE in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property NEXPNIE() As String
        Get
            Return Me._NEXPNIE
        End Get
        Set
            Me.ReportPropertyChanging("NEXPNIE")
            Me._NEXPNIE = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("NEXPNIE")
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
    '''There are no comments for Property OrganoEnt in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property OrganoEnt() As String
        Get
            Return Me._OrganoEnt
        End Get
        Set
            Me.ReportPropertyChanging("OrganoEnt")
            Me._OrganoEnt = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("OrganoEnt")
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
    '''There are no comments for Property Fecha in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Fecha() As Nullable(Of Date)
        Get
            Return Me._Fecha
        End Get
        Set
            Me.ReportPropertyChanging("Fecha")
            Me._Fecha = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Fecha")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property Fichero in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Fichero() As String
        Get
            Return Me._Fichero
        End Get
        Set
            Me.ReportPropertyChanging("Fichero")
            Me._Fichero = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Fichero")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property Resumen in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Resumen() As String
        Get
            Return Me._Resumen
        End Get
        Set
            Me.ReportPropertyChanging("Resumen")
            Me._Resumen = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("Resumen")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property Anio in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property Anio() As Nullable(Of Integer)
        Get
            Return Me._Anio
        End Get
        Set
            Me.ReportPropertyChanging("Anio")
            Me._Anio = StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Anio")
        End Set
    End Property
    
    '''<summary>
    '''There are no comments for Property ProgEntrada in the schema.
    '''</summary>
    <EdmScalarPropertyAttribute(EntityKeyProperty:=false, IsNullable:=true),  _
     DataMemberAttribute()>  _
    Public Property ProgEntrada() As String
        Get
            Return Me._ProgEntrada
        End Get
        Set
            Me.ReportPropertyChanging("ProgEntrada")
            Me._ProgEntrada = StructuralObject.SetValidValue(value, true)
            Me.ReportPropertyChanged("ProgEntrada")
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
