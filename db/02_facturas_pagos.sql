-- Invoices (sp_Facturas, dbo."CO001_Principal") and payments (sp_Pagos, UpdEstatusPago).
set client_min_messages = warning;
create schema if not exists dbo;

create table if not exists "EstatusFactura" ("estatusId" int primary key, descripcion text not null);
insert into "EstatusFactura" values (1, 'Recibida'), (2, 'Pagada parcialmente'), (3, 'Pagada'), (4, 'Saldada sin complemento'),
  (5, 'Cancelada'), (6, 'Nota de crédito'), (7, 'Rechazada') on conflict do nothing;

create table if not exists dbo."CO001_Principal" (
  "001facturaId" serial primary key,
  "001serie" text, "001folio" text, "001version" text,
  "001estatusId" int references "EstatusFactura", "001estatusSat" text,
  "001rfcEmisor" text, "001nombreEmisor" text, "001rfcReceptor" text, "001nombreReceptor" text,
  "001fechaEmision" timestamp, "001fechaRecepcion" timestamp not null default now(),
  "001total" numeric(18,2), "001saldo" numeric(18,2), "001moneda" text, "001metodoPago" text,
  "001uuid" text, "001xml" text, "001cadenaOriginal" text,
  "001archivo" text, "001motivoRechazo" text, "001motivoSaldada" text);

create table if not exists "Reportes" (id int primary key, descripcion text not null);
insert into "Reportes" values (1, 'Facturas recibidas'), (2, 'Pagos por factura'), (3, 'Facturas rechazadas') on conflict do nothing;

create or replace view dbo."vFacturas" as
select f."001facturaId" "ID", f."001serie" "SERIE", f."001folio" "FOLIO", f."001version" "VERSION", e.descripcion "ESTATUS",
  f."001rfcEmisor" "RFCE", f."001nombreEmisor" "NOMBREE", f."001rfcReceptor" "RFCR", f."001nombreReceptor" "NOMBRER",
  to_char(f."001fechaEmision", 'YYYYMMDD') "FECHAE", to_char(f."001fechaRecepcion", 'YYYYMMDD') "FECHAR", f."001total" "TOTAL",
  f."001estatusId" "ESTATUSID", f."001uuid" "UUID", f."001moneda" "MONEDA", f."001saldo" "SALDO", f."001estatusSat" "ESTATUSSAT",
  f."001motivoSaldada" "MOTIVOSALDADA", f."001archivo" "ARCHIVO", f."001motivoRechazo" "MOTIVORECHAZO"
from dbo."CO001_Principal" f left join "EstatusFactura" e on e."estatusId" = f."001estatusId";

-- Attribute of a node of a CFDI, whatever the case of its name (3.2 "rfc", 3.3 "Rfc").
create or replace function dbo.atributo(doc xml, nodo text, nombre text) returns text language sql immutable as $$
  select v from xmltable(('/*' || nodo) passing doc columns v text
    path ('@*[translate(local-name(),"ABCDEFGHIJKLMNOPQRSTUVWXYZ","abcdefghijklmnopqrstuvwxyz")="' || lower(nombre) || '"]')) limit 1 $$;

create or replace function "sp_Facturas"(opcion text default null, serie text default null, folio text default null, "rfcE" text default null,
  "rfcR" text default null, fecha1 text default null, fecha2 text default null, sort text default null, dir text default null,
  estatus text default null, "usrRfc" text default null, "usrRfc2" text default null, "usrAdmin" text default null, "facturaId" text default null,
  xml text default null, "cadenaOriginal" text default null, "estatusSat" text default null, version text default null,
  tipo text default null, rfc text default null) returns setof refcursor language plpgsql as $$
