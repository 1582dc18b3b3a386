-- Stand-in for the Informix claims database (app setting "ConexionInformix", Data Source
-- stro@localhost), which cannot be had here; reached through the OLE DB stand-in (stubs/OleDb.vb).
-- Only what the program calls: sp_tedef_stro, which answers one row whose columns are, in the
-- order the program reads them, the claim's branch (ramo), certificate, policy and flag (0: the
-- claim may be used). A claim the table does not hold answers a blank branch, certificate and
-- policy with flag 0, and the program then asks VTIME. stubs/seed.sql adds the claims.

CREATE TABLE claims (
    nclaim bigint PRIMARY KEY,
    branch integer NOT NULL,
    certif integer NOT NULL,
    policy integer NOT NULL,
    flag   integer NOT NULL DEFAULT 0
);

CREATE FUNCTION sp_tedef_stro(nclaim bigint, OUT l_branch integer, OUT l_certif integer, OUT l_policy integer, OUT l_flag integer)
LANGUAGE sql AS $$
    SELECT c.branch, c.certif, c.policy, coalesce(c.flag, 0)
    FROM (SELECT 1) AS uno LEFT JOIN claims c ON c.nclaim = sp_tedef_stro.nclaim;
$$;
