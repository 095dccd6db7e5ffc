-- ObservedData.mdb, the measured data that GeneralINFO's "ObservedData DB File" names (an SQLite
-- file standing in for the Access file). The scenario analysis (Controller.ScenarioAnalysis) compares
-- the measured diversions, types 1 to 3, with MODSIM's: FEATUREID is the diverting node's name,
-- TSDATETIME the time step's first day, and DataType the kind of diversion as the analysis names it
-- (a FEATUREID 'West_Hyland' is compared as 'WR_Transfer' in the scenario).
CREATE TABLE TSTYPEINFO (TSTypeID INTEGER PRIMARY KEY, DataType TEXT);
CREATE TABLE TIMESERIES (FEATUREID TEXT, TSTYPEID INTEGER, TSDATETIME DATETIME, TSVALUE DOUBLE);

INSERT INTO TSTYPEINFO (TSTypeID, DataType) VALUES (1, 'Decree');
INSERT INTO TSTYPEINFO (TSTypeID, DataType) VALUES (2, 'Flood');
INSERT INTO TSTYPEINFO (TSTypeID, DataType) VALUES (3, 'Storage');
