-- Tablas centrales que escribe PrendarioSendData (base central_db)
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

create table if not exists prendas (
    numero integer,
    bolsa integer,
    categoria varchar,
    idcat integer,
    prestamo numeric,
    descripcion text,
    estatus varchar,
    precio numeric,
    fecha date,
    sucursal varchar
);
