-- Esquema de la base de datos de una empresa del ERP (stand-in), parte de WebServiceSelreRio: las tablas y
-- columnas que nombran WebServiceSelreRio (Documento.asmx.vb, Documentos.vb) y sus stand-ins en
-- ComponentesPRO (funcionesPRO, CatalogosPro, ventasPRO, comprasPRO, pedidosPRO, callcenterPedidoPro,
-- traspasoPRO, movPRO, hoteleriaPRO, formapagoPRO). Se corre después de empresa.sql en la base de la empresa.
-- Lotes separados por GO. Estados (Es_Cve_Estado): AC activo, CA cancelado, CE cerrado, BA baja, PXA por autorizar.

-- Columnas que esta parte usa en tablas de empresa.sql (CatalogosPro.AddProducto, hoteleriaPRO, comprasPRO)
ALTER TABLE Producto ADD Pr_Clave_Corta nvarchar(20) NULL
ALTER TABLE Producto ADD Pr_Descripcion_Corta nvarchar(50) NULL
ALTER TABLE Producto ADD Pr_Numero_Parte nvarchar(50) NULL
ALTER TABLE Producto ADD Pr_Unidad_Venta nvarchar(10) NULL
ALTER TABLE Producto ADD Pr_Unidad_Compra nvarchar(10) NULL
ALTER TABLE Producto ADD Pr_Unidad_Transferencia nvarchar(10) NULL
ALTER TABLE Producto ADD Pr_Unidad_Control_2 nvarchar(10) NULL
ALTER TABLE Producto ADD Pr_Unidad_Costo nvarchar(10) NULL
ALTER TABLE Producto ADD Pr_Tipo_Costeo nvarchar(10) NULL
ALTER TABLE Producto ADD Cm_Cve_Comprador nvarchar(10) NULL
ALTER TABLE Producto ADD Pv_Cve_Proveedor nvarchar(10) NULL
ALTER TABLE Producto ADD Pr_Precio_1 float NULL
ALTER TABLE Producto ADD Pr_Precio_2 float NULL
ALTER TABLE Producto ADD Pr_Precio_3 float NULL
ALTER TABLE Producto ADD Pr_Precio_4 float NULL
ALTER TABLE Producto ADD Pr_Precio_5 float NULL
ALTER TABLE Producto ADD Pr_Moneda nvarchar(10) NULL
ALTER TABLE Producto ADD Es_Cve_Estado nvarchar(3) NULL
ALTER TABLE Producto ADD Oper_Alta nvarchar(20) NULL
ALTER TABLE Producto ADD Fecha_Alta datetime NULL
ALTER TABLE Producto ADD Oper_Ult_Modif nvarchar(20) NULL
ALTER TABLE Producto ADD Fecha_Ult_Modif datetime NULL
ALTER TABLE Orden_Compra ADD Pv_Cve_Proveedor nvarchar(10) NULL
ALTER TABLE Orden_Compra ADD Oc_Fecha datetime NULL
ALTER TABLE Orden_Compra ADD Oc_Total numeric(18, 2) NULL
ALTER TABLE Orden_Compra ADD Fecha_Alta datetime NULL
GO

