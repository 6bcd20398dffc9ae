-- Credit notes (invoices of status 6 in dbo."CO001_Principal") applied to invoices, invoices settled
-- without a payment receipt (sp_insNotas) and the welcome image (sp_Imagen).
set client_min_messages = warning;

create table if not exists "NotasAplicadas" (id serial primary key, "notaId" int not null, "facturaId" int not null,
  importe numeric(18,2), comentario text, estatus text, fecha text, usuario text);
create table if not exists "FacturasSaldadas" (id serial primary key, "facturaId" int not null, motivo text, "fechaSaldada" text,
  "fechaAplicada" text, comentario text, monto numeric(18,2), usuario text);
create table if not exists "Imagen" ("103id" int primary key default 1, "103imagen" bytea);

-- A document's balance less an amount; an invoice (not a note, status 6) becomes paid (3) or partly paid (2).
create or replace function dbo.descuenta(id int, monto numeric) returns void language sql as $$
  update dbo."CO001_Principal" set "001saldo" = "001saldo" - monto,
    "001estatusId" = case when "001estatusId" = 6 then 6 when "001saldo" - monto <= 0 then 3 else 2 end
  where "001facturaId" = id $$;

-- insNotaFactura charges a note (notaId) and insFacturasNota an invoice (facturaId) with totalNota, in that
-- document's currency; updFactura charges the document it names with the handler's sum. The applied row keeps
-- the note's status (estatusNota).
create or replace function "sp_insNotas"(opcion text default null, "notaId" text default null, "totalNota" numeric default null,
  "facturaId" text default null, comentario text default null, "estatusNota" text default null, "estatusFactura" text default null,
  importe text default null, "fechaAplicada" text default null, usuario text default null, "rfcEmisor" text default null,
  "rfcReceptor" text default null, sort text default null, dir text default null, "motivoId" text default null,
  "fechaSaldada" integer default null) returns setof refcursor language plpgsql as $$
#variable_conflict use_column
declare c refcursor;
begin
  if opcion in ('insNotaFactura', 'insFacturasNota') then
    insert into "NotasAplicadas" ("notaId", "facturaId", importe, comentario, estatus, fecha, usuario)
    values ("notaId"::int, "facturaId"::int, importe::numeric, comentario, "estatusNota", "fechaAplicada", usuario);
    perform dbo.descuenta(case when opcion = 'insNotaFactura' then "notaId" else "facturaId" end::int, "totalNota");
  elsif opcion = 'updFactura' then
    perform dbo.descuenta("facturaId"::int, "totalNota");
  elsif opcion = 'loadNotas' then
    open c for select "001facturaId" "FACTURAID", "001version" "VERSION", "001serie" "SERIE", "001folio" "FOLIO", "001uuid" "UUID",
      "001rfcEmisor" "RFCEMISOR", "001nombreEmisor" "NOMBREEMISOR", "001rfcReceptor" "RFCRECEPTOR", "001nombreReceptor" "NOMBRERECEPTOR",
      "001moneda" "MONEDA", "001total" "TOTAL", "001saldo" "SALDO"
    from dbo."CO001_Principal" where "001estatusId" = 6 and "001saldo" > 0
      and (coalesce("rfcEmisor", '') = '' or "001rfcEmisor" = any(string_to_array(replace("rfcEmisor", ' ', ''), ',')))
      and (coalesce("rfcReceptor", '') = '' or "001rfcReceptor" = any(string_to_array(replace("rfcReceptor", ' ', ''), ',')))
    order by 1;
    return next c;
  elsif opcion = 'loadNotasAplicadas' then
    open c for execute 'select a."notaId" "NOTAID", n."001serie" "SERIE", n."001folio" "FOLIO", a.estatus "ESTATUS", a.comentario "COMENTARIO",
        a.importe "IMPORTE", a.fecha "FECHA", a.usuario "USUARIO"
      from "NotasAplicadas" a join dbo."CO001_Principal" n on n."001facturaId" = a."notaId" where a."facturaId" = $1'
      || format(' order by %I %s', coalesce(nullif(sort, ''), 'NOTAID'), case when upper(dir) = 'DESC' then 'desc' else 'asc' end)
      using nullif("facturaId", '')::int;
    return next c;
  elsif opcion = 'insSaldarSinComplemento' then
    insert into "FacturasSaldadas" ("facturaId", motivo, "fechaSaldada", "fechaAplicada", comentario, monto, usuario)
    values ("facturaId"::int, "motivoId", "fechaSaldada"::text, "fechaAplicada", comentario, importe::numeric, usuario);
    update dbo."CO001_Principal" set "001saldo" = "001saldo" - importe::numeric, "001estatusId" = 4, "001motivoSaldada" = "motivoId"
    where "001facturaId" = "facturaId"::int;
  elsif opcion = 'loadFSaldada' then
    open c for select id "ID", "facturaId" "FACTURAID", motivo "MOTIVO", "fechaSaldada" "FECHASALDADA", "fechaAplicada" "FECHAAPLICADA",
      comentario "COMENTARIO", monto "MONTO", usuario "USUARIO"
    from "FacturasSaldadas" where "facturaId" = nullif("sp_insNotas"."facturaId", '')::int order by id;
    return next c;
  end if;
end $$;

create or replace function "sp_Imagen"(opcion text default null, imagen bytea default null) returns setof refcursor language plpgsql as $$
declare c refcursor;
begin
  if opcion = 'getImgBienvenida' then
    open c for select "103imagen" from "Imagen";
    return next c;
  elsif opcion = 'insImgBienvenida' then
    insert into "Imagen" ("103id", "103imagen") values (1, imagen) on conflict ("103id") do update set "103imagen" = excluded."103imagen";
  end if;
end $$;
