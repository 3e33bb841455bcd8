-- Schema of the SQL Server stand-in, each SQL Server database a PostgreSQL schema: the host
-- program's database FACTURACION and a SAP Business One database SBO_DEMO, with the columns that
-- LanreVan's SQL reads and writes, and SP_PE_Get_DatoAdj_FE.
drop schema if exists facturacion cascade;
drop schema if exists sbo_demo cascade;
create schema facturacion;
create schema sbo_demo;

-- T-SQL's + between texts.
drop operator if exists public.+ (text, text);
create operator public.+ (leftarg = text, rightarg = text, function = textcat);

create table facturacion.documento (empresa text, tipodocto text, correlativo integer, fechavto date,
  remolque text, codpago text, telefono text, impresora text,
  comentario1 text, comentario2 text, comentario3 text, comentario4 text);
create table facturacion.documentod (empresa text, tipodocto text, correlativo integer, linea integer,
  precio numeric, subtotal numeric, analisis1 text);
create table facturacion.gen_tabcod (empresa text, tipo text, codigo text, descripcion text,
  texto text, texto1 text, texto3 text, valor1 numeric);
create table facturacion.tipodocumento (empresa text, tipodocto text, sistema text, tipodoctodte text,
  largoserie integer, largonumero integer);
create table facturacion.aud_logfe (empresa text, usuario text, aplicacion text, campo text, texto text,
  fechamodif timestamp);
-- DOCUMENTO followed by the SAP database's name: the book's documents of that database.
create table facturacion.documentosbo_demo (empresa text, tipodocto text, correlativo integer,
  numero integer not null default 0, ctacte text, periodolibro text, vigencia text not null default 'V',
  u_flex_anuladocto text not null default 'N', docsubtype text, u_flex_calimp text);

create function facturacion.sp_pe_get_datoadj_fe(p_empresa text, p_tipo text, p_corr integer)
returns table (dpfechavto text, premolque text, codpago text, dfechavto text, telefono text, impresora text)
language sql as $$
  select to_char(d.fechavto, 'DD/MM/YYYY'), d.remolque, d.codpago, to_char(d.fechavto, 'YYYY-MM-DD'),
         d.telefono, d.impresora
  from facturacion.documento d
  where d.empresa = p_empresa and d.tipodocto = p_tipo and d.correlativo = p_corr
$$;

-- SAP Business One: headers, lines (1) and taxes (4) of invoices, credit notes, purchase invoices,
-- purchase credit notes and deliveries.
create table sbo_demo.oinv (docentry integer, docnum integer, docsubtype text, objtype integer,
  u_flex_dte text, doctotal numeric, discprcnt numeric, discsum numeric, vatsum numeric, u_flex_calimp text);
create table sbo_demo.inv1 (docentry integer, currency text, linetotal numeric, vatprcnt numeric,
  priceafvat numeric, vatsum numeric, taxcode text, gtotal numeric);
create table sbo_demo.inv4 (docentry integer, stacode text, taxrate numeric, taxsum numeric, basesum numeric);
do $$
declare i integer;
begin
  for i in 1..20 loop
    execute format('alter table sbo_demo.oinv add u_flex_encv%1$s numeric not null default 0, add u_flex_encp%1$s numeric not null default 0', to_char(i, 'FM00'));
    execute format('alter table facturacion.documentosbo_demo add u_flex_encv%s numeric not null default 0', to_char(i, 'FM00'));
  end loop;
end $$;
create table sbo_demo.orin (like sbo_demo.oinv including defaults);
create table sbo_demo.opch (like sbo_demo.oinv including defaults);
create table sbo_demo.orpc (like sbo_demo.oinv including defaults);
create table sbo_demo.odln (like sbo_demo.oinv including defaults);
create table sbo_demo.rin1 (like sbo_demo.inv1);
create table sbo_demo.pch1 (like sbo_demo.inv1);
create table sbo_demo.rpc1 (like sbo_demo.inv1);
create table sbo_demo.dln1 (like sbo_demo.inv1);
create table sbo_demo.rin4 (like sbo_demo.inv4);
create table sbo_demo.pch4 (like sbo_demo.inv4);
create table sbo_demo.rpc4 (like sbo_demo.inv4);
create table sbo_demo.dln4 (like sbo_demo.inv4);