CREATE TABLE Impuesto_Grupo_Impuesto (
    Gi_Cve_Grupo_Impuesto nvarchar(10) NOT NULL,
    Pr_Cve_Producto nvarchar(20) NOT NULL,
    Im_Cve_Impuesto nvarchar(10) NOT NULL,
    Orden_Aplicacion int NULL,
    Oper_Alta nvarchar(20) NULL, Fecha_Alta datetime NULL, Oper_Ult_Modif nvarchar(20) NULL, Fecha_Ult_Modif datetime NULL
)
GO
CREATE TABLE Cliente (
    Cl_Cve_Cliente nvarchar(20) NOT NULL PRIMARY KEY,
    Cl_Descripcion nvarchar(100) NULL,
    Cl_RFC nvarchar(20) NULL,
    Es_Cve_Estado nvarchar(3) NULL,
    Oper_Alta nvarchar(20) NULL, Fecha_Alta datetime NULL, Oper_Ult_Modif nvarchar(20) NULL, Fecha_Ult_Modif datetime NULL
)
GO
-- Vendedor: Vn_Password cifrada como las claves de Operadores; Vn_Operador el operador con que trabaja
CREATE TABLE Vendedor (
    Vn_Cve_Vendedor nvarchar(10) NOT NULL PRIMARY KEY,
    Vn_Password nvarchar(50) NULL,
    Vn_Operador nvarchar(20) NULL
)
GO
-- Oportunidad: Op_Seguimiento 1 y 2 son oportunidades cerradas
CREATE TABLE Oportunidad (
    Op_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Op_Descripcion nvarchar(100) NULL,
    Op_Cliente nvarchar(20) NULL,
    Op_Vendedor nvarchar(10) NULL,
    Op_Seguimiento int NULL
)
GO
CREATE TABLE Seguimiento_CRM (
    Sg_Origen nvarchar(20) NOT NULL,
    Sg_Origen_Valor nvarchar(10) NOT NULL,
    Sg_Evento nvarchar(10) NULL,
    Sg_Comentario nvarchar(250) NULL,
    Sg_Fecha datetime NULL,
    Es_Cve_Estado nvarchar(3) NULL
)
GO
CREATE TABLE Tipo_Evento (Te_Cve_Tipo_Evento nvarchar(10) NOT NULL PRIMARY KEY, Te_Descripcion nvarchar(100) NULL)
GO
-- Factura_Serie: Fs_Folio es el siguiente folio de la serie; Fs_Tipo '03' y '04' son series digitales
CREATE TABLE Factura_Serie (
    Fs_Cve_Factura_Serie nvarchar(10) NOT NULL,
    Fs_Tipo nvarchar(2) NOT NULL,
    Fs_Folio int NOT NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL
)
GO
CREATE TABLE Factura_Encabezado (
    Fc_Folio nvarchar(20) NOT NULL PRIMARY KEY,
    Fs_Cve_Factura_Serie nvarchar(10) NULL,
    Cl_Cve_Cliente nvarchar(20) NULL,
    Fc_Fecha datetime NULL,
    Fc_Total numeric(18, 2) NULL,
    Fc_Impreso nvarchar(2) NULL,
    Fc_Impresora nvarchar(100) NULL,
    Fc_Comprobante nvarchar(max) NULL,
    Es_Cve_Estado nvarchar(3) NULL,
    Oper_Alta nvarchar(20) NULL, Fecha_Alta datetime NULL
)
GO
CREATE TABLE Factura_Detalle (
    Fc_Folio nvarchar(20) NOT NULL, Pr_Cve_Producto nvarchar(20) NOT NULL,
    Fd_Cantidad numeric(18, 4) NULL, Fd_Precio numeric(18, 4) NULL, Fd_Importe numeric(18, 2) NULL
)
GO
CREATE TABLE Venta (
    Vt_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Sc_Cve_Sucursal nvarchar(10) NULL,
    Cl_Cve_Cliente nvarchar(20) NULL,
    Vt_Fecha datetime NULL,
    Vt_Total numeric(18, 2) NULL,
    Es_Cve_Estado nvarchar(3) NULL,
    Oper_Alta nvarchar(20) NULL, Fecha_Alta datetime NULL
)
GO
CREATE TABLE Venta_Detalle (
    Vt_Folio nvarchar(10) NOT NULL, Pr_Cve_Producto nvarchar(20) NOT NULL,
    Vd_Cantidad numeric(18, 4) NULL, Vd_Precio numeric(18, 4) NULL, Vd_Importe numeric(18, 2) NULL
)
GO
CREATE TABLE Orden_Compra_Detalle (
    Oc_Folio nvarchar(10) NOT NULL, Pr_Cve_Producto nvarchar(20) NOT NULL,
    Od_Cantidad numeric(18, 4) NULL, Od_Costo numeric(18, 4) NULL, Od_Importe numeric(18, 2) NULL
)
GO
-- Pedido: Pd_Tabla y Pd_Documento son el servicio y el folio del documento de origen
CREATE TABLE Pedido (
    Pd_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Pd_Tabla nvarchar(50) NULL,
    Pd_Documento nvarchar(50) NULL,
    Cl_Cve_Cliente nvarchar(20) NULL,
    Pd_Fecha datetime NULL,
    Pd_Total numeric(18, 2) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL,
    Oper_Alta nvarchar(20) NULL, Fecha_Alta datetime NULL, Oper_Ult_Modif nvarchar(20) NULL, Fecha_Ult_Modif datetime NULL
)
GO
CREATE TABLE Pedido_Detalle (
    Pd_Folio nvarchar(10) NOT NULL, Pr_Cve_Producto nvarchar(20) NOT NULL,
    Pdd_Cantidad numeric(18, 4) NULL, Pdd_Precio numeric(18, 4) NULL, Pdd_Importe numeric(18, 2) NULL
)
GO
CREATE TABLE Call_Center_Pedido (
    Pd_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Pd_Tabla nvarchar(50) NULL,
    Pd_Documento nvarchar(50) NULL,
    Sc_Cve_Sucursal nvarchar(10) NULL,
    Cl_Cve_Cliente nvarchar(20) NULL,
    Fp_Cve_Forma_Pago nvarchar(10) NULL,
    Pd_Fecha datetime NULL,
    Pd_Total numeric(18, 2) NULL,
    Pd_Motivo_Cancelacion nvarchar(250) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL,
    Oper_Alta nvarchar(20) NULL, Fecha_Alta datetime NULL, Oper_Ult_Modif nvarchar(20) NULL, Fecha_Ult_Modif datetime NULL,
    Oper_Baja nvarchar(20) NULL, Fecha_Baja datetime NULL
)
GO
CREATE TABLE Call_Center_Pedido_Detalle (
    Pd_Folio nvarchar(10) NOT NULL, Pr_Cve_Producto nvarchar(20) NOT NULL,
    Pdd_Cantidad numeric(18, 4) NULL, Pdd_Precio numeric(18, 4) NULL, Pdd_Importe numeric(18, 2) NULL,
    Es_Cve_Estado nvarchar(3) NULL
)
GO
-- Call_Center_Pedido_Folio_Sucursal: el pedido, la comanda y el chofer con que la sucursal atiende el pedido
CREATE TABLE Call_Center_Pedido_Folio_Sucursal (
    Pd_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Pds_Folio_Pedido nvarchar(20) NULL,
    Pds_Folio_Comanda nvarchar(20) NULL,
    Pds_Chofer nvarchar(50) NULL
)
GO
CREATE TABLE Call_Center_Log (
    Ccl_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Sc_Cve_Sucursal nvarchar(10) NULL,
    Ccl_Accion nvarchar(100) NULL,
    Ccl_Tabla nvarchar(50) NULL,
    Ccl_Documento nvarchar(50) NULL,
    Ccl_Valor nvarchar(50) NULL,
    Oper_Alta nvarchar(20) NULL, Fecha_Alta datetime NULL
)
GO
CREATE TABLE Traspaso (
    Tr_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Sc_Cve_Sucursal_Origen nvarchar(10) NULL, Al_Cve_Almacen_Origen nvarchar(10) NULL,
    Sc_Cve_Sucursal_Destino nvarchar(10) NULL, Al_Cve_Almacen_Destino nvarchar(10) NULL,
    Tr_Fecha datetime NULL,
    Es_Cve_Estado nvarchar(3) NULL,
    Oper_Alta nvarchar(20) NULL, Fecha_Alta datetime NULL
)
GO
-- Traspaso_Detalle: Td_Serie vacía en los traspasos sin serie
CREATE TABLE Traspaso_Detalle (
    Tr_Folio nvarchar(10) NOT NULL, Pr_Cve_Producto nvarchar(20) NOT NULL,
    Td_Cantidad numeric(18, 4) NULL, Td_Serie nvarchar(50) NULL
)
GO
-- Movimiento: Mv_Tipo ENTRADA o SALIDA
CREATE TABLE Movimiento (
    Mv_Folio nvarchar(10) NOT NULL PRIMARY KEY,
    Mv_Tipo nvarchar(10) NOT NULL,
    Sc_Cve_Sucursal nvarchar(10) NULL, Al_Cve_Almacen nvarchar(10) NULL,
    Mv_Fecha datetime NULL,
    Es_Cve_Estado nvarchar(3) NULL,
    Oper_Alta nvarchar(20) NULL, Fecha_Alta datetime NULL
)
GO
CREATE TABLE Movimiento_Detalle (Mv_Folio nvarchar(10) NOT NULL, Pr_Cve_Producto nvarchar(20) NOT NULL, Md_Serie nvarchar(50) NULL)
GO
-- Producto_Serie: dónde está cada pieza con número de serie (BA: salió del inventario)
CREATE TABLE Producto_Serie (
    Pr_Cve_Producto nvarchar(20) NOT NULL,
    Ps_Serie nvarchar(50) NOT NULL,
    Sc_Cve_Sucursal nvarchar(10) NULL, Al_Cve_Almacen nvarchar(10) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL
)
GO
CREATE TABLE Area_Habitacion (Ah_Cve_Area_Habitacion nvarchar(10) NOT NULL PRIMARY KEY, Ah_Descripcion nvarchar(100) NULL, Es_Cve_Estado nvarchar(3) NOT NULL)
GO
CREATE TABLE Grupo_Habitacion (Ghb_Cve_Grupo_Habitacion nvarchar(10) NOT NULL PRIMARY KEY, Ghb_Descripcion nvarchar(100) NULL, Es_Cve_Estado nvarchar(3) NOT NULL)
GO
-- Tipo_Habitacion: su tarifa es la del producto (Pr_Precio_1 por noche, Pr_Precio_2 por persona extra y noche)
CREATE TABLE Tipo_Habitacion (
    Th_Cve_Tipo_Habitacion nvarchar(10) NOT NULL PRIMARY KEY,
    Th_Descripcion nvarchar(100) NULL,
    Th_Num_Personas int NULL,
    Th_Num_Personas_Maximo int NULL,
    Pr_Cve_Producto nvarchar(20) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL
)
GO
CREATE TABLE Habitacion (
    Hb_Cve_Habitacion nvarchar(10) NOT NULL PRIMARY KEY,
    Hb_Descripcion nvarchar(100) NULL,
    Th_Cve_Tipo_Habitacion nvarchar(10) NULL,
    Ah_Cve_Area_Habitacion nvarchar(10) NULL,
    Ghb_Cve_Grupo_Habitacion nvarchar(10) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL
)
GO
CREATE TABLE Descripcion_Ampliada (
    Da_Tabla nvarchar(50) NOT NULL, Da_Clave nvarchar(20) NOT NULL, Da_Idioma nvarchar(10) NOT NULL,
    Da_Descripcion nvarchar(max) NULL
)
-- Descripcion_Ampliada: textos largos de un registro por idioma (la lee DBO.GET_DESCRIPCION_AMPLIADA)
GO
-- Reservacion: una fila por habitación; ocupa las noches de Rv_Fecha_Inicio al día anterior a Rv_Fecha_Final
CREATE TABLE Reservacion (
    Rv_Folio nvarchar(10) NOT NULL,
    Hb_Cve_Habitacion nvarchar(10) NOT NULL,
    Cl_Cve_Cliente nvarchar(20) NULL,
    Rv_Fecha_Inicio datetime NOT NULL,
    Rv_Fecha_Final datetime NOT NULL,
    Rv_Adultos int NULL, Rv_Menores int NULL,
    Rv_Importe numeric(18, 2) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL,
    Oper_Alta nvarchar(20) NULL, Fecha_Alta datetime NULL
)
GO
CREATE TABLE Moneda (Mo_Cve_Moneda nvarchar(10) NOT NULL PRIMARY KEY, Mo_Tipo_Cambio numeric(18, 4) NOT NULL)
GO
CREATE TABLE Carga (
    Ca_Udid nvarchar(100) NOT NULL,
    Ca_Fecha datetime NULL,
    Ca_Precio_Por_Litro float NULL, Ca_Carga float NULL, Ca_Kilometraje float NULL, Ca_Rendimiento float NULL,
    Ca_Litros float NULL, Ca_Distancia_Recorrida float NULL, Ca_Dias_Transcurridos float NULL,
    Ca_Latitud float NULL, Ca_Longitud float NULL
)
GO
CREATE TABLE Monedero (
    Mn_Cve_Monedero nvarchar(20) NOT NULL PRIMARY KEY,
    Cl_Cve_Cliente nvarchar(20) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL
)
GO
CREATE TABLE Monedero_Movimiento (
    Mm_Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mn_Cve_Monedero nvarchar(20) NOT NULL,
    Mm_Tabla nvarchar(50) NULL,
    Mm_Documento nvarchar(50) NULL,
    Mm_Fecha datetime NULL,
    Mm_Referencia nvarchar(50) NULL,
    Mm_Importe numeric(18, 2) NOT NULL,
    Mm_Tipo int NOT NULL,
    Mm_Comentario nvarchar(250) NULL,
    Es_Cve_Estado nvarchar(3) NOT NULL,
    Oper_Alta nvarchar(20) NULL, Fecha_Alta datetime NULL
)
-- Monedero_Movimiento: Mm_Tipo 0 ingreso, 1 egreso
GO
