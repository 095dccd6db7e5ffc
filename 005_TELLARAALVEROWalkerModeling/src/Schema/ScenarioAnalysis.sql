-- ScenarioAnalysis.mdb, the database that GeneralINFO's "Scenario Analysis DB" names (an SQLite file
-- standing in for the Access file). The scenario analysis writes its tables and saved queries here;
-- QLinkWH lists the links (LName) whose transmission-loss change it reports.
CREATE TABLE QLinkWH (QlinkWH TEXT PRIMARY KEY);
