-- Tablas de la sucursal que lee PrendarioSendData (base senet)
create table if not exists contratos (
    contrato integer,
    curp varchar,
    sucursal varchar,
    bolsa integer,
    fecha date,
    usuario varchar,
    inicio date,
    vencimiento date,
    tipo_plazo integer,
    dia1 integer,
    dia2 integer
);

create table if not exists prendas_group (
    numero integer,
    bolsa integer,
    familia varchar,
    idcat integer,
    prestamo numeric,
    descripcion text,
    estatus varchar,
    precio numeric
);
