-- TEDEF: the program's own database (connection string "Oracle"), on PostgreSQL.
-- Each stored procedure the program calls is a function of the same name, unquoted, whose
-- parameter names are the ones the caller binds (lower-cased) and whose OUT parameters are the
-- ones it reads back. Dates arrive as text: dd/MM/yyyy from the loaders, DD-MON-YYYY (or the
-- fallback 01-01-1990) from InsertarDatos.fechaToORACLE; the database reads them with datestyle
-- 'ISO, DMY' (db/setup.sh sets it), and an empty text is stored as NULL.
-- Routes and clinics are kept by the Liquidaciones program; stubs/seed.sql stands in for it.

----------------------------------------------------------------------------------------------
-- Routes, clinics and the ramo -> sección table (kept by Liquidaciones)
----------------------------------------------------------------------------------------------

-- descripcion is the lotes folder (Por_Procesar, Comprimidos, Descomprimidos, Errores inside);
-- only the first row with iestado = 1 is used.
CREATE TABLE ruta_archivos (
    descripcion varchar(260) NOT NULL,
    carpeta     varchar(100),
    iestado     smallint NOT NULL DEFAULT 1
);

-- idclinica is the sede of the file names ("00001" is idclinica 1).
-- b_trama_9: the clinic sends the 9-digit tramas (version 1.1).
CREATE TABLE clinica (
    ruc              varchar(11) NOT NULL,
    idclinica        integer NOT NULL,
    nombreclinica    varchar(150) NOT NULL,
    email            varchar(150),
    cod_proveedor_lp bigint,
    vsucursal        varchar(5),
    b_trama_9        boolean NOT NULL DEFAULT false,
    PRIMARY KEY (ruc, idclinica)
);

CREATE TABLE clinica_correos (
    ruc              varchar(11) NOT NULL,
    idclinica        integer NOT NULL,
    correo_adicional varchar(150) NOT NULL
);

CREATE TABLE ramo_seccion (
    ramo    integer PRIMARY KEY,
    seccion integer NOT NULL
);

-- VExisteClinica: pResultado 1 when the clinic (RUC, sede) exists, else 0.
CREATE FUNCTION VExisteClinica(pruc text, pid bigint, OUT presultado smallint)
LANGUAGE sql AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM clinica WHERE ruc = pruc AND idclinica = pid)
                THEN 1 ELSE 0 END::smallint;
$$;

-- b_clinica_trabaja_con_trama_9: pResultado 1 when the clinic works with the 9-digit tramas.
CREATE FUNCTION b_clinica_trabaja_con_trama_9(pruc text, pid bigint, OUT presultado smallint)
LANGUAGE sql AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM clinica WHERE ruc = pruc AND idclinica = pid AND b_trama_9)
                THEN 1 ELSE 0 END::smallint;
$$;

-- sp_Ramo_Seccion: the sección of a ramo, NULL when the ramo has none.
CREATE FUNCTION sp_Ramo_Seccion(pramo integer, OUT pseccion integer)
LANGUAGE sql AS $$
    SELECT (SELECT seccion FROM ramo_seccion WHERE ramo = pramo);
$$;

----------------------------------------------------------------------------------------------
-- Processed zips
----------------------------------------------------------------------------------------------

-- One row per zip name. vc_estado: '0' registered with structure errors, '1' loaded,
-- '2' with errors or returned (it can still be loaded).
CREATE TABLE archivosprocesados (
    nombrefile varchar(260) PRIMARY KEY,
    fecha      date,
    vc_estado  varchar(1) NOT NULL
);

-- VEXISTE_ARCHIVO: xsalida 1 only for a zip already loaded (state 1), else 0.
CREATE FUNCTION VEXISTE_ARCHIVO(xnombrefile text, OUT xsalida integer)
LANGUAGE sql AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM archivosprocesados
                             WHERE nombrefile = xnombrefile AND vc_estado = '1')
                THEN 1 ELSE 0 END;
$$;

-- InsertaArchivos: registers the zip in state 0 (structure errors), replacing an earlier state.
CREATE FUNCTION InsertaArchivos(xnombrefile text, xfecha text, OUT xnum integer)
LANGUAGE sql AS $$
    INSERT INTO archivosprocesados (nombrefile, fecha, vc_estado)
    VALUES (xnombrefile, NULLIF(xfecha, '')::date, '0')
    ON CONFLICT (nombrefile) DO UPDATE SET fecha = excluded.fecha, vc_estado = excluded.vc_estado;
    SELECT 1;
