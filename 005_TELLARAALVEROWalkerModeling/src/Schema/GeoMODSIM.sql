-- GeoMODSIM.mdb, the MODSIM data database that GeneralINFO's "GeoMODSIM DB FIle" names (an SQLite
-- file standing in for the Access file). The MODSIM network preparation steps (ModelingMain) and
-- the convergence check (Controller.ConvrgCheck) read it; names are the network's node and link names.
--   TIMESERIES, TSTYPEINFO  inflow and demand series of the nodes: FEATUREID is the node name,
--                           DataType 'Inflow' or 'Demand', one row a time step of the run
--                           (TSDATETIME the step's first day); rows outside the run are skipped.
--   FloodDiversions         the capacity of each flood-diversion link ('F:' name) for the run.
--   WaterRights             the right on each decree link ('D:' name) and its priority (lower is
--                           senior); a WRID listed in <Scenario>_WR_Transferred is a transferred right.
--   modsim_gauges           the calibration gauges; MOD_Name is the name of the gauge's links up to
--                           '_Calib' (<MOD_Name>_CalibSupply gains, <MOD_Name>_CalibSink losses).
--   MF_RiverCells           the river cells of each basin's groundwater model (Basin 'Mason' or
--                           'Smith', Row, Col) and the river node (Mod_Name) their leakage returns to
--                           through its 'ANN_Accretion…' and 'ANN_Deplet_From_…' links (MODFLOWGUI2).
--                           A river link named '34…' has the cells of its downstream (To) node: the
--                           reach ends there, and their net leakage is the link's NetFlux_MF.
--   MF_SFR_RoutingInfo, MF_SFR_FastRetColInfo   the stream-routing inputs of MODFLOWInputs.ExecuteSFR:
--                           the demand node or link (Mod_Name) feeding SFR column ColPosFile1 of a basin
--                           (DivOrInflow: its sign), and the fast-return column of each ditch.
--   MF_MS_FastReturnsTS_<Scenario>  made by the water balance (HRUBalanceGUI): each ditch's fast
--                           return (RUNOFF_AF, acre-feet) in a basin and time step (Date).
CREATE TABLE TSTYPEINFO (TSTypeID INTEGER PRIMARY KEY, DataType TEXT);
CREATE TABLE TIMESERIES (FEATUREID TEXT, TSTYPEID INTEGER, TSDATETIME DATETIME, TSVALUE DOUBLE);
CREATE TABLE FloodDiversions (LName TEXT PRIMARY KEY, Capacity DOUBLE);
CREATE TABLE WaterRights (WRID TEXT PRIMARY KEY, LName TEXT, Priority INTEGER);
CREATE TABLE modsim_gauges (MOD_Name TEXT PRIMARY KEY);
CREATE TABLE MF_RiverCells (Basin TEXT, Row INTEGER, Col INTEGER, Mod_Name TEXT);
CREATE TABLE MF_SFR_RoutingInfo (Mod_Name TEXT, Basin TEXT, ColPosFile1 INTEGER, DivOrInflow DOUBLE);
CREATE TABLE MF_SFR_FastRetColInfo (DITCHORDER TEXT, COLNUM INTEGER);

INSERT INTO TSTYPEINFO (TSTypeID, DataType) VALUES (1, 'Inflow');
INSERT INTO TSTYPEINFO (TSTypeID, DataType) VALUES (2, 'Demand');