declare c refcursor; d xml; orden text := format(' order by %I %s', coalesce(nullif(sort, ''), 'ID'), case when upper(dir) = 'DESC' then 'desc' else 'asc' end);
begin
  if opcion in ('getFacturas', 'getRechazo') then
    open c for execute 'select * from dbo."vFacturas" where ($1 = '''' or "RFCE" = $1) and ($2 = '''' or "RFCR" = $2)'
      || case when opcion = 'getRechazo' then ' and "ESTATUSID" = 7 and ($3 = '''' or "FECHAR" >= $3) and ($4 = '''' or "FECHAR" <= $4)'
         else ' and "ESTATUSID" <> 7 and ($3 = '''' or "FECHAE" >= $3) and ($4 = '''' or "FECHAE" <= $4) and ($5 = '''' or "SERIE" = $5)'
           || ' and ($6 = '''' or "FOLIO" = $6) and ($7 = '''' or "ESTATUSID"::text = $7) and ($8 = '''' or "ID"::text = $8)'
           || ' and ($9 = '''' or "RFCE" = any(string_to_array(replace($9, '' '', ''''), '','')))'
           || ' and ($10 = '''' or "RFCR" = any(string_to_array(replace($10, '' '', ''''), '','')))' end || orden
      using coalesce("rfcE", ''), coalesce("rfcR", ''), coalesce(fecha1, ''), coalesce(fecha2, ''), coalesce(serie, ''), coalesce(folio, ''),
        coalesce(estatus, ''), coalesce("facturaId", ''), coalesce("usrRfc", ''), coalesce("usrRfc2", '');
    return next c;
  elsif opcion = 'loadEstatus' then
    open c for select "estatusId", descripcion from "EstatusFactura" order by 1;
    return next c;
  elsif opcion = 'getReportes' then
    open c for select id, descripcion from "Reportes" order by 1;
    return next c;
  elsif opcion = 'getConsulta' then
    open c for select "001xml" "XMLDOC" from dbo."CO001_Principal" where "001facturaId" = "facturaId"::int;
    return next c;
  elsif opcion = 'insCfd' then
    d := "sp_Facturas".xml::xml;
    insert into dbo."CO001_Principal" ("001serie", "001folio", "001version", "001estatusId", "001estatusSat", "001rfcEmisor", "001nombreEmisor",
      "001rfcReceptor", "001nombreReceptor", "001fechaEmision", "001total", "001saldo", "001moneda", "001metodoPago", "001uuid", "001xml", "001cadenaOriginal")
    select dbo.atributo(d, '', 'serie'), dbo.atributo(d, '', 'folio'), coalesce(nullif(version, ''), dbo.atributo(d, '', 'version')),
      estatus::int, "estatusSat", dbo.atributo(d, e, 'rfc'), dbo.atributo(d, e, 'nombre'), dbo.atributo(d, r, 'rfc'), dbo.atributo(d, r, 'nombre'),
      dbo.atributo(d, '', 'fecha')::timestamp, t, t, coalesce(dbo.atributo(d, '', 'moneda'), 'MXN'), dbo.atributo(d, '', 'metodoPago'),
      dbo.atributo(d, '//*[local-name()="TimbreFiscalDigital"]', 'UUID'), "sp_Facturas".xml, "cadenaOriginal"
    from (select '/*[local-name()="Emisor"]' e, '/*[local-name()="Receptor"]' r, dbo.atributo(d, '', 'total')::numeric t) v;
    open c for select currval(pg_get_serial_sequence('dbo."CO001_Principal"', '001facturaId')) "cfdid";
    return next c;
  elsif opcion = 'getRFC' then
    open c for select case when tipo = 'emisor' then "001rfcEmisor" else "001rfcReceptor" end "RFC"
      from dbo."CO001_Principal" where "001facturaId" = "facturaId"::int;
    return next c;
  elsif opcion = 'RevisaRFC' then
    if tipo = 'emisor' then
      open c for select "301rfc" "RFC" from "CO301_Emisores" where "301rfc" = rfc;
    else
      open c for select "101rfc" "RFC" from "CO101_Clientes" where "101rfc" = rfc;
    end if;
    return next c;
  end if;