$$;

-- sp_registra_archivo_procesado: registers the zip with its final state, replacing an earlier one.
CREATE FUNCTION sp_registra_archivo_procesado(p_vc_nombrefile text, p_vc_fecha text, p_vc_estado text,
                                              OUT n_result integer)
LANGUAGE sql AS $$
    INSERT INTO archivosprocesados (nombrefile, fecha, vc_estado)
    VALUES (p_vc_nombrefile, NULLIF(p_vc_fecha, '')::date, p_vc_estado)
    ON CONFLICT (nombrefile) DO UPDATE SET fecha = excluded.fecha, vc_estado = excluded.vc_estado;
    SELECT 1;
$$;

----------------------------------------------------------------------------------------------
-- Invoices and their detail
----------------------------------------------------------------------------------------------

CREATE TABLE factura (
    d_fec_envio                 date,
    d_hora_envio                text,
    c_nro_tipo_lote             text,
    c_nro_lote                  text,
    c_nro_entidad_financia      text,
    c_nro_ruc_presta_servi      text NOT NULL,
    c_nro_sede_presta_servi     text NOT NULL,
    c_nro_tip_docpago           text NOT NULL,
    c_nro_doc_pago              text NOT NULL,
    c_tip_entida_factura        text,
    c_fec_emision               date,
    c_nro_mecapago              text,
    i_cant_servi_presta         integer,
    c_fec_ini_peri_pacta        date,
    f_monto_prepactado          numeric,
    c_nro_tipomoneda            text,
    f_monto_neto                numeric,
    f_igv_monto                 numeric,
    f_monto_total               numeric,
    c_nro_tipdoc_ref            text,
    c_nro_docref                text,
    c_ind_glob_docfac           text,
    c_fec_recep_transa          date,
    d_fec_recep_doc             date,
    c_cod_seps_enti_prestaservi text,
    c_nro_recep_eps             text,
    PRIMARY KEY (c_nro_ruc_presta_servi, c_nro_sede_presta_servi, c_nro_tip_docpago, c_nro_doc_pago)
);

-- VEXISTE_FACTURA: xsalida 1 when the invoice (RUC, sede, type, number) is stored, else 0.
CREATE FUNCTION VEXISTE_FACTURA(xc_nro_ruc_presta_servi text, xc_nro_sede_presta_servi text,
                                xc_nro_tip_docpago text, xc_nro_doc_pago text, OUT xsalida integer)
LANGUAGE sql AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM factura
                             WHERE c_nro_ruc_presta_servi = xc_nro_ruc_presta_servi
                               AND c_nro_sede_presta_servi = xc_nro_sede_presta_servi
                               AND c_nro_tip_docpago = xc_nro_tip_docpago
                               AND c_nro_doc_pago = xc_nro_doc_pago)
                THEN 1 ELSE 0 END;
$$;

CREATE FUNCTION InsertaFactura(d_fec_envio text, d_hora_envio text, c_nro_tipo_lote text, c_nro_lote text,
    c_nro_entidad_financia text, c_nro_ruc_presta_servi text, c_nro_sede_presta_servi text,
    c_nro_tip_docpago text, c_nro_doc_pago text, c_tip_entida_factura text, c_fec_emision text,
    c_nro_mecapago text, i_cant_servi_presta integer, c_fec_ini_peri_pacta text,
    f_monto_prepactado double precision, c_nro_tipomoneda text, f_monto_neto double precision,
    f_igv_monto double precision, f_monto_total double precision, c_nro_tipdoc_ref text,
    c_nro_docref text, c_ind_glob_docfac text, c_fec_recep_transa text, d_fec_recep_doc text,
    c_cod_seps_enti_prestaservi text, c_nro_recep_eps text)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO factura VALUES (
        NULLIF(d_fec_envio, '')::date, d_hora_envio, c_nro_tipo_lote, c_nro_lote,
        c_nro_entidad_financia, c_nro_ruc_presta_servi, c_nro_sede_presta_servi,
        c_nro_tip_docpago, c_nro_doc_pago, c_tip_entida_factura, NULLIF(c_fec_emision, '')::date,
        c_nro_mecapago, i_cant_servi_presta, NULLIF(c_fec_ini_peri_pacta, '')::date,
        f_monto_prepactado, c_nro_tipomoneda, f_monto_neto, f_igv_monto, f_monto_total,
        c_nro_tipdoc_ref, c_nro_docref, c_ind_glob_docfac, NULLIF(c_fec_recep_transa, '')::date,
        NULLIF(d_fec_recep_doc, '')::date, c_cod_seps_enti_prestaservi, c_nro_recep_eps);
