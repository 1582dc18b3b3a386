-- Stand-in for INSUNIX, the insurer's core system (connection string "Oracle_2"), which cannot
-- be had here. Only what the program calls: POS5I900, which receives the accounting entry of an
-- invoice, records it in its own table and answers pFlag_crga 0 (accepted) or 1 (refused, with
-- the reason in pMNSJE_ERROR). Dates arrive as DD-MON-YYYY text (or 01-01-1990), read with
-- datestyle 'ISO, DMY'.

-- The documents INSUNIX has accepted.
CREATE TABLE intrfaz_coa (
    compania            smallint NOT NULL,
    sucursal            smallint,
    seccion             smallint,
    serie               text NOT NULL,
    nmro_dcmnto         text NOT NULL,
    tpo_dcmnto          text NOT NULL,
    moneda              text NOT NULL,
    fcha_emsion         date,
    fcha_vncmnto        date,
    fcha_trmte          date,
    monto_opgr          numeric,
    igv_opgr            numeric,
    monto_opng          numeric,
    igv_opng            numeric,
    total               numeric,
    ruc                 text NOT NULL,
    condicion           smallint,
    monto_adsigv        numeric,
    usrio_crdor         text,
    ir                  numeric,
    tpo_dcmnto_rfrncia  text,
    nmro_srie_rfrncia   text,
    nmro_dcmnto_rfrncia text,
    cuenta_contable     text,
    ciiu                integer,
    flag_dtrccion       text,
    mnto_dtrccion       numeric,
    tpo_actlzcion       text,
    fcha_vldez_imprsion date,
    tpo_rfrncia         text,
    observaciones       text,
    estdo_aprbcion      text,
    fcha_aprbcion       date,
    glosa               text,
    lote_tedef          text,
    proveedor           bigint,
    PRIMARY KEY (compania, ruc, tpo_dcmnto, serie, nmro_dcmnto)
);

-- Refuses a document without a known type or currency (the caller sends "" for codes it cannot
-- map) and a document already loaded (same company, RUC, type, series and number).
CREATE FUNCTION POS5I900(pcompania smallint, psucursal smallint, pseccion smallint, pserie text,
    pnmro_dcmnto text, ptpo_dcmnto text, pmoneda text, pfcha_emsion date, pfcha_vncmnto date,
    pfcha_trmte date, pmonto_opgr double precision, pigv_opgr double precision,
    pmonto_opng double precision, pigv_opng double precision, ptotal double precision, pruc text,
    pcondicion smallint, pmonto_adsigv double precision, pusrio_crdor text, pir double precision,
    ptpo_dcmnto_rfrncia text, pnmro_srie_rfrncia text, pnmro_dcmnto_rfrncia text,
    pcuenta_contable text, pciiu integer, pflag_dtrccion text, pmnto_dtrccion double precision,
    ptpo_actlzcion text, pfcha_vldez_imprsion date, ptpo_rfrncia text, pobservaciones text,
    pestdo_aprbcion text, pfcha_aprbcion date, pglosa text, plote_tedef text, pproveedor bigint,
    OUT pflag_crga smallint, OUT pmnsje_error text)
LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce(ptpo_dcmnto, '') = '' THEN
        pflag_crga := 1;
        pmnsje_error := 'Tipo de documento no reconocido. RUC=' || pruc || ', Documento=' || pserie || '-' || pnmro_dcmnto;
        RETURN;
    END IF;
    IF coalesce(pmoneda, '') = '' THEN
        pflag_crga := 1;
        pmnsje_error := 'Moneda no reconocida. RUC=' || pruc || ', Documento=' || pserie || '-' || pnmro_dcmnto;
        RETURN;
    END IF;
    IF EXISTS (SELECT 1 FROM intrfaz_coa
               WHERE compania = pcompania AND ruc = pruc AND tpo_dcmnto = ptpo_dcmnto
                 AND serie = pserie AND nmro_dcmnto = pnmro_dcmnto) THEN
        pflag_crga := 1;
        pmnsje_error := 'Documento ya cargado. RUC=' || pruc || ', Tipo=' || ptpo_dcmnto || ', Documento=' || pserie || '-' || pnmro_dcmnto;
        RETURN;
    END IF;

    INSERT INTO intrfaz_coa VALUES (
        pcompania, psucursal, pseccion, pserie, pnmro_dcmnto, ptpo_dcmnto, pmoneda, pfcha_emsion,
        pfcha_vncmnto, pfcha_trmte, pmonto_opgr, pigv_opgr, pmonto_opng, pigv_opng, ptotal, pruc,
        pcondicion, pmonto_adsigv, pusrio_crdor, pir, ptpo_dcmnto_rfrncia, pnmro_srie_rfrncia,
        pnmro_dcmnto_rfrncia, pcuenta_contable, pciiu, pflag_dtrccion, pmnto_dtrccion,
        ptpo_actlzcion, pfcha_vldez_imprsion, ptpo_rfrncia, pobservaciones, pestdo_aprbcion,
        pfcha_aprbcion, pglosa, plote_tedef, pproveedor);
    pflag_crga := 0;
    pmnsje_error := NULL;
END;
$$;