end $$;

create table if not exists "Monedas" (id int primary key, moneda text not null unique, decimales int not null);
insert into "Monedas" values (100, 'MXN', 2), (150, 'USD', 2), (49, 'EUR', 2), (35, 'CAD', 2), (57, 'GBP', 2), (77, 'JPY', 0), (37, 'CHF', 2), (174, 'XXX', 0)
  on conflict do nothing;
create table if not exists "FormasPago" (id text primary key, forma text not null);
insert into "FormasPago" values ('01', 'Efectivo'), ('02', 'Cheque nominativo'), ('03', 'Transferencia electrónica de fondos'), ('04', 'Tarjeta de crédito'),
  ('05', 'Monedero electrónico'), ('06', 'Dinero electrónico'), ('08', 'Vales de despensa'), ('12', 'Dación en pago'), ('13', 'Pago por subrogación'),
  ('14', 'Pago por consignación'), ('15', 'Condonación'), ('17', 'Compensación'), ('23', 'Novación'), ('24', 'Confusión'), ('25', 'Remisión de deuda'),
  ('26', 'Prescripción o caducidad'), ('27', 'A satisfacción del acreedor'), ('28', 'Tarjeta de débito'), ('29', 'Tarjeta de servicios'),
  ('30', 'Aplicación de anticipos'), ('31', 'Intermediario pagos'), ('99', 'Por definir') on conflict do nothing;
create table if not exists "EstatusPago" ("estatusId" int primary key, descripcion text not null);
insert into "EstatusPago" values (1, 'Pendiente'), (2, 'Aprobado'), (3, 'Rechazado') on conflict do nothing;

-- A payment: tipo F = one payment over several invoices, P = one of several payments over one invoice.
create table if not exists dbo."CO002_Pagos" (
  "002pagoId" serial primary key, "002tipo" char(1) not null, "002estatusId" int not null default 1 references "EstatusPago",
  "002noOperacion" text, "002fecha" date, "002moneda" text, "002tipoCambio" numeric(18,6), "002monto" numeric(18,2), "002formaPago" text,
  "002banco" text, "002bancoId" text, "002cuentaBeneficiario" text, "002rfcCuentaBen" text, "002bancoEmisor" text, "002rfcBancoEmisor" text,
  "002cuentaOrdenante" text, "002comentario" text, "002nombreArchivo" text, "002archivo" bytea, "002motivo" text);
create table if not exists dbo."CO003_PagoFactura" (
  "003relacionId" serial primary key, "003pagoId" int not null references dbo."CO002_Pagos" on delete cascade,
  "003facturaId" int not null references dbo."CO001_Principal", "003importe" numeric(18,2) not null, "003tipoCambioDR" numeric(18,6), "003parcialidad" int);

create or replace function "sp_Pagos"(opcion text default null, start text default null, "limit" text default null, sort text default null,
  dir text default null, "facturaId" text default null, "pagoId" text default null, archivo bytea default null, "noOperacion" text default null,
  fecha text default null, moneda text default null, "tipoCambio" text default null, banco text default null, "cuentaBeneficiario" text default null,
  monto text default null, "formaPago" text default null, "nombreArchivo" text default null, comentario text default null, "bancoId" text default null,
  "bancoEmisor" text default null, "rfcBancoEmisor" text default null, "cuentaOrdenante" text default null, "rfcCuentaBen" text default null,
  importe text default null, "tipoCambioDR" text default null, parcialidad text default null) returns setof refcursor language plpgsql as $$