$$;

-- One attention line of an invoice. seccion, nro_poliza and nro_certificado come from the claim
-- lookup and the ramo_seccion table (NULL when the caller had "-1").
CREATE TABLE detalle_factura (
    c_nro_ruc_presta_servi        text NOT NULL,
    c_nro_sede_presta_servi       text NOT NULL,
    c_nro_tip_docpago             text NOT NULL,
    c_nro_doc_pago                text NOT NULL,
    i_nro_correla_presta          integer,
    c_cod_enti_vincu              text,
    c_cod_seguro_paci             text,
    c_nro_tip_afilia              text,
    c_nro_histo_clini             text,
    c_cod_doc_autori_presta       text,
    c_nro_doc_autori_presta       text,
    c_cod_doc_autoripresta_segun  text,
    c_nro_doc_autoripresta_segun  text,
    c_nro_autogenera_autori       text,
    c_codtip_serv_presta          text,
    c_codtip_ori_serv_presta      text,
    c_nro_clasi_presta            text,
    c_codtip_cobertura            text,
    c_cod_cobertura               text,
    c_fec_ini_presta              date,
    c_hora_ini_presta             text,
    c_cod_resp_presta             text,
    c_nro_resp_presta             text,
    c_cod_especialidad            text,
    c_nro_ruc_enti_refe           text,
    c_fec_transferencia           date,
    c_codtip_hospi                text,
    c_fec_ing_hospi               date,
    c_fec_egre_hospi              date,
    c_codtip_egre_hospi           text,
    i_nro_dias_estancia           integer,
    f_pago_fijo                   numeric,
    f_pago_variable               numeric,
    f_montos_cubiertos            numeric,
    c_nro_ruc_prove               text,
    c_nro_sede_prove              text,
    c_cod_presta_origen           text,
    c_nro_ruc_origen_presta       text,
    c_cod_sede_origen_presta      text,
    f_monto_pre_pactado           numeric,
    c_apaterno_paci               text,
    c_amaterno_paci               text,
    c_nombres_paci                text,
    c_nro_esta_paci               text,
    c_fec_naci_paci               date,
    c_nro_sexo                    text,
    c_cod_filiacion               text,
    c_nro_recepcion               text,
    seccion                       text,
    nro_poliza                    text,
    nro_certificado               text
);

