-- Esquema de la base de seguridad del ERP (stand-in): sólo las tablas y columnas que usan WsAppMobile
-- (Publico.vb) y variablesPRO.Variables (Get_Restriccion). Se corre en la base ya creada y en uso
-- (su nombre es el de ERP_BaseSeguridad en el Web.config del sitio). Lotes separados por GO.

-- Empresas: Descripcion es el nombre de la base de datos de la empresa
CREATE TABLE Empresas (
    Clave nvarchar(10) NOT NULL PRIMARY KEY,
    Descripcion nvarchar(100) NOT NULL
)
GO
-- Operadores: Clave es la contraseña cifrada (variablesPRO.Variables.Encrypt); Sucursal admite varias separadas por coma
CREATE TABLE Operadores (
    Operador nvarchar(20) NOT NULL PRIMARY KEY,
    Nombre nvarchar(100) NULL,
    Zona nvarchar(10) NULL,
    Sucursal nvarchar(100) NULL,
    Almacen nvarchar(10) NULL,
    EasyAccess nvarchar(2) NULL,
    Idioma nvarchar(10) NULL,
    Clave nvarchar(50) NOT NULL,
    Perfil nvarchar(10) NULL
)
GO
CREATE TABLE Perfiles (
    Clave nvarchar(10) NOT NULL PRIMARY KEY,
    Nivel int NOT NULL
)
GO
-- Permisos: transacciones (Menu) de un perfil en una empresa; '0000' es el acceso a la empresa; Estado 'AC' activo
CREATE TABLE Permisos (
    Perfil nvarchar(10) NOT NULL,
    Empresa nvarchar(10) NOT NULL,
    Menu nvarchar(10) NOT NULL,
    Estado nvarchar(2) NOT NULL,
    PRIMARY KEY (Perfil, Empresa, Menu)
)
GO
-- Restricciones concedidas a un perfil en una transacción de una empresa (p. ej. CHPXA: autorizar documentos)
CREATE TABLE Restricciones (
    Perfil nvarchar(10) NOT NULL,
    Empresa nvarchar(10) NOT NULL,
    Menu nvarchar(10) NOT NULL,
    Restriccion nvarchar(10) NOT NULL,
    PRIMARY KEY (Perfil, Empresa, Menu, Restriccion)
)
GO
-- Variables del ERP que lee variablesPRO.Variables.GetValor (p. ej. GEN_DATABASE_APP_WEBSERVICE, CRM_INCLUIR_RETRASADAS)
CREATE TABLE Variables (
    Variable nvarchar(50) NOT NULL PRIMARY KEY,
    Valor nvarchar(250) NULL
)
GO
