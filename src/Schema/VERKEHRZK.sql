-- Schema of the module's tables: VERKEHRZK.T_VERKEHRSYMB (one row per object version, written by
-- DBConn.saveObjToDb) and VERKEHRZK.DARSTELLUNG (display rows of the spatial export).
-- IDs and dates are texts (dates as 14-character "yyyyMMddHHmmss"), geometry is double precision.
-- Load with the server in sql_mode ORACLE (CLOB is a long text there); safe to load twice.

CREATE SCHEMA IF NOT EXISTS VERKEHRZK;

CREATE TABLE IF NOT EXISTS VERKEHRZK.T_VERKEHRSYMB (
    VS_ID                   VARCHAR(30),
    VS_ParentID             VARCHAR(30),
    VS_STATUS               INTEGER,
    VS_ValidDateStart       VARCHAR(14),
    VS_ValidDateEnd         VARCHAR(14),
    VS_SaveSourceDWG        VARCHAR(1000),
    VS_SaveSourceUSER       VARCHAR(100),
    VS_SaveSourcePC         VARCHAR(100),
    VS_SaveSourceDATE       VARCHAR(14),
    VS_Geom2D_X             DOUBLE PRECISION,
    VS_Geom2D_Y             DOUBLE PRECISION,
    VS_Geom2D_RotRad        DOUBLE PRECISION,
    VS_Geom2D_SizeX         DOUBLE PRECISION,
    VS_Geom2D_SizeY         DOUBLE PRECISION,
    VS_Geom2D_ExtentsMinX   DOUBLE PRECISION,
    VS_Geom2D_ExtentsMinY   DOUBLE PRECISION,
    VS_Geom2D_ExtentsMaxX   DOUBLE PRECISION,
    VS_Geom2D_ExtentsMaxY   DOUBLE PRECISION,
    VS_Geom2D_Layer         VARCHAR(255),
    VS_Geom3D_Z             DOUBLE PRECISION,
    VS_Geom3D_Z_RelToParent DOUBLE PRECISION,
    VS_Geom3D_Layer         VARCHAR(255),
    VS_Attributes           CLOB,
    VS_SymbolName2D         VARCHAR(255),
    VS_SymbolName3D         VARCHAR(255),
    VS_Documentation        VARCHAR(4000)
);

CREATE TABLE IF NOT EXISTS VERKEHRZK.DARSTELLUNG (
    INTID     VARCHAR(30),
    KOMMENTAR VARCHAR(4000),
    ELAKID    VARCHAR(100),
    GEOMETRIE CLOB
);