CREATE FUNCTION InsertaDetalleFac(ic_nro_ruc_presta_servi text, ic_nro_sede_presta_servi text,
    ic_nro_tip_docpago text, ic_nro_doc_pago text, ii_nro_correla_presta text, ic_cod_enti_vincu text,
    ic_cod_seguro_paci text, ic_nro_tip_afilia text, ic_nro_histo_clini text,
    ic_cod_doc_autori_presta text, ic_nro_doc_autori_presta text, ic_cod_doc_autoripresta_segun text,
    ic_nro_doc_autoripresta_segun text, ic_nro_autogenera_autori text, ic_codtip_serv_presta text,
    ic_codtip_ori_serv_presta text, ic_nro_clasi_presta text, ic_codtip_cobertura text,
    ic_cod_cobertura text, ic_fec_ini_presta text, ic_hora_ini_presta text, ic_cod_resp_presta text,
    ic_nro_resp_presta text, ic_cod_especialidad text, ic_nro_ruc_enti_refe text,
    ic_fec_transferencia text, ic_codtip_hospi text, ic_fec_ing_hospi text, ic_fec_egre_hospi text,
    ic_codtip_egre_hospi text, ii_nro_dias_estancia integer, if_pago_fijo double precision,
    if_pago_variable double precision, if_montos_cubiertos double precision, ic_nro_ruc_prove text,
    ic_nro_sede_prove text, ic_cod_presta_origen text, ic_nro_ruc_origen_presta text,
    ic_cod_sede_origen_presta text, if_monto_pre_pactado double precision, ic_apaterno_paci text,
    ic_amaterno_paci text, ic_nombres_paci text, ic_nro_esta_paci text, ic_fec_naci_paci text,
    ic_nro_sexo text, ic_cod_filiacion text, ic_nro_recepcion text, iseccion text, inro_poliza text,
    inro_certificado text)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO detalle_factura VALUES (
        ic_nro_ruc_presta_servi, ic_nro_sede_presta_servi, ic_nro_tip_docpago, ic_nro_doc_pago,
        ii_nro_correla_presta::integer, ic_cod_enti_vincu, ic_cod_seguro_paci, ic_nro_tip_afilia,
        ic_nro_histo_clini, ic_cod_doc_autori_presta, ic_nro_doc_autori_presta,
        ic_cod_doc_autoripresta_segun, ic_nro_doc_autoripresta_segun, ic_nro_autogenera_autori,
        ic_codtip_serv_presta, ic_codtip_ori_serv_presta, ic_nro_clasi_presta, ic_codtip_cobertura,
        ic_cod_cobertura, NULLIF(ic_fec_ini_presta, '')::date, ic_hora_ini_presta, ic_cod_resp_presta,
        ic_nro_resp_presta, ic_cod_especialidad, ic_nro_ruc_enti_refe,
        NULLIF(ic_fec_transferencia, '')::date, ic_codtip_hospi, NULLIF(ic_fec_ing_hospi, '')::date,
        NULLIF(ic_fec_egre_hospi, '')::date, ic_codtip_egre_hospi, ii_nro_dias_estancia, if_pago_fijo,
        if_pago_variable, if_montos_cubiertos, ic_nro_ruc_prove, ic_nro_sede_prove,
        ic_cod_presta_origen, ic_nro_ruc_origen_presta, ic_cod_sede_origen_presta,
        if_monto_pre_pactado, ic_apaterno_paci, ic_amaterno_paci, ic_nombres_paci, ic_nro_esta_paci,
        NULLIF(ic_fec_naci_paci, '')::date, ic_nro_sexo, ic_cod_filiacion, ic_nro_recepcion, iseccion,
        inro_poliza, inro_certificado);
$$;

CREATE TABLE servicios_procedimientos (
    c_nro_ruc_presta_servi        text NOT NULL,
    c_nro_sede_presta_servi       text NOT NULL,
    c_nro_tip_docpago             text NOT NULL,
    c_nro_doc_pago                text NOT NULL,
    c_nro_correla_presta          integer,
    c_nro_correla_serviproc       integer,
    c_tip_clasi_gastos            text,
    c_cod_clasi_gastos            text,
    c_tip_resp_presta             text,
    c_nro_resp_presta             text,
    c_fec_proce_comple            date,
    c_tip_doc_autori_presta       text,
    c_nro_doc_autoriza            text,
    i_nro_veces_servpresta        integer,
    f_monto_unitario              numeric,
    f_pago_serv_comple            numeric,
    f_monto_cubre_servproc_comple numeric,
    f_monto_nocubre_serv_comple   numeric,
    c_cod_cata_esta_proce         text,
    c_cod_diagnostico             text,
    c_cod_doc_sustenta_comple     text,
    c_nro_doc_sustenta_comple     text,
    c_nro_ruc_presta_serv_comple  text,
    f_nro_cancela1                numeric,
    f_nro_cancela2                numeric,
    c_nro_rubro_servi             text,
    c_cod_cacenla3                text,
    c_nro_recep_eps               text
);

-- c_fec_proce_comple is bound as a date (DbType.Date), so PostgreSQL reads the text itself.
CREATE FUNCTION insertaserviciosprocedimientos(c_nro_ruc_presta_servi text, c_nro_sede_presta_servi text,
    c_nro_tip_docpago text, c_nro_doc_pago text, c_nro_correla_presta integer,
    c_nro_correla_serviproc integer, c_tip_clasi_gastos text, c_cod_clasi_gastos text,
    c_tip_resp_presta text, c_nro_resp_presta text, c_fec_proce_comple date,
    c_tip_doc_autori_presta text, c_nro_doc_autoriza text, i_nro_veces_servpresta integer,
    f_monto_unitario double precision, f_pago_serv_comple double precision,
    f_monto_cubre_servproc_comple double precision, f_monto_nocubre_serv_comple double precision,
    c_cod_cata_esta_proce text, c_cod_diagnostico text, c_cod_doc_sustenta_comple text,
    c_nro_doc_sustenta_comple text, c_nro_ruc_presta_serv_comple text, f_nro_cancela1 double precision,
    f_nro_cancela2 double precision, c_nro_rubro_servi text, c_cod_cacenla3 text, c_nro_recep_eps text)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO servicios_procedimientos VALUES (
        c_nro_ruc_presta_servi, c_nro_sede_presta_servi, c_nro_tip_docpago, c_nro_doc_pago,
        c_nro_correla_presta, c_nro_correla_serviproc, c_tip_clasi_gastos, c_cod_clasi_gastos,
        c_tip_resp_presta, c_nro_resp_presta, c_fec_proce_comple, c_tip_doc_autori_presta,
        c_nro_doc_autoriza, i_nro_veces_servpresta, f_monto_unitario, f_pago_serv_comple,
        f_monto_cubre_servproc_comple, f_monto_nocubre_serv_comple, c_cod_cata_esta_proce,
        c_cod_diagnostico, c_cod_doc_sustenta_comple, c_nro_doc_sustenta_comple,
        c_nro_ruc_presta_serv_comple, f_nro_cancela1, f_nro_cancela2, c_nro_rubro_servi,
        c_cod_cacenla3, c_nro_recep_eps);
