-- GISDB_Debug.mdb in the scenario's water-balance folder (ALVERO\<Scenario>; an SQLite file standing
-- in for the Access file): the HRU data that the water balance (HRUBalanceGUI) and the MODFLOW output
-- summaries (MODFLOWOutput) read.
--   0100_MASMF_U_SME_U_HRU_SubPolys  one row per HRU sub-polygon: its ditch (DITCHASSIG, the ditch's
--        demand node name), area in m² (Shape_AreaPadj), its Mason model cell (Row, Col) or Smith model
--        cell (Row_1, Col_1), the other pair empty, and the share of a surplus that runs off (RunoffFrac).
--   HRU_IWR   the crop need (IWR, m per day) of each year and month.
CREATE TABLE "0100_MASMF_U_SME_U_HRU_SubPolys" (DITCHASSIG TEXT, Shape_AreaPadj DOUBLE, Row INTEGER, Col INTEGER,
    Row_1 INTEGER, Col_1 INTEGER, RunoffFrac DOUBLE);
CREATE TABLE HRU_IWR (Year INTEGER, Month INTEGER, IWR DOUBLE);
