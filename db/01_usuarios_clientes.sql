-- Users, customers (with their bank accounts), issuers and bank accounts, and the procedures
-- sp_Usuarios, sp_Clientes, sp_Emisores and sp_Bancos that DataAccess calls (see BRIEF: one
-- function per procedure, a refcursor per result set). RFC lists ("401rfcE", "201rfcEmisores")
-- are comma separated; an empty list means every RFC.

set client_min_messages = warning;

create table if not exists "CO401_Usuarios" (
  "401id" serial primary key,
  "401usuario" text not null unique,
  "401password" text not null,
  "401nombre" text not null default '',
  "401correo" text not null default '',
  "401cc" text not null default '',
  "401cco" text not null default '',
  "401administrador" boolean not null default false,
  "401cuentasporcobrar" boolean not null default false,
  "401cliente" boolean not null default false,
  "401rfcE" text not null default '',
  "401rfcR" text not null default '',
  "401taxId" text not null default '');

create table if not exists "CO301_Emisores" (
  "301rfc" text primary key,
  "301nombre" text not null default '',
  "301licencia" text not null default '',
  "301serie" text not null default '',
  "301lugarExpedicion" text not null default '',
  "301regimenFiscal" text not null default '',
  "301formatoPdf" text not null default '',
  "302smtp" text not null default '',
  "302puertoSmtp" text not null default '',
  "302cuentaSalida" text not null default '',
  "302password" text not null default '',
  "302autentificacionSsl" text not null default '',
  "302usuario" text not null default '',
  "302mailPassword" text not null default '',
  "302dominio" text not null default '');

create table if not exists "CO101_Clientes" (
  "101clienteId" serial primary key,
  "101rfcEmisor" text not null default '',
  "101rfc" text not null,
  "101taxId" text not null default '',
  "101nombre" text not null default '',
  "101correo" text not null default '',
  "101creditoDias" integer,
  "101inicioAlertas" integer,
  "101periodicidad" integer,
  "101correoContacto" text not null default '',
  "101telefonoContacto" text not null default '',
  "101envioCorreo" boolean not null default false,
  unique ("101rfcEmisor", "101rfc", "101taxId"));

create table if not exists "CO102_ClienteBancos" (
  "102id" serial primary key,
  "102clienteId" integer not null references "CO101_Clientes" on delete cascade,
  "102banco" text not null default '',
  "102rfcBanco" text not null default '',
  "102noCuenta" text not null default '',
  "102clabe" text not null default '');

create table if not exists "CO201_Bancos" (
  "201bancoId" serial primary key,
  "201rfc" text not null default '',
  "201nombre" text not null default '',
  "201clabe" text not null default '',
  "201cuenta" text not null default '',
  "201moneda" text not null default '',
  "201swiftId" text not null default '',
  "201rfcEmisores" text not null default '');

-- A comma separated RFC list as an array (spaces dropped).
create or replace function "ListaRfc"(lista text) returns text[] language sql immutable as
$$ select array_remove(string_to_array(replace(coalesce(lista, ''), ' ', ''), ','), '') $$;

drop function if exists "sp_Usuarios";
create function "sp_Usuarios"(opcion text default null, usuario text default null, "usrId" text default null,
  "usrNombre" text default null, "usrPass" text default null, "usrCorreo" text default null,
  "usrRfc" text default null, "usrRfc2" text default null, "usrAdmin" boolean default null,
  "usrCuentas" boolean default null, "usrCliente" boolean default null, "taxId" text default null)