$$;

CREATE TABLE productos (
    c_nro_ruc_presta_servi     text NOT NULL,
    c_nro_sede_presta_servi    text NOT NULL,
    c_nro_tip_docpago          text NOT NULL,
    c_nro_doc_pago             text NOT NULL,
    c_nro_correla_presta       integer,
    c_cod_correla_produc       integer,
    c_cod_tipo_prod            text,
    c_cod_producto             text,
    i_cant_prod                integer,
    f_monto_unit               numeric,
    f_cod_pago_prod            numeric,
    f_monto_cubre_prod_farma   numeric,
    f_monto_nocubre_prod_farma numeric,
    c_cod_diagnostico          text,
    c_nro_ruc_farma            text,
    c_prod_exclu_igv           text,
    c_nro_recep_eps            text
);

CREATE FUNCTION insertaproductos(c_nro_ruc_presta_servi text, c_nro_sede_presta_servi text,
    c_nro_tip_docpago text, c_nro_doc_pago text, c_nro_correla_presta integer,
    c_cod_correla_produc integer, c_cod_tipo_prod text, c_cod_producto text, i_cant_prod integer,
    f_monto_unit double precision, f_cod_pago_prod double precision,
    f_monto_cubre_prod_farma double precision, f_monto_nocubre_prod_farma double precision,
    c_cod_diagnostico text, c_nro_ruc_farma text, c_prod_exclu_igv text, c_nro_recep_eps text)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO productos VALUES (
        c_nro_ruc_presta_servi, c_nro_sede_presta_servi, c_nro_tip_docpago, c_nro_doc_pago,
        c_nro_correla_presta, c_cod_correla_produc, c_cod_tipo_prod, c_cod_producto, i_cant_prod,
        f_monto_unit, f_cod_pago_prod, f_monto_cubre_prod_farma, f_monto_nocubre_prod_farma,
        c_cod_diagnostico, c_nro_ruc_farma, c_prod_exclu_igv, c_nro_recep_eps);
$$;

CREATE TABLE detalle_diagnostico (
    c_nro_ruc_presta_servi  text NOT NULL,
    c_nro_sede_presta_servi text NOT NULL,
    c_nro_tip_docpago       text NOT NULL,
    c_nro_doc_pago          text NOT NULL,
    c_cod_corre_atencion    integer,
    c_cod_enfermdad         text,
    c_cod_tipo_diagnostico  text,
    c_nro_clasi_diagno      text,
    c_nro_recep_eps         text
);

CREATE FUNCTION insertadiagnsoticos(ic_nro_ruc_presta_servi text, ic_nro_sede_presta_servi text,
    ic_nro_tip_docpago text, ic_nro_doc_pago text, ic_cod_corre_atencion integer,
    ic_cod_enfermdad text, ic_cod_tipo_diagnostico text, ic_nro_clasi_diagno text,
    ic_nro_recep_eps text)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO detalle_diagnostico VALUES (
        ic_nro_ruc_presta_servi, ic_nro_sede_presta_servi, ic_nro_tip_docpago, ic_nro_doc_pago,
        ic_cod_corre_atencion, ic_cod_enfermdad, ic_cod_tipo_diagnostico, ic_nro_clasi_diagno,
        ic_nro_recep_eps);
$$;

