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
CREATE TABLE TSTYPEINFO (TSTypeID INTEGER PRIMARY KEY, DataType TEXT);
CREATE TABLE TIMESERIES (FEATUREID TEXT, TSTYPEID INTEGER, TSDATETIME DATETIME, TSVALUE DOUBLE);
CREATE TABLE FloodDiversions (LName TEXT PRIMARY KEY, Capacity DOUBLE);
CREATE TABLE WaterRights (WRID TEXT PRIMARY KEY, LName TEXT, Priority INTEGER);
CREATE TABLE modsim_gauges (MOD_Name TEXT PRIMARY KEY);

INSERT INTO TSTYPEINFO (TSTypeID, DataType) VALUES (1, 'Inflow');
INSERT INTO TSTYPEINFO (TSTypeID, DataType) VALUES (2, 'Demand');
