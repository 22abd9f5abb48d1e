-- Databases, tables and procedures that the back end reads and writes (SQL Server T-SQL).
CREATE DATABASE REGES
GO
CREATE DATABASE CAbogados
GO
CREATE DATABASE cabogados3
GO
CREATE DATABASE Vunica
GO
CREATE DATABASE EXPJGDELEG
GO
CREATE DATABASE SENDFABOGADO
GO
USE REGES
GO
CREATE TABLE General (CarpetaRaiz varchar(255), RutaCertificado varchar(255), ClaveCertificado varchar(255), salt varchar(255), borrado bit)
CREATE TABLE Parametros (clave varchar(50) NOT NULL PRIMARY KEY, parametro varchar(255), valor varchar(255), tipovalor varchar(15), bloqueado bit NOT NULL DEFAULT 0)
CREATE TABLE usuarios (usuario varchar(50) NOT NULL PRIMARY KEY, nombre varchar(100), dni varchar(20), seguridad int, codigoOficina int, codigoDepartamento int)
CREATE TABLE Oficina (codigo int NOT NULL PRIMARY KEY, descripcion varchar(100))
CREATE TABLE departamentos (codigo int NOT NULL PRIMARY KEY, descripcion varchar(100), GrupoDatos varchar(50))
CREATE TABLE registrosentrada (Codigo int IDENTITY(1,1) NOT NULL PRIMARY KEY, codigoDepartamento int, fecha datetime, numeroExpediente varchar(50),
    numeroRegistro bigint, procedencia varchar(50), remite varchar(255), fechaDocumento datetime, resumenDocumento varchar(max), control varchar(50), borrado bit)
CREATE TABLE registrossalida (Codigo int IDENTITY(1,1) NOT NULL PRIMARY KEY, fecha datetime, numeroExpediente varchar(50), numeroRegistro bigint,
    destino varchar(255), destinatario varchar(255), clasedocumento varchar(20), resumen varchar(max), archivado varchar(20), control varchar(50), borrado bit)
CREATE TABLE RegistroEntradaFicha (CLAVEUNICA int IDENTITY(1,1) NOT NULL PRIMARY KEY, NumeroRegistro varchar(50), FechaCaptura varchar(50),
    OficinaEnt int, DepEnt int, TipoDocumento int, Origen int, EstadoElv varchar(20), Seguridad int, TipoOrigen int, TipoFichero int,
    TipoRemitente int, Destino varchar(50), Ncoleg int, DNI varchar(20), NEXPNIE varchar(20), ApeNom varchar(100), OrganoEnt varchar(50),
    NombreOrgano varchar(100), Fecha datetime, Fichero varchar(500), Resumen varchar(max), Anio int, ProgEntrada varchar(50), USER_REG varchar(50))
CREATE TABLE RegistroSalidaFicha (CLAVEUNICA int IDENTITY(1,1) NOT NULL PRIMARY KEY, NumeroRegistro varchar(50), FechaCaptura varchar(50),
    OficinaSal int, DepSalida int, TipoDocumento int, USUARIO varchar(50), Destino varchar(50), EstadoElv int, Seguridad int, TipoOrigen int,
    TipoFichero int, TipoRemitente int, Ncoleg int, DNI varchar(20), ApeNom varchar(100), EXPNIE varchar(20), FICHERO varchar(500),
    PROGRAMASALIDA varchar(50), RESUMEN varchar(max), ANIO int, NombreOrgano varchar(100), USER_REG varchar(50))
GO
CREATE PROCEDURE BusquedaParametros @clave varchar(50)
AS
BEGIN
    SELECT valor FROM Parametros WHERE clave = @clave
END
GO
CREATE PROCEDURE RegistraParametro @clave varchar(50), @parametro varchar(255), @valor varchar(255), @tipovalor varchar(15), @bloqueado bit
AS
BEGIN
    INSERT INTO Parametros (clave, parametro, valor, tipovalor, bloqueado) VALUES (@clave, @parametro, @valor, @tipovalor, @bloqueado)
END
GO
USE CAbogados
GO
CREATE TABLE fabogado (codigo int NOT NULL PRIMARY KEY, nombre varchar(150), cif varchar(20), nombre1 varchar(50), ape1 varchar(50), ape2 varchar(50),
    EJERCIENTE varchar(2), MOTIVOBAJA varchar(100), email varchar(100))
CREATE TABLE FMPPOB (POB_COD varchar(10) NOT NULL PRIMARY KEY, POB_DES varchar(100))
CREATE TABLE FASISFESTIVOS (partido varchar(10), fecha datetime)
CREATE TABLE FPARTIDO (codigo varchar(10) NOT NULL PRIMARY KEY, numeroguar int, numeroguardom int)
CREATE TABLE DELEGACIONESDNI (id int IDENTITY(1,1) NOT NULL PRIMARY KEY, dni varchar(20), nombre varchar(100), DELEGACION varchar(10))
CREATE TABLE Frecibosn (colegiado varchar(10), trimestre varchar(2), anio varchar(4), fichero varchar(255))
CREATE TABLE Fturnodocu (situacion varchar(10), documentobeneficiario varchar(255))
CREATE TABLE FTURNOSITUACION (CODIGO varchar(10) NOT NULL PRIMARY KEY, nombre varchar(100))
CREATE TABLE FLISTAPEN (REGISTRO varchar(20))
CREATE TABLE FSENDFILEREGISTRO (TABLENAME varchar(50), TABLECLAVEUNICA int, FECHAHORA datetime, USERNAME varchar(50), COMPUTERNAME varchar(50),
    ARCHIVOWORD varchar(255), ARCHIVO varchar(500), PAGINA int, ENTRADASALIDA varchar(1))
CREATE TABLE FABOGADOSDOCUMENTOS (ABOGADO int, ENTRADASALIDA varchar(1), ARCHIVO varchar(500), RESUMEN varchar(max), FECHAHORA datetime)
GO
USE cabogados3
GO
CREATE TABLE FASIGNA (CLAVEUNICA int NOT NULL PRIMARY KEY, numero int, REGISTRO varchar(20), SITUACION varchar(10), FECHASITUACION datetime,
    FECHA datetime, defendidonif varchar(20), NUMEROPROC varchar(50))
GO
USE Vunica
GO
CREATE TABLE DOCUMENTOS (COLEGIADO varchar(10), TABLACLAVEUNICA int, TABLANOMBRE varchar(50), PDF varchar(500), FECHA datetime)
CREATE TABLE DOCUMENTOSPublico (DNI varchar(20), TABLACLAVEUNICA int, TABLANOMBRE varchar(50), PDF varchar(500), Tipo varchar(50), FECHA datetime)
GO
USE EXPJGDELEG
GO
CREATE TABLE delegacionesdni (dni varchar(20) NOT NULL PRIMARY KEY, delegacion varchar(10))
CREATE TABLE peticionesdeleg (id int IDENTITY(1,1) NOT NULL PRIMARY KEY, idexp varchar(20), idpeticioninfoAAPP varchar(50), tiposolic varchar(20),
    defendidonif varchar(20), DEFENDIDODOMI varchar(255))
CREATE TABLE Tpetic (delegacion varchar(10) NOT NULL PRIMARY KEY, ordenexp int, ordenlistado int)
GO