CREATE TABLE servicios_odontologicos (
    c_nro_ruc_presta_servi     text NOT NULL,
    c_nro_sede_presta_servi    text NOT NULL,
    c_nro_tip_docpago          text NOT NULL,
    c_nro_doc_pago             text NOT NULL,
    c_nro_correla_aten         smallint,
    c_nro_correla_serproc_aten text,
    c_cod_pieza_dent           text,
    c_cod_super_denta          text,
    c_nro_recep_eps            text
);

CREATE FUNCTION InsertaServicioOdontologico(c_nro_ruc_presta_servi text, c_nro_sede_presta_servi text,
    c_nro_tip_docpago text, c_nro_doc_pago text, c_nro_correla_aten smallint,
    c_nro_correla_serproc_aten text, c_cod_pieza_dent text, c_cod_super_denta text,
    c_nro_recep_eps text)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO servicios_odontologicos VALUES (
        c_nro_ruc_presta_servi, c_nro_sede_presta_servi, c_nro_tip_docpago, c_nro_doc_pago,
        c_nro_correla_aten, c_nro_correla_serproc_aten, c_cod_pieza_dent, c_cod_super_denta,
        c_nro_recep_eps);
$$;

-- Validation errors of a lote. The caller writes them outside the batch transaction, so they
-- stay whether the lote is committed or rolled back.
CREATE TABLE errores (
    c_nro_ruc_presta_servi  text,
    c_nro_sede_presta_servi text,
    c_nro_tip_docpago       text,
    idfactura               text,
    fecharegistro           date,
    descripcion             text,
    observaciones           text,
    nombrefile              text,
    c_nro_corre_presta      integer,
    c_nro_corre_ate         integer,
    i_envia                 integer,
    i_estado_doc            integer,
    obs_externa             text
);

CREATE FUNCTION InsertaErrores(v_c_nro_ruc_presta_servi text, v_c_nro_sede_presta_servi text,
    v_c_nro_tip_docpago text, v_idfactura text, v_fecharegistro text, v_descripcion text,
    v_observaciones text, v_nombrefile text, v_c_nro_corre_presta integer, v_c_nro_corre_ate integer,
    v_i_envia integer, v_i_estado_doc integer, v_obs_externa text)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO errores VALUES (
        v_c_nro_ruc_presta_servi, v_c_nro_sede_presta_servi, v_c_nro_tip_docpago, v_idfactura,
        NULLIF(v_fecharegistro, '')::date, v_descripcion, v_observaciones, v_nombrefile,
        v_c_nro_corre_presta, v_c_nro_corre_ate, v_i_envia, v_i_estado_doc, v_obs_externa);
$$;

----------------------------------------------------------------------------------------------
-- Interface record: the accounting entry sent to INSUNIX and its answer
----------------------------------------------------------------------------------------------

CREATE TABLE intrfaz_coa_tedef (
    compania            smallint,
    sucursal            smallint,
    seccion             smallint,
    serie               text,
    nmro_dcmnto         text,
    tpo_dcmnto          text,
    moneda              text,
    fcha_emsion         date,
    fcha_vncmnto        date,
    fcha_trmte          date,
    monto_opgr          numeric,
    igv_opgr            numeric,
    monto_opng          numeric,
    igv_opng            numeric,
    total               numeric,
    ruc                 text,
    condicion           smallint,
    monto_adsivg        numeric,
    usrio_crdor         text,
    ir                  numeric,
    tpo_dcmnto_rfrncia  text,
    nmro_srie_rfrncia   text,
    nmro_dcmnto_rfrncia text,
    cuenta_contable     text,
    ciiu                integer,
    flag_dtrccion       text,
    mnto_dtrccion       numeric,
    flag_crga           smallint,
    tpo_actlzcion       text,
    mnsje_error         text,
    estdo_aprbcion      text,
    fcha_crcion         date,
    fcha_trmno          date,
    observaciones       text,
    fcha_vldez_imprsion date,
    tpo_rfrncia         text,
    fcha_aprbcion       date,
    glosa               text,
    lote_tedef          text,
    proveedor           bigint
);

