Imports Melvorix.GEODSS.ANNGeoInputs

''' <summary>
''' The Jet SQL rules the controller's jobs rest on, each run through MyDBUtils on SQLite files made
''' here: queries copied from Controller, ALVEROPreferences, MODFLOWOutput and MODFLOWInputs.
''' </summary>
Public Class SqlTranslationTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "sqltr_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>An empty database (a 0-byte SQLite file), written with Windows separators as the
    ''' controller's paths are.</summary>
    Private Function NewDB(ByVal name As String, ByVal ParamArray sqls() As String) As MyDBUtils
        File.WriteAllBytes(Path.Combine(dir, name), New Byte() {})
        Dim db As New MyDBUtils(dir & "\" & name, False)
        For Each statement In sqls
            db.ExecuteQuery(statement, False)
        Next
        Return db
    End Function

    Private Function OutputDB(ByVal name As String, ByVal flowOffset As Integer) As String
        NewDB(name, "CREATE TABLE NodesInfo (NNumber INTEGER, NName TEXT, NType TEXT)",
              "INSERT INTO NodesInfo VALUES (1, 'A', 'Demand'), (2, 'B', 'Demand'), (3, 'FR_1', 'NonStorage')",
              "CREATE TABLE LinksInfo (LNumber INTEGER, LName TEXT, FromNode INTEGER, ToNode INTEGER)",
              "INSERT INTO LinksInfo VALUES (1, 'ANN_Deplet_From_A', 1, 2), (2, 'ANN_Accretion_A', 2, 1), (3, 'D:A', 3, 1)",
              "CREATE TABLE LinksOutput (LNumber INTEGER, TSIndex INTEGER, Flow INTEGER)",
              "INSERT INTO LinksOutput VALUES (1, 0, " & (4 + flowOffset) & "), (2, 0, 10), (3, 0, 7), (3, 1, 8)",
              "CREATE TABLE TimeSteps (TSIndex INTEGER, TSDate DATETIME, EndDate DATETIME)",
              "INSERT INTO TimeSteps VALUES (0, '1996-01-01 00:00:00', '1996-01-31 00:00:00'), (1, '1996-02-01 00:00:00', '1996-02-29 00:00:00')")
        Return dir & "\" & name
    End Function

    <Fact>
    Public Sub SavedQueriesReadOtherFilesByNameAfterReopening()
        Dim currentFile = OutputDB("cur.mdb", 0), previousFile = OutputDB("prev.mdb", 3)
        Dim scn = NewDB("ScenarioInfo.mdb")
        ' Controller.ConvrgCheck's first two saved queries (depletion side) and the one reading it.
        Dim query = "SELECT NodesInfo.NName, LinksOutput_0.TSIndex, LinksOutput_0.Flow AS Flow_0, LinksOutput.Flow AS Flow_1, Abs([Flow_0]-[Flow_1]) AS DiffOut "
        query += " FROM (((SELECT * FROM LinksInfo IN '" + currentFile + "') AS LinksInfo INNER JOIN (SELECT * FROM LinksOutput IN '" + previousFile + "')  AS LinksOutput_0 ON LinksInfo.LNumber = LinksOutput_0.LNumber)"
        query += " INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "') AS LinksOutput ON (LinksOutput_0.TSIndex = LinksOutput.TSIndex) AND (LinksOutput_0.LNumber = LinksOutput.LNumber)) "
        query += " INNER JOIN (SELECT * FROM NodesInfo IN '" + currentFile + "') AS NodesInfo ON LinksInfo.FromNode = NodesInfo.NNumber"
        query = query & " WHERE (((LinksInfo.LName) Like 'ANN_Deplet_From_%'));"
        Assert.ThrowsAny(Of Exception)(Sub() scn.ExecuteQuery("DROP PROC DiffOutflows", False))
        scn.ExecuteQuery("DROP PROC DiffOutflows", True)
        scn.ExecuteQuery("CREATE PROC DiffOutflows AS " & query, False)
        scn.ExecuteQuery("CREATE PROC Worst AS SELECT Max(DiffOutflows.DiffOut) AS MaxOfdiff FROM DiffOutflows;", False)

        Dim later As New MyDBUtils(dir & "\ScenarioInfo.mdb", False)
        Assert.Equal(3L, later.GetSingleRowValueFromDB("SELECT * FROM Worst", "MaxOfdiff"))
        Dim diff = later.GetTableFromDB("SELECT * FROM DiffOutflows", "DiffOutflows")
        Assert.Equal({"NName", "TSIndex", "Flow_0", "Flow_1", "DiffOut"}, diff.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(7L, diff.Rows(0)("Flow_0"))

        ' Redefining replaces the query; a rerun of the reader sees the new text.
        later.ExecuteQuery("DROP PROC DiffOutflows", True)
        later.ExecuteQuery("CREATE PROC DiffOutflows AS " & query.Replace(previousFile, currentFile), False)
        Assert.Equal(0L, scn.GetSingleRowValueFromDB("SELECT * FROM Worst", "MaxOfdiff"))
        Assert.Equal(4, scn.GetTableFromDB("SELECT * FROM LinksOutput IN '" + previousFile + "'", "LinkOUTPrev").Rows.Count)
        Assert.Throws(Of FileNotFoundException)(Sub() scn.GetTableFromDB("SELECT * FROM LinksOutput IN '" + dir + "\none.mdb'", "X"))
        Assert.Throws(Of FileNotFoundException)(Function() New MyDBUtils(dir & "\none.mdb", False).TableExist("X"))
    End Sub

    <Fact>
    Public Sub SelectIntoKeepsTypesAndImportsTheTextDriversCsv()
        Dim currentFile = OutputDB("cur.mdb", 0)
        Dim db = NewDB("analysis.mdb")
        ' Controller.ScenarioAnalysis: SELECT INTO then an append, with Month/Year and a LIKE '*'.
        Dim query = " SELECT NodesInfo.NName, 'Decree' AS WID, TimeSteps.TSDate, Month([TSDate]) AS [Month], Year([TSDate]) AS [Year], Sum(LinksOutput.Flow) AS SumOfFlow INTO DiversionMODSIM"
        query += " FROM (SELECT * FROM NodesInfo IN '" + currentFile + "')  AS NodesInfo INNER JOIN ((SELECT * FROM TimeSteps IN '" + currentFile + "')  AS TimeSteps "
        query += " INNER JOIN ((SELECT * FROM LinksInfo IN '" + currentFile + "')  AS LinksInfo "
        query += " INNER JOIN (SELECT * FROM LinksOutput IN '" + currentFile + "')  AS LinksOutput "
        query += " ON LinksInfo.LNumber = LinksOutput.LNumber) ON TimeSteps.TSIndex = LinksOutput.TSIndex) ON NodesInfo.NNumber = LinksInfo.ToNode"
        query += " WHERE (((LinksInfo.LName) Like 'D:*'))"
        query += " GROUP BY NodesInfo.NName, 'Decree', TimeSteps.TSDate, Month([TSDate]), Year([TSDate]);"
        db.ExecuteQuery(query, False)
        db.ExecuteQuery("INSERT INTO DiversionMODSIM ( NName, WID, TSDate, [Month], [Year], SumOfFlow ) SELECT 'B', 'Flood', #3/1/1996#, 3, 1996, 1;", False)
        Dim t = db.GetTableFromDB("SELECT * FROM DiversionMODSIM ORDER BY TSDate", "DiversionMODSIM")
        Assert.Equal(3, t.Rows.Count)
        Assert.Equal(New DateTime(1996, 2, 1), t.Rows(1)("TSDate"))
        Assert.Equal(New Object() {2L, 1996L, 8L}, {t.Rows(1)("Month"), t.Rows(1)("Year"), t.Rows(1)("SumOfFlow")})
        Assert.Equal(New DateTime(1996, 3, 1), t.Rows(2)("TSDate"))
        Assert.Throws(Of Mono.Data.Sqlite.SqliteException)(Sub() db.ExecuteQuery(query, False))

        ' MODFLOWOutput.GenerateMODFLOWDebug: the text driver's CSV, then the digit-led GIS table.
        File.WriteAllText(Path.Combine(dir, "tempMODFLOW.csv"), "TS, row, col, Recharge, Basin" & vbCrLf &
                          "0,0,0,0.000,None" & vbCrLf & "1,1,2,1.5E-02,mason" & vbCrLf & "1,1,3,2,mason" & vbCrLf)
        db.ExecuteQuery("SELECT * INTO walker FROM [tempMODFLOW#CSV] IN '" & "'  'text;database=" & dir & "\;FMT=Delimited;HDR=Yes'", False)
        Dim gis = NewDB("GISDB_Debug.mdb", "CREATE TABLE [0100_MASMF_U_SME_U_HRU_SubPolys] (Row INTEGER, Col INTEGER, DITCHASSIG TEXT, Shape_AreaPadj DOUBLE)",
                        "INSERT INTO [0100_MASMF_U_SME_U_HRU_SubPolys] VALUES (1, 2, 'D1', 20000), (1, 3, 'D1', 10000)")
        query = "SELECT walker.Basin, walker.TS, [0100_MASMF_U_SME_U_HRU_SubPolys].DITCHASSIG, Sum([Recharge]*[Shape_AreaPadj]/100/100) AS Recharge_m3"
        query &= " FROM (SELECT * FROM 0100_MASMF_U_SME_U_HRU_SubPolys IN '" & dir & "\GISDB_Debug.mdb') AS 0100_MASMF_U_SME_U_HRU_SubPolys "
        query &= " INNER JOIN walker ON ([0100_MASMF_U_SME_U_HRU_SubPolys].Row = walker.row) AND ([0100_MASMF_U_SME_U_HRU_SubPolys].Col = walker.col)"
        query &= " GROUP BY walker.Basin, walker.TS, [0100_MASMF_U_SME_U_HRU_SubPolys].DITCHASSIG HAVING (((walker.Basin)='mason'));"
        db.ExecuteQuery("CREATE PROC masonSummary_1 AS " & query, False)
        Dim walker = db.GetTableFromDB("SELECT * FROM walker", "walker")
        Assert.Equal({GetType(Long), GetType(Double), GetType(String)}, {walker.Columns("TS").DataType, walker.Columns("Recharge").DataType, walker.Columns("Basin").DataType})
        Assert.Equal(3, walker.Rows.Count)
        Assert.Equal(2.03, CDbl(db.GetSingleRowValueFromDB("SELECT * FROM masonSummary_1", "Recharge_m3")), 6)
    End Sub

    <Fact>
    Public Sub DateLiteralsConcatenationLikeAndQualifiedUpdates()
        Dim db = NewDB("ScenarioInfo.mdb", "CREATE TABLE ScenariosINFO (RunID INTEGER PRIMARY KEY AUTOINCREMENT, Scenario TEXT, RunDate DATETIME, RunType TEXT, MaxOfdiff DOUBLE)")
        ' ALVEROPreferences.NewDBRunInfo: the run is found again by its Now.ToString date literal.
        Dim RunDate = New DateTime(2026, 12, 15, 20, 5, 9).ToString(Globalization.CultureInfo.InvariantCulture)
        db.ExecuteQuery(" INSERT INTO ScenariosINFO (Scenario,RunDate) VALUES ('O''Neil', #1/2/2026#);", False)
        db.ExecuteQuery(" INSERT INTO ScenariosINFO (Scenario,RunDate) VALUES ('O''Neil', #" & RunDate & "#);", False)
        Dim SQL = "SELECT ScenariosINFO.* FROM ScenariosINFO WHERE([Scenario] = 'O''Neil' AND [RunDate] LIKE #" & RunDate & "#)"
        Assert.Equal(2L, db.GetSingleRowValueFromDB(SQL, "RunID"))
        Assert.Equal(New DateTime(2026, 1, 2), db.GetSingleRowValueFromDB("SELECT * FROM ScenariosINFO WHERE RunID = 1", "RunDate"))
        Assert.Null(db.GetSingleRowValueFromDB("SELECT * FROM ScenariosINFO WHERE RunID = 9", "RunID"))

        db.ExecuteQuery(" UPDATE ScenariosINFO SET ScenariosINFO.RunType = 'CAL' , ScenariosINFO.MaxOfdiff = 9999 WHERE (((ScenariosINFO.RunID)=2));", False)
        Dim t = db.GetTableFromDB("SELECT [Scenario] & ' - ' & ScenariosINFO.[RunType] AS ScenarioName, MaxOfdiff FROM(ScenariosINFO) WHERE RunType Is Not Null", "Scenarios")
        Assert.Equal("O'Neil - CAL", t.Rows(0)("ScenarioName"))
        Assert.Equal(9999.0, t.Rows(0)("MaxOfdiff"))

        ' '*' and '?' are Jet's wildcards; '%' and '_' as ConvrgCheck writes them work too.
        Dim names = NewDB("names.mdb", "CREATE TABLE N (NName TEXT)", "INSERT INTO N VALUES ('FR_1'), ('FRX'), ('fr_22'), ('WF_A')")
        Assert.Equal(2, names.GetTableFromDB("SELECT * FROM N WHERE NName Like 'FR_*'", "N").Rows.Count)
        Assert.Equal(2, names.GetTableFromDB("SELECT * FROM N WHERE NName Like 'FR?1' Or NName Not Like '%R%'", "N").Rows.Count)
    End Sub

    <Fact>
    Public Sub JetFunctionsAndCrosstab()
        Dim db = NewDB("geo.mdb", "CREATE TABLE L (LName TEXT, Flow DOUBLE, TSDate DATETIME, ColPos INTEGER)",
                       "INSERT INTO L VALUES ('G1_Calib_Sink', 2.5, '1996-02-29 00:00:00', 2), ('G2_calib_Supply', Null, '1997-11-01 00:00:00', 1), ('G1_Calib_Sink', 4, '1996-02-29 00:00:00', 1)")
        ' ConvrgCheck's gauge key and null guard, ScenarioAnalysis' Year/Month, MODFLOWInputs' Format/Day.
        Dim t = db.GetTableFromDB("SELECT Left([L].[LName],InStr([L].[LName],'_Calib')-1) AS Gauge, IIf(IsNull([Flow]),0,[Flow]) AS F, Year([TSDate]) AS Y, Month([TSDate]) AS M, Day([TSDate]) AS D, Format([TSDate],'MMMYY') AS INSTNAM FROM L ORDER BY LName DESC, Flow", "L")
        Assert.Equal({"G2", "0", "1997", "11", "1", "Nov97"}, t.Rows(0).ItemArray.Select(Function(v) CStr(v)))
        Assert.Equal({"G1", "2.5", "1996", "2", "29", "Feb96"}, t.Rows(1).ItemArray.Select(Function(v) CStr(v)))
        Assert.ThrowsAny(Of Exception)(Sub() db.GetTableFromDB("SELECT Left(LName, InStr(LName, 'none') - 1) AS G FROM L", "L"))

        ' MODFLOWInputs: one column per pivot value, named by it; a missing cell is Null.
        Dim ct = db.GetTableFromDB(" TRANSFORM Sum(L.Flow) AS SumOfFlow SELECT Year([TSDate]) AS Y FROM(L) WHERE L.Flow Is Not Null GROUP BY Year([TSDate]) PIVOT L.ColPos;", "CT")
        Assert.Equal({"Y", "1", "2"}, ct.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"1996", "4", "2.5"}, ct.Rows(0).ItemArray.Select(Function(v) CStr(v)))
        Assert.Equal(1, ct.Rows.Count)
    End Sub
End Class
