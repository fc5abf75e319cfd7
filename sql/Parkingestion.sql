-- Schema of the SQL Server database Parkingestion: the tables and views the program reads and writes.
-- Load it into the SQL Server stand-in with: SqlServer --load Parkingestion sql/Parkingestion.sql
CREATE TABLE razonsocial (
    idrazonsocial int NOT NULL PRIMARY KEY,
    nombre nvarchar(200) NULL,
    cif nvarchar(20) NULL,
    direccion nvarchar(200) NULL,
    cp nvarchar(10) NULL,
    ciudad nvarchar(100) NULL,
    provincia nvarchar(100) NULL
);
GO
CREATE TABLE parking (
    idparking int NOT NULL PRIMARY KEY,
    nombre nvarchar(200) NOT NULL,
    direccion nvarchar(200) NULL,
    codigopostal nvarchar(10) NULL,
    ciudad nvarchar(100) NULL,
    provincia nvarchar(100) NULL,
    idrazonsocial int NULL,
    horario1 nvarchar(100) NULL,
    horario2 nvarchar(100) NULL,
    equipos nvarchar(50) NULL,
    connectionstring2 nvarchar(500) NULL,
    ip nvarchar(50) NULL,
    imasdtres_id int NULL
);
GO
CREATE TABLE reservas (
    idreserva int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    empresa nvarchar(50) NULL,
    parking int NOT NULL,
    localizador nvarchar(100) NOT NULL,
    entrada datetime NULL,
    salida datetime NULL,
    evento int NOT NULL DEFAULT 0,
    facturado int NOT NULL DEFAULT 0,
    cobrado int NOT NULL DEFAULT 0,
    fecha_correo datetime NULL,
    envio_cancelacion int NOT NULL DEFAULT 0,
    lavado int NOT NULL DEFAULT 0,
    importe_manual decimal(10,2) NULL,
    descuento decimal(10,2) NULL,
    cliente_nombre nvarchar(100) NULL,
    cliente_apellidos nvarchar(200) NULL,
    cliente_telefono nvarchar(50) NULL,
    cliente_email nvarchar(200) NULL,
    matricula nvarchar(20) NULL,
    observaciones nvarchar(max) NULL,
    anulada int NOT NULL DEFAULT 0
);
GO
CREATE TABLE ocupacion_maxima (
    idocupacion int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    parking int NOT NULL,
    ocupacion int NULL,
    lunes int NOT NULL,
    martes int NOT NULL,
    miercoles int NOT NULL,
    jueves int NOT NULL,
    viernes int NOT NULL,
    sabado int NOT NULL,
    domingo int NOT NULL,
    fecha_inicio datetime NOT NULL,
    fecha_fin datetime NOT NULL
);
GO
CREATE TABLE cierres_disponibilidad (
    idcierre int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    parking int NOT NULL,
    fecha datetime NOT NULL,
    ocupacion_para_cierre int NULL,
    forzoso int NOT NULL DEFAULT 0,
    fecha_creacion datetime NULL
);
GO
CREATE TABLE apps_reservas (
    idapp int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    nombre nvarchar(50) NOT NULL,
    correo nvarchar(200) NULL
);
GO
CREATE TABLE clientes (
    idcliente int NOT NULL PRIMARY KEY,
    factura_nombre nvarchar(200) NULL,
    factura_nif nvarchar(20) NULL,
    factura_direccion nvarchar(200) NULL,
    factura_codigo_postal nvarchar(10) NULL,
    factura_ciudad nvarchar(100) NULL,
    factura_provincia nvarchar(100) NULL
);
GO
CREATE TABLE facturas (
    idfactura int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    anio int NOT NULL,
    parking int NOT NULL,
    numero_factura int NOT NULL,
    idcliente int NULL,
    idoperacion int NULL,
    fecha datetime NULL,
    forma_pago nvarchar(50) NULL,
    cuenta nvarchar(50) NULL
);
GO
CREATE TABLE mensualidades (
    idmensualidad int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    idcontrato int NULL,
    idcliente int NULL,
    mensualidad date NOT NULL,
    importe decimal(10,2) NULL,
    pagado int NOT NULL DEFAULT 0
);
GO
-- Invoice number as printed: parking/year/number.
CREATE VIEW vista_facturas AS
SELECT idfactura, idoperacion, parking, anio, numero_factura,
       CONCAT(parking, '/', anio, '/', numero_factura) AS factura
FROM facturas;
GO
-- Receipt lines: an invoice's reservation (stay and amount) or monthly fee, and the invoiced customer.
CREATE VIEW vista_imprimir_recibo AS
SELECT f.idoperacion AS idoperaciones,
       c.factura_nombre AS nombre, c.factura_nif AS cif, c.factura_direccion AS direccion,
       c.factura_codigo_postal AS cp, c.factura_ciudad AS ciudad, c.factura_provincia AS provincia,
       CASE WHEN r.idreserva IS NOT NULL THEN CONCAT('RESERVA ', r.localizador) ELSE 'MENSUALIDAD' END AS concepto,
       COALESCE(r.importe_manual - COALESCE(r.descuento, 0), m.importe, 0) AS importe,
       r.entrada AS dia_entrada, r.salida AS dia_salida,
       DATEDIFF(minute, r.entrada, r.salida) / 1440 AS Days,
       DATEDIFF(minute, r.entrada, r.salida) / 60 % 24 AS Hours,
       DATEDIFF(minute, r.entrada, r.salida) % 60 AS Minutes,
       m.mensualidad AS Mensualidad,
       r.observaciones
FROM facturas f
LEFT JOIN reservas r ON f.idoperacion = r.idreserva
LEFT JOIN mensualidades m ON r.idreserva IS NULL AND f.idoperacion = m.idmensualidad
LEFT JOIN clientes c ON f.idcliente = c.idcliente;
GO