CREATE FUNCTION InsertaINTRFAZ_COA_TEDEF(compania smallint, sucursal smallint, seccion smallint,
    serie text, nmro_dcmnto text, tpo_dcmnto text, moneda text, fcha_emsion date, fcha_vncmnto date,
    fcha_trmte date, monto_opgr double precision, igv_opgr double precision,
    monto_opng double precision, igv_opng double precision, total double precision, ruc text,
    condicion smallint, monto_adsivg double precision, usrio_crdor text, ir double precision,
    tpo_dcmnto_rfrncia text, nmro_srie_rfrncia text, nmro_dcmnto_rfrncia text, cuenta_contable text,
    ciiu integer, flag_dtrccion text, mnto_dtrccion double precision, flag_crga smallint,
    tpo_actlzcion text, mnsje_error text, estdo_aprbcion text, fcha_crcion date, fcha_trmno date,
    observaciones text, fcha_vldez_imprsion date, tpo_rfrncia text, fcha_aprbcion date, glosa text,
    plote_tedef text, pproveedor bigint)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO intrfaz_coa_tedef VALUES (
        compania, sucursal, seccion, serie, nmro_dcmnto, tpo_dcmnto, moneda, fcha_emsion,
        fcha_vncmnto, fcha_trmte, monto_opgr, igv_opgr, monto_opng, igv_opng, total, ruc, condicion,
        monto_adsivg, usrio_crdor, ir, tpo_dcmnto_rfrncia, nmro_srie_rfrncia, nmro_dcmnto_rfrncia,
        cuenta_contable, ciiu, flag_dtrccion, mnto_dtrccion, flag_crga, tpo_actlzcion, mnsje_error,
        estdo_aprbcion, fcha_crcion, fcha_trmno, observaciones, fcha_vldez_imprsion, tpo_rfrncia,
        fcha_aprbcion, glosa, plote_tedef, pproveedor);
$$;

----------------------------------------------------------------------------------------------
-- Catalogues the validators consult
----------------------------------------------------------------------------------------------

-- CIE-10 codes as they come in the tramas (for example A09, K35.8).
CREATE TABLE diagnosticos (
    cod_diagnostico varchar(7) PRIMARY KEY,
    descripcion     varchar(200)
);

-- TEDEF medical procedures (classification of expense "01").
CREATE TABLE procedimientos_medicos (
    codigo_proc varchar(10) PRIMARY KEY,
    descripcion varchar(200)
);

-- A clinic's own procedures (classification of expense "02").
CREATE TABLE proced_ev (
    ruc_cli     varchar(11) NOT NULL,
    codigo_proc varchar(10) NOT NULL,
    descripcion varchar(200),
    PRIMARY KEY (ruc_cli, codigo_proc)
);

-- TEDEF rubro (without leading zeros, as the caller sends it) -> payment concept of Liquidaciones.
CREATE TABLE concepto_pago_lp (
    cod_rubro_tedef      varchar(4) PRIMARY KEY,
    cod_concepto_pago_lp smallint NOT NULL
);

-- VEXISTE_DIAGNOSTICO: xsalida 1 when the diagnosis is in the catalogue, else 0.
CREATE FUNCTION VEXISTE_DIAGNOSTICO(xcod_diagnostico text, OUT xsalida integer)
LANGUAGE sql AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM diagnosticos WHERE cod_diagnostico = xcod_diagnostico)
                THEN 1 ELSE 0 END;
$$;

-- VEXISTE_Procedimento_Medico: xsalida 1 when the TEDEF procedure is in the catalogue, else 0.
CREATE FUNCTION VEXISTE_Procedimento_Medico(codigo_proc text, OUT xsalida integer)
LANGUAGE sql AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM procedimientos_medicos p
                             WHERE p.codigo_proc = VEXISTE_Procedimento_Medico.codigo_proc)
                THEN 1 ELSE 0 END;
$$;

-- VEXISTE_EN_Proced_EV: xsalida 1 when the clinic has the procedure as its own, else 0.
CREATE FUNCTION VEXISTE_EN_Proced_EV(ruc_cli text, codigo_proc text, OUT xsalida integer)
LANGUAGE sql AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM proced_ev p
                             WHERE p.ruc_cli = VEXISTE_EN_Proced_EV.ruc_cli
                               AND p.codigo_proc = VEXISTE_EN_Proced_EV.codigo_proc)
                THEN 1 ELSE 0 END;
$$;

-- sp_GetConceptoPagoLP: the payment concept of a TEDEF rubro, NULL when there is none.
CREATE FUNCTION sp_GetConceptoPagoLP(pcod_rubro_tedef text, OUT pcod_concepto_pago_lp smallint)
LANGUAGE sql AS $$
    SELECT (SELECT c.cod_concepto_pago_lp FROM concepto_pago_lp c
            WHERE c.cod_rubro_tedef = pcod_rubro_tedef);
$$;