returns setof refcursor language plpgsql as $$
declare c refcursor; id integer := nullif("usrId", '')::integer;
begin
  if opcion = 'login' then
    open c for select * from "CO401_Usuarios" where "401usuario" = usuario;
  elsif opcion = 'getUsuarios' then
    open c for select "401id", "401usuario", "401nombre", "401correo" from "CO401_Usuarios" order by "401usuario";
  elsif opcion = 'getUsuario' then
    open c for select "401id" as "usrId", "401usuario" as "usrUsuario", "401nombre" as "usrNombre", "401correo" as "usrCorreo",
      "401cc" as "usrCc", "401cco" as "usrCco", "401rfcE" as "usrRfc", "401rfcR" as "usrRfc2", "401password"
      from "CO401_Usuarios" where "401usuario" = usuario;
  elsif opcion = 'getPermisos' then
    open c for select "401administrador", "401cuentasporcobrar", "401cliente", "401rfcE", "401rfcR", "401taxId" from "CO401_Usuarios" where "401id" = id;
  elsif opcion = 'getUsuarioFiltroRfc' then
    open c for select "401rfcE" as "usrRfc" from "CO401_Usuarios" where "401id" = id;
  elsif opcion = 'getUsuarioFiltroRfc2' then
    open c for select "401rfcR" as "usrRfc2" from "CO401_Usuarios" where "401id" = id;
  elsif opcion = 'insUsuario' then
    if exists (select from "CO401_Usuarios" where "401usuario" = usuario) then
      raise exception 'El usuario % ya existe', usuario;
    end if;
    insert into "CO401_Usuarios" ("401usuario", "401password", "401nombre", "401correo", "401rfcE", "401rfcR",
      "401administrador", "401cliente", "401cuentasporcobrar", "401taxId")
    values (usuario, "usrPass", coalesce("usrNombre", ''), coalesce("usrCorreo", ''), coalesce("usrRfc", ''), coalesce("usrRfc2", ''),
      coalesce("usrAdmin", false), coalesce("usrCliente", false), coalesce("usrCuentas", false), coalesce("taxId", ''));
    return;
  else
    if not exists (select from "CO401_Usuarios" where "401id" = id) then
      raise exception 'No existe el usuario %', "usrId";
    end if;
    if opcion = 'updUsuario' then
      update "CO401_Usuarios" set "401usuario" = usuario, "401nombre" = "usrNombre", "401correo" = "usrCorreo" where "401id" = id;
    elsif opcion = 'delUsuario' then
      delete from "CO401_Usuarios" where "401id" = id;
    elsif opcion = 'updPassword' then
      update "CO401_Usuarios" set "401password" = "usrPass" where "401id" = id;
    elsif opcion = 'updPermisos' then
      update "CO401_Usuarios" set "401administrador" = "usrAdmin", "401cuentasporcobrar" = "usrCuentas", "401cliente" = "usrCliente",
        "401rfcE" = coalesce("usrRfc", ''), "401rfcR" = coalesce("usrRfc2", ''), "401taxId" = coalesce("taxId", '') where "401id" = id;
    end if;
    return;
  end if;
  return next c;
end $$;

-- Saves the bank accounts of a customer from the XML insCliente/updCliente build out of
-- jsonClienteBancos (<BANCOS>, any element with a RFCBANCO child is one account).
create or replace function "ClienteBancosXml"(cliente integer, bancos text) returns void language sql as $$
  insert into "CO102_ClienteBancos" ("102clienteId", "102banco", "102rfcBanco", "102noCuenta")
  select cliente, coalesce(b, ''), coalesce(r, ''), coalesce(n, '')
  from xmltable('//*[RFCBANCO]' passing xmlparse(document bancos)
                columns b text path 'BANCO', r text path 'RFCBANCO', n text path 'NOCUENTA')
$$;

drop function if exists "sp_Clientes";
create function "sp_Clientes"(opcion text default null, "clienteId" integer default null, rfc text default null,
  nombre text default null, correo text default null, inicio text default null, credito text default null,
  periodicidad text default null, "correoContacto" text default null, "telefonoContacto" text default null,
  envio boolean default null, "rfcEmisor" text default null, "ClienteBancos" text default null, "taxId" text default null,
  sort text default null, dir text default null, "nombreBanco" text default null, "rfcBanco" text default null,
  cuenta text default null, clabe text default null)
returns setof refcursor language plpgsql as $$
declare c refcursor; id integer;
  -- a tax id is kept only for the generic foreign RFC
  tax text := case when rfc = 'XEXX010101000' then coalesce("taxId", '') else '' end;
