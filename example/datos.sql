-- The example's rows in the SQL Server stand-in's database FACTURACION: boleta 39 number 1001 of
-- company E11, with its two lines.
insert into facturacion.documento (empresa, tipodocto, correlativo, fechavto, remolque, codpago, telefono, impresora)
values ('E11', '39', 1001, '2026-04-30', 'RM-2024', 'CREDITO 30 DIAS', '+56 2 2345 6789', 'CAJA-1');
insert into facturacion.documentod (empresa, tipodocto, correlativo, linea, precio, subtotal, analisis1)
values ('E11', '39', 1001, 1, 1190.6, 2381.2, 'L-0457'), ('E11', '39', 1001, 2, 5000.4, 5000.4, 'L-0458');
