-- Esquema de la base de datos de una empresa del ERP (stand-in): sólo las tablas y columnas que nombran
-- WsAppMobile (Publico.vb, Autorizaciones.vb) y los stand-ins gastoregistroPRO y tesoreriaPRO.
-- Se corre en la base de la empresa ya creada y en uso. Lotes separados por GO.
-- Estados (Es_Cve_Estado): PXA por autorizar, AC activo/autorizado, CA cancelado, PA pagado, FI finalizado.

CREATE TABLE Login (
    Lg_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Lg_Equipo nvarchar(50) NULL,
    Lg_IP nvarchar(20) NULL,
    Lg_Usuario nvarchar(20) NULL,
    Lg_Fecha_Entrada datetime NULL,
    Lg_Fecha_Salida datetime NULL,
    Lg_Version nvarchar(20) NULL
)
GO
CREATE TABLE Folio (
    Fl_Tabla nvarchar(50) NOT NULL PRIMARY KEY,
    Fl_Folio numeric(18, 0) NOT NULL
)
GO
CREATE TABLE Categoria (Ct_Cve_Categoria nvarchar(10) NOT NULL PRIMARY KEY, Ct_Descripcion nvarchar(100) NULL)
GO
CREATE TABLE Departamento (Dp_Cve_Departamento nvarchar(10) NOT NULL PRIMARY KEY, Dp_Descripcion nvarchar(100) NULL)
GO
CREATE TABLE Marca (Mr_Cve_Marca nvarchar(10) NOT NULL PRIMARY KEY, Mr_Descripcion nvarchar(100) NULL)
GO
CREATE TABLE Linea (Ln_Cve_Linea nvarchar(10) NOT NULL PRIMARY KEY, Ln_Descripcion nvarchar(100) NULL)
GO
CREATE TABLE Familia (Fm_Cve_Familia nvarchar(10) NOT NULL PRIMARY KEY, Fm_Descripcion nvarchar(100) NULL)
GO
CREATE TABLE SubFamilia (Sf_Cve_SubFamilia nvarchar(10) NOT NULL PRIMARY KEY, Sf_Descripcion nvarchar(100) NULL)
GO
-- Producto: Pr_Tipo_Producto '99' no se lista en las búsquedas
CREATE TABLE Producto (
    Pr_Cve_Producto nvarchar(20) NOT NULL PRIMARY KEY,
    Pr_Descripcion nvarchar(100) NULL,
    Pr_Barras nvarchar(50) NULL,
    Pr_Tipo_Producto nvarchar(2) NULL,
    Ct_Cve_Categoria nvarchar(10) NULL,
    Dp_Cve_Departamento nvarchar(10) NULL,
    Mr_Cve_Marca nvarchar(10) NULL,
    Ln_Cve_Linea nvarchar(10) NULL,
    Fm_Cve_Familia nvarchar(10) NULL,
    Sf_Cve_SubFamilia nvarchar(10) NULL,
    Pr_Unidad_Control_1 nvarchar(10) NULL
)
GO
CREATE TABLE Sucursal (Sc_Cve_Sucursal nvarchar(10) NOT NULL PRIMARY KEY, Sc_Descripcion nvarchar(100) NULL)
GO
CREATE TABLE Almacen (
    Sc_Cve_Sucursal nvarchar(10) NOT NULL,
    Al_Cve_Almacen nvarchar(10) NOT NULL,
    Al_Descripcion nvarchar(100) NULL,
    PRIMARY KEY (Sc_Cve_Sucursal, Al_Cve_Almacen)
)
GO
CREATE TABLE Existencia (
    Sc_Cve_Sucursal nvarchar(10) NOT NULL,
    Al_Cve_Almacen nvarchar(10) NOT NULL,
    Pr_Cve_Producto nvarchar(20) NOT NULL,
    Ex_Cantidad_Control_1 numeric(18, 4) NULL,
    Ex_Unidad_Control_1 nvarchar(10) NULL,
    Ex_Cantidad_Control_2 numeric(18, 4) NULL,
    Ex_Unidad_Control_2 nvarchar(10) NULL,
    Ex_Costo_Promedio numeric(18, 4) NULL,
    Ex_Importe_Costo numeric(18, 4) NULL,
    Ex_Ultimo_Costo numeric(18, 4) NULL,
    PRIMARY KEY (Sc_Cve_Sucursal, Al_Cve_Almacen, Pr_Cve_Producto)
)
GO
CREATE TABLE Orden_Compra (
    Oc_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Oc_Comentario nvarchar(250) NULL,
    Oc_Fecha_Autorizacion datetime NULL,
    Oc_Autorizo nvarchar(20) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL,
    Oper_Alta nvarchar(20) NULL,
    Oper_Ult_Modif nvarchar(20) NULL,
    Fecha_Ult_Modif datetime NULL,
    Oper_Baja nvarchar(20) NULL,
    Fecha_Baja datetime NULL
)
GO
-- Gasto_Registro: Gr_Genera_Cxp 'SI' genera una cuenta por pagar al aplicarse (gastoregistroPRO)
CREATE TABLE Gasto_Registro (
    Gr_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Gr_Comentario nvarchar(250) NULL,
    Gr_Importe numeric(18, 2) NULL,
    Gr_Genera_Cxp nvarchar(2) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL,
    Oper_Alta nvarchar(20) NULL,
    Oper_Ult_Modif nvarchar(20) NULL,
    Fecha_Ult_Modif datetime NULL,
    Oper_Baja nvarchar(20) NULL,
    Fecha_Baja datetime NULL
)
GO
CREATE TABLE Cuenta_x_Pagar (
    Cxp_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Gr_Folio nvarchar(10) NULL,
    Cxp_Fecha datetime NULL,
    Cxp_Importe numeric(18, 2) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL
)
GO
-- Tipo_Cheque: Tc_Solicitar '02' cheque y '05' transferencia requieren autorización
CREATE TABLE Tipo_Cheque (
    Tc_Cve_Tipo_Cheque nvarchar(2) NOT NULL PRIMARY KEY,
    Tc_Solicitar nvarchar(2) NULL
)
GO
-- Cheque: Mb_Folio es su movimiento bancario (tesoreriaPRO)
CREATE TABLE Cheque (
    Ch_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Tc_Cve_Tipo_Cheque nvarchar(2) NOT NULL,
    Ch_Concepto nvarchar(250) NULL,
    Ch_Fecha datetime NULL,
    Ch_Importe numeric(18, 2) NULL,
    Ch_Transferencia nvarchar(2) NULL,
    Ch_Aplicar nvarchar(2) NULL,
    Ch_Firme nvarchar(2) NULL,
    Mb_Folio nvarchar(10) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL,
    Oper_Alta nvarchar(20) NULL,
    Oper_Ult_Modif nvarchar(20) NULL,
    Fecha_Ult_Modif datetime NULL,
    Oper_Baja nvarchar(20) NULL,
    Fecha_Baja datetime NULL
)
GO
-- Cheque_x_Aplicar: documentos que paga un cheque (un gasto por comprobar, en los cheques '02')
CREATE TABLE Cheque_x_Aplicar (
    Ch_Folio nvarchar(10) NOT NULL,
    Cxp_Folio nvarchar(10) NOT NULL,
    PRIMARY KEY (Ch_Folio, Cxp_Folio)
)
GO
CREATE TABLE Gasto_x_Comprobar (
    Gc_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Es_Cve_Estado nvarchar(3) NOT NULL
)
GO
CREATE TABLE Movimiento_Bancario (
    Mb_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Ch_Folio nvarchar(10) NOT NULL,
    Mb_Fecha datetime NULL,
    Mb_Importe numeric(18, 2) NULL,
    Mb_Firme nvarchar(2) NULL
)
GO
-- Solicitud_Cheque: solicitud que generó el cheque o la transferencia; se finaliza (FI) al autorizarlo
CREATE TABLE Solicitud_Cheque (
    Sl_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Ch_Folio nvarchar(10) NOT NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL
)
GO