begin
  if opcion = 'loadClientes' then
    open c for execute format('select * from "CO101_Clientes" where (cardinality($1) = 0 or "101rfcEmisor" = any($1))'
      || ' and (cardinality($2) = 0 or "101rfc" = any($2)) order by %I %s',
      coalesce('{"ID":"101clienteId","TAXID":"101taxId","NOMBRE":"101nombre","CORREO":"101correo"}'::jsonb ->> sort, '101rfc'),
      case when upper(dir) = 'DESC' then 'desc' else 'asc' end) using "ListaRfc"("rfcEmisor"), "ListaRfc"(rfc);
  elsif opcion = 'getCliente' then
    open c for select k."101rfc" as "RFC", k."101nombre" as "NOMBRE", k."101taxId" as "TAXID", k."101correo" as "CORREO",
      coalesce(k."101creditoDias"::text, '') as "CREDITO", coalesce(k."101inicioAlertas"::text, '') as "INICIO",
      coalesce(k."101periodicidad"::text, '') as "PERIODICIDAD", k."101envioCorreo" as "ENVIO",
      k."101correoContacto" as "CORREOCONTACTO", k."101telefonoContacto" as "TELEFONOCONTACTO", k."101correoContacto" as "CORREOCOPIA",
      b."102banco" as "BANCO", b."102rfcBanco" as "RFCBANCO", b."102noCuenta" as "NOCUENTA"
      from "CO101_Clientes" k left join lateral (select * from "CO102_ClienteBancos" where "102clienteId" = k."101clienteId" order by "102id" limit 1) b on true
      where k."101clienteId" = "clienteId";
  elsif opcion = 'getRfcCliente' then
    open c for select case when count(*) = 0 then 0 else 1 end as "ERRORNUMBER",
      case when count(*) = 0 then '' else format('Ya existe un cliente con el RFC %s para el emisor %s', rfc, "rfcEmisor") end as "ERRORMESSAGE"
      from "CO101_Clientes" where "101rfcEmisor" = coalesce("rfcEmisor", '') and "101rfc" = rfc and "101taxId" = tax;
  elsif opcion = 'getClienteByRfc' then
    open c for select count(k."101clienteId") over () as "COUNTRFC", k.* from (select) o
      left join "CO101_Clientes" k on k."101rfc" = rfc and k."101rfcEmisor" = "rfcEmisor" and k."101taxId" = tax;
  elsif opcion = 'loadBancosEditar' then
    open c for select "102banco" as "BANCO", "102rfcBanco" as "RFCBANCO", "102noCuenta" as "NOCUENTA"
      from "CO102_ClienteBancos" where "102clienteId" = "clienteId" order by "102id";
  elsif opcion = 'getBancoCliente' then
    open c for select b."102banco" as "BANCOEMISOR", b."102rfcBanco" as "RFCBANCO", b."102noCuenta" as "NOCUENTA"
      from "CO101_Clientes" k join "CO102_ClienteBancos" b on b."102clienteId" = k."101clienteId" where k."101rfc" = rfc order by b."102id";
  elsif opcion in ('insCliente', 'insClienteExcel') then
    insert into "CO101_Clientes" ("101rfcEmisor", "101rfc", "101taxId", "101nombre", "101correo", "101creditoDias", "101inicioAlertas",
      "101periodicidad", "101correoContacto", "101telefonoContacto", "101envioCorreo")
    values (coalesce("rfcEmisor", ''), rfc, tax, coalesce(nombre, ''), coalesce(correo, ''), nullif(credito, '')::integer,
      nullif(inicio, '')::integer, nullif(periodicidad, '')::integer, coalesce("correoContacto", ''), coalesce("telefonoContacto", ''),
      coalesce(envio, false))
    returning "101clienteId" into id;
    if opcion = 'insCliente' then
      perform "ClienteBancosXml"(id, "ClienteBancos");
    elsif coalesce("nombreBanco", '') || coalesce("rfcBanco", '') || coalesce(cuenta, '') <> '' then
      insert into "CO102_ClienteBancos" ("102clienteId", "102banco", "102rfcBanco", "102noCuenta", "102clabe")
      values (id, coalesce("nombreBanco", ''), coalesce("rfcBanco", ''), coalesce(cuenta, ''), coalesce(clabe, ''));
    end if;
    return;
  elsif opcion = 'updCliente' then
    update "CO101_Clientes" set "101rfc" = rfc, "101taxId" = tax, "101nombre" = coalesce(nombre, ''), "101correo" = coalesce(correo, ''),
      "101creditoDias" = nullif(credito, '')::integer, "101inicioAlertas" = nullif(inicio, '')::integer,
      "101periodicidad" = nullif(periodicidad, '')::integer, "101correoContacto" = coalesce("correoContacto", ''),
      "101telefonoContacto" = coalesce("telefonoContacto", ''), "101envioCorreo" = coalesce(envio, false)
      where "101clienteId" = "clienteId";
    if not found then raise exception 'No existe el cliente %', "clienteId"; end if;
    delete from "CO102_ClienteBancos" where "102clienteId" = "clienteId";
    perform "ClienteBancosXml"("clienteId", "ClienteBancos");
    return;
  elsif opcion = 'delCliente' then
    delete from "CO101_Clientes" where "101clienteId" = "clienteId";
    if not found then raise exception 'No existe el cliente %', "clienteId"; end if;
    return;
  else
    return;
  end if;
  return next c;
end $$;

drop function if exists "sp_Emisores";
create function "sp_Emisores"(opcion text default null, rfc text default null, nombre text default null, licencia text default null,
  smtp text default null, "puertoSmtp" text default null, "cuentaSalida" text default null, password text default null,
  "autentificacionSsl" text default null, usuario text default null, "mailPassword" text default null, dominio text default null,
  serie text default null, "lugarExp" text default null, "regimenFiscal" text default null, "formatoPdf" text default null)
