-- Filas de muestra de la sucursal S01 (las repone cada corrida de stubs/prendario.sh)
truncate contratos, prendas_group;
insert into contratos values
    (1001, 'GOMA800101HDFRRL09', 'S01', 1, '2026-12-01', 'cajero1', '2026-12-01', '2027-01-01', 1, 15, 30),
    (1002, 'LOPJ750505MDFPNN02', 'S01', 2, '2026-12-02', 'cajero2', '2026-12-02', '2027-01-02', 2, 7, 14);
insert into prendas_group values
    (1, 1, 'ORO', 10, 1500.00, 'Anillo de oro 14k', 'EMPEÑADA', 2500.00),
    (2, 2, 'ELECTRONICA', 20, 800.50, 'Televisor de 32''', 'EMPEÑADA', null);
