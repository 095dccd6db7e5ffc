-- ScenarioInfo.mdb, the controller's scenario database (an SQLite file standing in for the Access
-- file). GeneralINFO: one row of general settings; every column but ID is shown and editable in
-- Preferences. Scenarios: one row per scenario. ScenariosINFO: one row per run of a scenario with
-- its convergence results. <Scenario>_WR_Transferred and <Scenario>_SubPolys2Disable belong to
-- each scenario and are copied from the base scenario when a new one is made. Paths that start
-- with .\ are relative to the workspace folder.

CREATE TABLE GeneralINFO (
    ID INTEGER PRIMARY KEY AUTOINCREMENT,
    ActiveScenario TEXT,
    UseRunID BOOLEAN NOT NULL DEFAULT 1,
    [GeoMODSIM DB FIle] TEXT,
    [ObservedData DB File] TEXT,
    [Scenario Analysis DB] TEXT,
    [Default IWR Avg] TEXT
);

CREATE TABLE Scenarios (
    ScenarioName TEXT PRIMARY KEY,
    MODSIMBaseNet TEXT,
    MODSIMCALIBNet TEXT,
    ReadOnly BOOLEAN NOT NULL DEFAULT 0
);

CREATE TABLE ScenariosINFO (
    RunID INTEGER PRIMARY KEY AUTOINCREMENT,
    Scenario TEXT,
    RunDate DATETIME,
    RunType TEXT,
    RunIndex INTEGER DEFAULT 0,
    currentFile TEXT,
    previousFile TEXT,
    User TEXT,
    IWRAvg TEXT,
    MaxOfdiff DOUBLE,
    MinOfdiff DOUBLE,
    AvgOfdiff DOUBLE,
    DepletionConvgAvg DOUBLE,
    DepletionConvgMax DOUBLE,
    TotDemShortage DOUBLE,
    MaxMSMF_FlowConvg DOUBLE,
    AvgMSMF_FlowConvg DOUBLE,
    MaxMSMF_FlowConvg_Prev DOUBLE,
    AvgMSMF_FlowConvg_Prev DOUBLE,
    MS_NetGaugeGains DOUBLE,
    MS_NetGaugeLosses DOUBLE,
    MS_NetGaugeFlow DOUBLE
);

-- The base scenario.
CREATE TABLE Baseline_WR_Transferred (WRID TEXT PRIMARY KEY);
CREATE TABLE Baseline_SubPolys2Disable (SubPolyID TEXT PRIMARY KEY);

-- The databases beside this one (their layouts: GeoMODSIM.sql, ObservedData.sql, ScenarioAnalysis.sql);
-- the other file settings stay empty until they are set in Preferences.
INSERT INTO GeneralINFO (ActiveScenario, UseRunID, [GeoMODSIM DB FIle], [ObservedData DB File], [Scenario Analysis DB])
    VALUES ('Baseline', 1, '.\ALVERO\GeoMODSIM.mdb', '.\ALVERO\ObservedData.mdb', '.\ALVERO\ScenarioAnalysis.mdb');
INSERT INTO Scenarios (ScenarioName) VALUES ('Baseline');