declare c refcursor; c2 refcursor; nuevo int; t char(1);
begin
  if opcion = 'loadMoneda' then
    open c for select id "ID", m.moneda "MONEDA", decimales "DECIM" from "Monedas" m order by 1;
    return next c;
  elsif opcion = 'loadFormaPago' then
    open c for select id "ID", forma "FORMA" from "FormasPago" order by 1;
    return next c;
  elsif opcion = 'loadPagos' then
    open c for execute format('select * from (select p."002pagoId" "PAGOID", r."003facturaId" "FACTURAID", p."002banco" "BANCO", p."002bancoId" "BANCOID",
      p."002noOperacion" "NOOPERACION", r."003importe" "IMPORTE", e.descripcion "ESTATUSPAGO", p."002estatusId" "ESTATUSPAGOID",
      to_char(p."002fecha", ''YYYYMMDD'') "FECHAPAGO", p."002formaPago" "METODOPAGO", p."002moneda" "MONEDA", p."002tipoCambio" "TIPOCAMBIO",
      coalesce(p."002motivo", p."002comentario") "COMENTARIO", r."003relacionId" "DOCID"
      from dbo."CO003_PagoFactura" r join dbo."CO002_Pagos" p on p."002pagoId" = r."003pagoId" join "EstatusPago" e on e."estatusId" = p."002estatusId"
      where r."003facturaId" = $1) v order by %I %s', coalesce(nullif(sort, ''), 'PAGOID'), case when upper(dir) = 'DESC' then 'desc' else 'asc' end)
      using "facturaId"::int;
    return next c;
  elsif opcion = 'getPago' then
    select "002tipo" into t from dbo."CO002_Pagos" where "002pagoId" = "pagoId"::int;
    open c for select f."001facturaId" "FACTURAID", p."002pagoId" "PAGOID", f."001version"::numeric "CFDVERSION", em."301serie" "SERIE",
      em."301lugarExpedicion" "LUGAREXP", f."001rfcEmisor" "RFCEMISOR", f."001nombreEmisor" "NOMBREEMISOR", em."301regimenFiscal" "REGIMENF",
      em."301formatoPdf" "FORMATOPDF", cl."101correo" "CORREO", p."002formaPago" "METODODEPAGO", p."002moneda" "MONEDA",
      p."002tipoCambio" "TIPODECAMBIO", p."002monto" "IMPORTEPAGO", p."002noOperacion" "NOOPERACION", p."002rfcBancoEmisor" "RFCBANCOE",
      p."002bancoEmisor" "BANCOEMISOR", p."002cuentaOrdenante" "CUENTAORDENANTE", p."002rfcCuentaBen" "RFCBEN",
      p."002cuentaBeneficiario" "CUENTABEN", f."001serie" "SERIEDR", f."001folio" "FOLIODR", f."001uuid" "UUIDDR", f."001moneda" "MONEDADR",
      r."003tipoCambioDR" "TIPOCAMBIODR", f."001metodoPago" "METODOPAGODR", r."003importe" "MONTOAPAGAR", r."003parcialidad" "PARCIALIDAD",
      f."001saldo" - coalesce(sum(r."003importe") over (partition by f."001facturaId" order by p."002pagoId"
        rows between unbounded preceding and 1 preceding), 0) "IMPSALDOANT",
      to_char(p."002fecha", 'YYYYMMDD') "FECHAPAGO", f."001rfcReceptor" "RFCRECEPTORDR", f."001nombreReceptor" "NOMBRERECEPTORDR"
    from dbo."CO003_PagoFactura" r join dbo."CO002_Pagos" p on p."002pagoId" = r."003pagoId" join dbo."CO001_Principal" f on f."001facturaId" = r."003facturaId"
      left join "CO301_Emisores" em on em."301rfc" = f."001rfcEmisor"
      left join "CO101_Clientes" cl on cl."101rfc" = f."001rfcReceptor" and cl."101rfcEmisor" = f."001rfcEmisor"
    where case t when 'F' then p."002pagoId" = "pagoId"::int
      else p."002tipo" = 'P' and r."003facturaId" = "facturaId"::int and (p."002estatusId" = 1 or p."002pagoId" = "pagoId"::int) end
    order by p."002pagoId", r."003relacionId";
    return next c;
    open c2 for select case t when 'F' then 'FACTURASaPAGO' when 'P' then 'PAGOSaFACTURA' else 'SINDATOS' end "TABLA";
    return next c2;
  elsif opcion = 'getPagoEdit' then
    open c for select "003facturaId" "FACTURAID" from dbo."CO003_PagoFactura" where "003pagoId" = "pagoId"::int order by "003relacionId";
    return next c;
  elsif opcion = 'loadInfoPago' then
    open c for select "002pagoId" "pagoId", to_char("002fecha", 'YYYYMMDD') "FechaPago", "002formaPago" "FormaDePagoP", "002moneda" "MonedaP",
      "002monto" "Monto", "002tipoCambio" "TipoCambioP", "002noOperacion" "NumOperacion", "002bancoEmisor" "bancoEmisor",
      "002rfcBancoEmisor" "RfcEmisorCtaOrd", "002cuentaOrdenante" "CtaOrdenante", "002rfcCuentaBen" "RfcEmisorCtaBen",
      "002cuentaBeneficiario" "CtaBeneficiario", "002comentario" "comentario", "002bancoId" "bancoid"
    from dbo."CO002_Pagos" where "002pagoId" = "pagoId"::int;
    return next c;
  elsif opcion = 'loadInfoDR' then
    open c for select r."003relacionId" "relacionId", r."003facturaId" "facturaId", f."001uuid" "IdDocumento", f."001serie" "Serie",
      f."001folio" "Folio", f."001moneda" "MonedaDR", r."003importe" "ImpPagado", r."003tipoCambioDR" "TipoCambioDR",
      r."003parcialidad" "NumParcialidad", f."001saldo" "ImpSaldoAnt"
    from dbo."CO003_PagoFactura" r join dbo."CO001_Principal" f on f."001facturaId" = r."003facturaId"
    where r."003pagoId" = "pagoId"::int order by 1;
    return next c;
  elsif opcion in ('insFacturasAPago', 'insFacturaAPagos') then
    insert into dbo."CO002_Pagos" ("002tipo", "002noOperacion", "002fecha", "002moneda", "002tipoCambio", "002monto", "002formaPago", "002banco",
      "002bancoId", "002cuentaBeneficiario", "002rfcCuentaBen", "002bancoEmisor", "002rfcBancoEmisor", "002cuentaOrdenante", "002comentario",
      "002nombreArchivo", "002archivo")
    values (case opcion when 'insFacturasAPago' then 'F' else 'P' end, "noOperacion", to_date(replace(fecha, '-', ''), 'YYYYMMDD'), moneda,
      nullif("tipoCambio", '')::numeric, monto::numeric, "formaPago", banco, "bancoId", "cuentaBeneficiario", "rfcCuentaBen", "bancoEmisor",
      "rfcBancoEmisor", "cuentaOrdenante", comentario, "nombreArchivo", archivo)
    returning "002pagoId" into nuevo;
    if opcion = 'insFacturasAPago' then
      open c for select nuevo "PAGOID";
      return next c;
    else
      -- The amount in the invoice's currency, as aplicarPagosAFactura converts it (Monedas.convertirMontoFinal "Pagos").
      insert into dbo."CO003_PagoFactura" ("003pagoId", "003facturaId", "003importe", "003tipoCambioDR", "003parcialidad")
      select nuevo, f."001facturaId", round(monto::numeric * case when m = moneda then 1 when m = 'MXN' then nullif("tipoCambio", '')::numeric
          else nullif("tipoCambioDR", '')::numeric end, 2), nullif("tipoCambioDR", '')::numeric, nullif(parcialidad, '')::int
      from dbo."CO001_Principal" f, coalesce(nullif(f."001moneda", 'MN'), 'MXN') m where f."001facturaId" = "facturaId"::int;
    end if;
  elsif opcion = 'updFacturasAPago' then
    insert into dbo."CO003_PagoFactura" ("003pagoId", "003facturaId", "003importe", "003tipoCambioDR", "003parcialidad")
    values ("pagoId"::int, "facturaId"::int, importe::numeric, nullif("tipoCambioDR", '')::numeric, nullif(parcialidad, '')::int);
  end if;
