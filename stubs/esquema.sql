-- Stand-in for the clinic's SQL Server database: the tables, columns and T-SQL helpers that the
-- library's SQL names, in PostgreSQL (datestyle 'ISO, DMY', as the Spanish culture writes dates).
create function bool_igual_int(boolean, integer) returns boolean language sql immutable
    as 'select $1 = ($2 <> 0)';
create operator = (leftarg = boolean, rightarg = integer, function = bool_igual_int);
create function month(date) returns integer language sql immutable as 'select extract(month from $1)::integer';
create function day(date) returns integer language sql immutable as 'select extract(day from $1)::integer';

create table Cat_Parametros (nombreDefault varchar(100), mailDefault varchar(200), rutaImagen varchar(500), maxCorreos integer);
create procedure spActualizaCreditos(n integer) language sql
    as 'update Cat_Parametros set maxCorreos = maxCorreos - n';

create table Historial_correo (id_historial integer primary key, remitente varchar(200), destinatario text,
    asunto varchar(500), mensaje text, fecha date, hora time, estado integer, cliente bigint, tipo varchar(100));

create table registro_ejecuciones (proceso varchar(50) primary key, activo boolean, fecha1 date, cada integer);

create table Belvetix_Clientes (codigo_cliente bigint primary key, nombre_cliente varchar(100), apellidos_cliente varchar(200),
    email_cliente varchar(200), fecha_nacimiento date, disabled boolean default false);
create table Belvetix_Clientes_Citas (codigo_cliente bigint, fecha date, hora varchar(5), procedida_si_no boolean default false,
    fecha_asistencia_cliente date);
create table Belvetix_Bono (codigo_cliente bigint, fecha_caducidad_bono date);
create table Belvetix_Contactos (nombre_contacto varchar(100), emailcontacto varchar(200), proveedor varchar(100),
    emailproveedor varchar(200), telefono varchar(50), web varchar(200), firma text, direccion varchar(300),
    email_cliente varchar(200), activo boolean);

create table Belvetix_correos_mkt (identificador_correos varchar(100), correos integer, correosmkt integer);
create table Belvetix_Registro_correos (Codigo integer primary key, remitente varchar(200), destinatario text,
    asunto varchar(500), mensaje text, fecha date, hora time, estado integer, cliente bigint, tipo varchar(100));

-- The clinic's settings: its mail account at the credits service, and the daily processes.
insert into Cat_Parametros values ('clinica', 'clinica@clinica.example', '', 100);
insert into Belvetix_correos_mkt values ('clinica', 0, 0);
insert into registro_ejecuciones values ('msgrecordatorios', true, current_date, 1), ('msgrecordatorioscumple', true, null, 0),
    ('msgrecordatorioscitas', true, null, 1), ('msgrecordatoriosbonos', true, null, 30);