returns setof refcursor language plpgsql as $$
declare c refcursor;
begin
  if opcion = 'getEmisores' then
    open c for select * from "CO301_Emisores" order by "301rfc";
  elsif opcion = 'getLicencia' then
    open c for select "301licencia" from "CO301_Emisores" where "301rfc" = rfc;
  elsif opcion = 'loadRFCEmisor' then
    open c for select "301rfc" from "CO301_Emisores" order by "301rfc";
  elsif opcion = 'insEmisor' then
    if exists (select from "CO301_Emisores" where "301rfc" = rfc) then
      raise exception 'El emisor % ya existe', rfc;
    end if;
    insert into "CO301_Emisores" values (rfc, coalesce(nombre, ''), coalesce(licencia, ''), coalesce(serie, ''), coalesce("lugarExp", ''),
      coalesce("regimenFiscal", ''), coalesce("formatoPdf", ''), coalesce(smtp, ''), coalesce("puertoSmtp", ''), coalesce("cuentaSalida", ''),
      coalesce(password, ''), coalesce("autentificacionSsl", ''), coalesce(usuario, ''), coalesce("mailPassword", ''), coalesce(dominio, ''));
    return;
  elsif opcion = 'updEmisor' then
    update "CO301_Emisores" set "301nombre" = coalesce(nombre, ''), "301licencia" = coalesce(licencia, ''), "301serie" = coalesce(serie, ''),
      "301lugarExpedicion" = coalesce("lugarExp", ''), "301regimenFiscal" = coalesce("regimenFiscal", ''), "301formatoPdf" = coalesce("formatoPdf", ''),
      "302smtp" = coalesce(smtp, ''), "302puertoSmtp" = coalesce("puertoSmtp", ''), "302cuentaSalida" = coalesce("cuentaSalida", ''),
      "302password" = coalesce(password, ''), "302autentificacionSsl" = coalesce("autentificacionSsl", ''), "302usuario" = coalesce(usuario, '')
      where "301rfc" = rfc;
    if not found then raise exception 'No existe el emisor %', rfc; end if;
    return;
  elsif opcion = 'delEmisor' then
    delete from "CO301_Emisores" where "301rfc" = rfc;
    if not found then raise exception 'No existe el emisor %', rfc; end if;
    return;
  else
    return;
  end if;
  return next c;
end $$;

drop function if exists "sp_Bancos";
create function "sp_Bancos"(opcion text default null, "bancoId" integer default null, rfc text default null, nombre text default null,
  clabe text default null, cuenta text default null, "swiftId" text default null, moneda text default null, "rfcEmisores" text default null)
returns setof refcursor language plpgsql as $$
declare c refcursor;
begin
  if opcion in ('LoadBanco', 'LoadBancoPagos', 'getBanco') then
    open c for select "201bancoId" as "BANCOID", "201rfc" as "RFC", "201nombre" as "NOMBRE", "201clabe" as "CLABE", "201cuenta" as "CUENTA",
      "201moneda" as "MONEDA", "201swiftId" as "SWIFTID", "201rfcEmisores" as "RFCEMISORES" from "CO201_Bancos"
      where case when opcion = 'getBanco' then "201bancoId" = "bancoId"
        else cardinality("ListaRfc"("rfcEmisores")) = 0 or "ListaRfc"("201rfcEmisores") && "ListaRfc"("rfcEmisores") end
      order by "201bancoId";
  elsif opcion = 'loadBancoEmisorPago' then
    open c for select b."102banco" as "BANCOEMISOR", b."102rfcBanco" as "RFCBANCO", b."102noCuenta" as "NOCUENTA"
      from "CO101_Clientes" k join "CO102_ClienteBancos" b on b."102clienteId" = k."101clienteId" where k."101rfc" = rfc order by b."102id";
  elsif opcion = 'insBanco' then
    insert into "CO201_Bancos" ("201rfc", "201nombre", "201clabe", "201cuenta", "201moneda", "201swiftId", "201rfcEmisores")
    values (coalesce(rfc, ''), coalesce(nombre, ''), coalesce(clabe, ''), coalesce(cuenta, ''), coalesce(moneda, ''), coalesce("swiftId", ''), coalesce("rfcEmisores", ''));
    return;
  elsif opcion = 'updBanco' then
    update "CO201_Bancos" set "201rfc" = coalesce(rfc, ''), "201nombre" = coalesce(nombre, ''), "201clabe" = coalesce(clabe, ''),
      "201cuenta" = coalesce(cuenta, ''), "201moneda" = coalesce(moneda, ''), "201swiftId" = coalesce("swiftId", ''),
      "201rfcEmisores" = coalesce("rfcEmisores", '') where "201bancoId" = "bancoId";
    if not found then raise exception 'No existe el banco %', "bancoId"; end if;
    return;
  elsif opcion = 'delBanco' then
    delete from "CO201_Bancos" where "201bancoId" = "bancoId";
    if not found then raise exception 'No existe el banco %', "bancoId"; end if;
    return;
  else
    return;
  end if;
  return next c;
end $$;