end $$;

create or replace function "UpdEstatusPago"(opcion text default null, relacion text default null, id text default null, comentarios text default null,
  saldos text default null, "pagoId" text default null, "xmlPago" text default null) returns setof refcursor language plpgsql as $$
declare d xml;
begin
  if opcion = 'updEstatusPago' then
    -- relacion: the invoices, id: the payments, saldos: each related document's new balance in row order (in the order of
    -- relacion; one invoice paid by several payments takes the last).
    update dbo."CO002_Pagos" set "002estatusId" = 2, "002motivo" = nullif(comentarios, '') where "002pagoId" = any(string_to_array(id, ',')::int[]);
    update dbo."CO001_Principal" set "001saldo" = s.saldo::numeric, "001estatusId" = case when s.saldo::numeric <= 0 then 3 else 2 end
    from (select distinct on (1) coalesce(f, split_part(relacion, ',', 1)) factura, saldo
      from unnest(string_to_array(relacion, ','), string_to_array(saldos, ',')) with ordinality s(f, saldo, n)
      where nullif(saldo, '') is not null order by 1, n desc) s
    where "001facturaId" = s.factura::int;
  elsif opcion = 'updRechazoPago' then
    update dbo."CO002_Pagos" set "002estatusId" = 3, "002motivo" = comentarios where "002pagoId" = "pagoId"::int;
  elsif opcion = 'updEditPago' then
    d := "xmlPago"::xml;
    update dbo."CO002_Pagos" set "002fecha" = coalesce(to_date(nullif(replace(x.fp, '/', ''), ''), 'YYYYMMDD'), "002fecha"),
      "002formaPago" = coalesce(x.forma, "002formaPago"), "002moneda" = coalesce(x.moneda, "002moneda"),
      "002monto" = coalesce(nullif(x.monto, '')::numeric, "002monto"), "002tipoCambio" = nullif(x.tc, '')::numeric,
      "002noOperacion" = coalesce(x.op, "002noOperacion"), "002bancoEmisor" = coalesce(x.be, "002bancoEmisor"),
      "002rfcBancoEmisor" = coalesce(x.rbe, "002rfcBancoEmisor"), "002cuentaOrdenante" = coalesce(x.co, "002cuentaOrdenante"),
      "002rfcCuentaBen" = coalesce(x.rcb, "002rfcCuentaBen"), "002cuentaBeneficiario" = coalesce(x.cb, "002cuentaBeneficiario"),
      "002comentario" = coalesce(x.com, "002comentario"), "002bancoId" = coalesce(x.bid, "002bancoId")
    from xmltable('/Pagos/Pago' passing d columns pid int path 'pagoId', fp text path 'FechaPago', forma text path 'FormaDePagoP',
      moneda text path 'MonedaP', monto text path 'Monto', tc text path 'TipoCambioP', op text path 'NumOperacion', be text path 'bancoEmisor',
      rbe text path 'RfcEmisorCtaOrd', co text path 'CtaOrdenante', rcb text path 'RfcEmisorCtaBen', cb text path 'CtaBeneficiario',
      com text path 'comentario', bid text path 'bancoid') x
    where "002pagoId" = x.pid;
    update dbo."CO003_PagoFactura" set "003importe" = coalesce(nullif(x.imp, '')::numeric, "003importe"), "003tipoCambioDR" = nullif(x.tc, '')::numeric,
      "003parcialidad" = coalesce(nullif(x.par, '')::int, "003parcialidad")
    from xmltable('/Pagos/DoctoRelacionado' passing d columns rid int path 'relacionId', imp text path 'ImpPagado', tc text path 'TipoCambioDR',
      par text path 'NumParcialidad') x
    where "003relacionId" = x.rid;
  end if;
end $$;
