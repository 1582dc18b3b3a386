-- Stand-in for VTIME, the insurer's claims system (connection string "OracleVTime"), which
-- cannot be had here. Only what the program calls: sp_getDatosVTIME, which answers the ramo
-- (l_branch), policy (l_policy) and certificate (l_certif) of a claim, all NULL for a claim it
-- does not know. The claims are the rows of the claims table below; stubs/seed.sql adds a
-- couple.

CREATE TABLE claims (
    nclaim bigint PRIMARY KEY,
    branch integer NOT NULL,
    policy integer NOT NULL,
    certif integer NOT NULL
);

CREATE FUNCTION sp_getDatosVTIME(nclaim bigint, OUT l_branch integer, OUT l_certif integer, OUT l_policy integer)
LANGUAGE sql AS $$
    SELECT c.branch, c.certif, c.policy FROM claims c WHERE c.nclaim = sp_getDatosVTIME.nclaim;
$$;
