-- Stand-in for the data the Liquidaciones program keeps in TEDEF (routes, clinics, the
-- ramo -> sección table and the catalogues the validators consult), plus a few claims in the
-- Informix (stro) and VTIME stand-ins. Loaded by db/setup.sh into tedef after db/tedef.sql,
-- with the lotes folder as the psql variable ruta (psql -v ruta=/path/to/lotes).

-- The active route: the folder holding Por_Procesar, Comprimidos, Descomprimidos and Errores.
INSERT INTO ruta_archivos (descripcion, carpeta, iestado) VALUES (:'ruta', 'Por_Procesar', 1);

-- Clinics. idclinica is the sede of the file names: 20100000001 sede 00001 is idclinica 1,
-- 20100000002 sede 00002 is idclinica 2 (this one sends the 9-digit tramas).
INSERT INTO clinica (ruc, idclinica, nombreclinica, email, cod_proveedor_lp, vsucursal, b_trama_9) VALUES
    ('20100000001', 1, 'CLINICA EJEMPLO SAN MARCOS', 'facturacion@clinica-sanmarcos.local', 100001, '1', false),
    ('20100000002', 2, 'CLINICA EJEMPLO SANTA ROSA', 'facturacion@clinica-santarosa.local', 100002, '2', true);

INSERT INTO clinica_correos (ruc, idclinica, correo_adicional) VALUES
    ('20100000001', 1, 'auditoria.medica@clinica-sanmarcos.local');

INSERT INTO ramo_seccion (ramo, seccion) VALUES
    (61, 10),
    (62, 11),
    (66, 14);

-- Diagnoses (CIE-10, as they come in the tramas).
INSERT INTO diagnosticos (cod_diagnostico, descripcion) VALUES
    ('A09', 'DIARREA Y GASTROENTERITIS DE PRESUNTO ORIGEN INFECCIOSO'),
    ('J00', 'RINOFARINGITIS AGUDA (RESFRIADO COMUN)'),
    ('K35.8', 'OTRAS APENDICITIS AGUDAS Y LAS NO ESPECIFICADAS'),
    ('I10', 'HIPERTENSION ESENCIAL (PRIMARIA)');

-- TEDEF medical procedures (classification of expense "01").
INSERT INTO procedimientos_medicos (codigo_proc, descripcion) VALUES
    ('99203', 'CONSULTA AMBULATORIA PACIENTE NUEVO'),
    ('99213', 'CONSULTA AMBULATORIA PACIENTE CONTINUADOR'),
    ('44950', 'APENDICECTOMIA');

-- A clinic's own procedures (classification of expense "02").
INSERT INTO proced_ev (ruc_cli, codigo_proc, descripcion) VALUES
    ('20100000001', 'CSM0001', 'PAQUETE PARTO NORMAL CLINICA SAN MARCOS'),
    ('20100000002', 'CSR0001', 'PAQUETE CHEQUEO PREVENTIVO CLINICA SANTA ROSA');

-- TEDEF rubro (as the caller sends it: "01" becomes "1") -> payment concept of Liquidaciones.
INSERT INTO concepto_pago_lp (cod_rubro_tedef, cod_concepto_pago_lp) VALUES
    ('1', 101),
    ('2', 102);

-- Claims in VTIME: the authorization number of a detail line is the claim number.
\connect vtime
INSERT INTO claims (nclaim, branch, policy, certif) VALUES
    (5000001, 61, 2001234, 1),
    (5000002, 66, 3004567, 2);

-- Claims in Informix (stro), asked first: 4000001 has ramo 61 (sección 10), 4000002 ramo 66
-- (sección 14). A claim it does not hold, such as 5000001 or 5000002, is asked to VTIME.
\connect stro
INSERT INTO claims (nclaim, branch, certif, policy) VALUES
    (4000001, 61, 3, 1001234),
    (4000002, 66, 4, 1004567);
