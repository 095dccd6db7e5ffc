' Writes MODFLOW input files for one scenario: a recharge array file, a well-package file and a
' stream-routing file. Output paths come from the constructor's model file path, with ".rch"
' replaced by ".wel" or ".sfr". ExecuteSFR also reads SFR_Info.txt and return.dat from that path's
' folder. It merges segment geometry from the info file with per-time-step inflows queried from a
' geodatabase and an output database, then adds fast-return flows weighted by return.dat factors.
' The recharge and well writers create or truncate their file on the first step (1 for recharge, 0
' for wells) and append on every other step, so steps must be written in order.
Imports Melvorix.GEODSS

Public Class MODFLOWInputs


    Public Kstps As Double
    Public Kper As Integer
    Public Ncol As Integer
    Public Nrow As Integer
    Public RechargeFile As Collection
    Public RechargeValues As Collection

    ''' <summary>
    ''' Raised by ExecuteSFR when the scenario's temporary fast-return table exists and is used
    ''' instead of the permanent one.
    ''' </summary>
    Public Event msgOut(ByVal Msg As String)

    ''' <summary>
    ''' Base path for every output. The .wel and .sfr names come from replacing ".rch" in it, and
    ''' its directory must hold SFR_Info.txt and return.dat.
    ''' </summary>
    Private TextModflowFile As String
    ''' <summary>
    ''' Suffix that selects which fast-return table ExecuteSFR reads from the geodatabase.
    ''' </summary>
    Private scenarioName As String
    Public Sub New(ByVal ModflowFile As String, ByVal m_ScenarioName As String)
        TextModflowFile = ModflowFile
        scenarioName = m_ScenarioName
    End Sub
    ''' <summary>
    ''' Writes one time step of the recharge array to RchFile. Rows 1..m_MFrowct and columns
    ''' 1..m_MFcolct are read from RchArrayFilled as (row, column), so the array must be indexed
    ''' from 1 in both dimensions.
    ''' </summary>
    Public Sub BuildRchFile(ByVal m_ts As Integer, ByVal m_MFrowct As Integer, ByVal m_MFcolct As Integer, ByVal RchArrayFilled As System.Array, ByVal RchFile As String)
        Dim j As Integer
        Dim i As Integer
        Dim NewLine As New System.Text.StringBuilder
        Dim writer As System.IO.StreamWriter
        ' Only step 1 creates or overwrites the file and writes the header line. Any other step
        ' appends, so a first call with a later step number extends whatever file is already
        ' there.
        If m_ts = 1 Then
            Dim writer2 As New System.IO.StreamWriter(RchFile)
            writer2.WriteLine("         3        40")
            'It is recomended to save just average infiltration per model cell
            '"websitename:MODFLOW-2000, The U.S. Geological Survey Modular Ground-Water Model--User Guide to Modularization Concepts and the Ground-Water Flow Process"
            '"Lines 3-6 are used for opening an external file for the flow terms. Line 3 specifies the unit number for the file and also the
            'maximum number of rows of data that will be written in a single step. Flows to or from other systems are printed in one column of
            'numbers, so no more than Nrow x Ncol numbers will be saved in a time step. Usually, however, the number of cells in these systems
            'is much less than Nrow x Ncol and therefore no more data are saved than fits on a page of paper. Line 4 specifies a format for
            'saving the data. It is a FORTRAN format with a numeric field width of 10 and 5 significant digits to the right of the decimal
            'point.  Line 5 is a code that specifies that the data for each time step will be preceded by a separator line that includes the
            'time step, stress period, and any text labels provided by the user. Line 6 is just like line 5 except it is for structures."
            writer2.Close()
        End If
        ' Opened in append mode so the header and earlier steps are kept.
        writer = New System.IO.StreamWriter(RchFile, True)
        ' Separator line carrying the current time-step number ahead of this step's array.
        writer.WriteLine("           1             timestep=           " + m_ts.ToString())
        '"Line 7 is the flow array control parameter and is like the array control parameter “IPRN” that is read with the control records for
        'WELL, RIV, DRN, and GHB. If the value of this flag is 0 or greater, then the array data are saved without further control records
        'and the value of the flag is used as the format code of the list of flows. In this example, write is 0 or greater and therefore this
        'code is in effect. However, if the flag is less than 0, the program expects additional control records for each time step. The term
        'ILOCAT is the unit number where recharge can be saved. Therefore, if a recharge file is open, ILOCAT > 0 (in this example, ILOCAT = 1)."
        writer.WriteLine("INTERNAL     1.0  (free)    -1")
        '" The term CONSTANT is optional as stated above. This time, CONSTANT = 1.32 which is the flow per unit area and applies to all
        'terms in the array."
        For j = 1 To m_MFrowct
            ' The builder is reused for every row, so it is emptied first; otherwise each line
            ' would repeat all earlier rows.
            NewLine.Remove(0, NewLine.Length)
            For i = 1 To m_MFcolct
                ' Each value is written in scientific notation with four decimals, right-aligned
                ' in 10 characters. For example, 0.00123 becomes "1.2300E-003", which is wider
                ' than 10 and gets no padding, so the trailing space keeps values apart.
                NewLine.AppendFormat("{0,10:E4}", RchArrayFilled(j, i))
                NewLine.Append(" ")
            Next i
            ' One output line per model row, holding m_MFcolct values.
            writer.WriteLine(NewLine)
        Next j
        RchArrayFilled = Nothing
        writer.Close()
    End Sub
    ''' <summary>
    ''' Appends one stress-period block to the .wel file. The block is an optional header, then a
    ''' count line, then one line per cell from m_MBR, m_DitchLeak and m_SuppPumping. The ByRef
    ''' parameters are only read.
    ''' </summary>
    Public Sub BuildWelFiles(ByRef TimeStep As Integer, ByRef m_MBR As DataTable, ByRef m_SuppPumping As DataTable, ByRef m_DitchLeak As DataTable, ByRef Header As String)
        Dim NewFileHeader As String = ""
        Dim m_FinalString As New System.Text.StringBuilder
        Dim m_RechargeRecords As New System.Text.StringBuilder
        Dim m_PumpingRecords As New System.Text.StringBuilder
        Dim m_LeakageRecords As New System.Text.StringBuilder
        Dim mModsimModel As New Melvorix.Modsim.ModsimModel.Model

        Dim WelRowCt As Integer
        ' The caller's header text goes only into the block for step 0, ahead of the count line.
        If TimeStep = 0 Then m_FinalString.AppendLine(Header)

        WelRowCt = 0
        Dim m_DitchLeaksize As Integer
        ' Leakage rows are optional. When present, each row is written as LAYER, ROW and COL, each
        ' 10 wide, then CellLeakage with two decimals in a field of 15.
        If m_DitchLeak.Rows.Count > 0 Then
            m_DitchLeaksize = m_DitchLeak.Rows.Count

            For Each row As DataRow In m_DitchLeak.Rows
                m_LeakageRecords.AppendFormat("{0,10}", row.Item("LAYER"))
                m_LeakageRecords.AppendFormat("{0,10}", row.Item("ROW"))
                m_LeakageRecords.AppendFormat("{0,10}", row.Item("COL"))
                m_LeakageRecords.AppendFormat("{0,15:f2}", row.Item("CellLeakage"))
                m_LeakageRecords.AppendLine()
            Next row
        Else : m_DitchLeaksize = 0
        End If

        ' Recharge rows are always looped. An empty table adds no lines and counts as zero.
        Dim m_MBRsize As Integer = m_MBR.Rows.Count
        For Each row As DataRow In m_MBR.Rows
            m_RechargeRecords.AppendFormat("{0,10}", row.Item("LAYER"))
            m_RechargeRecords.AppendFormat("{0,10}", row.Item("ROW"))
            m_RechargeRecords.AppendFormat("{0,10}", row.Item("COL"))
            m_RechargeRecords.AppendFormat("{0,15:f2}", row.Item("RCH"))
            m_RechargeRecords.AppendLine()
        Next row
        Dim m_SuppPumpingsize As Integer
        If m_SuppPumping.Rows.Count > 0 Then
            m_SuppPumpingsize = m_SuppPumping.Rows.Count
            For Each row As DataRow In m_SuppPumping.Rows
                ' Pumping cells are always put in layer 1. Row and column come from Row_1 and
                ' Col_1, and the rate from SumOfActualPumping_cmd.
                m_PumpingRecords.AppendFormat("{0,10}", "1")
                m_PumpingRecords.AppendFormat("{0,10}", row.Item("Row_1"))
                m_PumpingRecords.AppendFormat("{0,10}", row.Item("Col_1"))
                m_PumpingRecords.AppendFormat("{0,15:f2}", row.Item("SumOfActualPumping_cmd"))
                m_PumpingRecords.AppendLine()
            Next row
        Else : m_SuppPumpingsize = 0
        End If

        ' The count line must match the number of records that follow. For example, 3 leakage, 5
        ' recharge and 0 pumping rows give "         8    0".
        WelRowCt = m_DitchLeaksize + m_MBRsize + m_SuppPumpingsize
        Dim writer As System.IO.StreamWriter

        ' Step 0 truncates the .wel file and every other step appends, so step 0 must be written
        ' first.
        If TimeStep = 0 Then
            writer = New System.IO.StreamWriter(TextModflowFile.Replace(".rch", ".wel"))
        Else
            writer = New System.IO.StreamWriter(TextModflowFile.Replace(".rch", ".wel"), True)
        End If
        m_FinalString.AppendFormat("{0,10}", WelRowCt)
        m_FinalString.AppendFormat("{0,5}", "0")
        m_FinalString.AppendLine()
        ' Records are emitted as recharge, then leakage, then pumping, which differs from the
        ' order they were built in.
        m_FinalString.Append(m_RechargeRecords.ToString())
        m_FinalString.Append(m_LeakageRecords.ToString())
        m_FinalString.Append(m_PumpingRecords.ToString())
        m_RechargeRecords.Length = 0
        m_LeakageRecords.Length = 0
        m_PumpingRecords.Length = 0
        writer.Write(m_FinalString.ToString())
        writer.Close()
    End Sub
    ''' <summary>
    ''' Doubles each single quote so a path or basin name can sit inside a single-quoted SQL
    ''' literal; for example, a'b becomes a''b.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function
    ''' <summary>
    ''' Builds the .sfr file for one basin. It copies the header and property lines from
    ''' SFR_Info.txt and reads boundary and basin segment definitions. It computes inflow per time
    ''' step and segment from database crosstabs plus weighted fast returns, then writes both
    ''' segment sections once per time step, followed by boundary supply records.
    ''' </summary>
    Public Sub ExecuteSFR(ByVal TextBoxMODSIMFile As String, ByVal TextBoxGeoDB As String, ByVal Basin As String)
        Dim Newline As String
        Dim ReadLine As String
        Dim NumProperties, NumBS, DEMCount, BasinRCH, NodesCount, BasinCount, TotalNumReturns As Integer
        Dim numRS As Single
        Dim ReturnFilePath, ColSep, BasinTable, BSindex, Observed As String
        Dim BasinName, NumBasinRCH, RSindex, TimeSteps As String
        Dim deltaT, Runoff, ETSW, PPTSW, RoughCh As Single
        Dim BasinIndex_Initial, BasinIndex_Final, BasinIndex As Integer
        Dim i, j, x As Integer
        Dim filepath As String
        Dim MF_export_file As String
        Dim returnFile As String
        Dim objStreamReader1, objStreamReader2 As System.IO.StreamReader
        Dim objStreamWriter As System.IO.StreamWriter
        ' SFR_Info.txt and return.dat are expected in the same directory as the model file.
        filepath = System.IO.Path.GetDirectoryName(Me.TextModflowFile)
        MF_export_file = filepath + "\SFR_Info.txt"
        objStreamReader1 = New System.IO.StreamReader(MF_export_file)
        MF_export_file = TextModflowFile.Replace(".rch", ".sfr")
        objStreamWriter = New System.IO.StreamWriter(MF_export_file)
        returnFile = filepath + "\return.dat"
        objStreamReader2 = New System.IO.StreamReader(returnFile)

        '! READ SIMULATION OUTPUT AND BASIN DESCRIPTION INFORMATION
        ReadLine = objStreamReader1.ReadLine()
        ' The first line of SFR_Info.txt is discarded, and this second line holds the eight counts
        ' parsed below.
        ReadLine = objStreamReader1.ReadLine()

        'As of 8/3/09, MODFLOW packages used are RCH, SFR due to better behavior (ie less drying up of cells) than using RIV package.
        '    ! -----------------------------------------------------
        '    !1. "Recharge to FIELD Package Natural Recharge"
        '    !2. "Recharge to WETLANDS Package Natural Recharge"
        '    !3. "Recharge to NODES Package Natural Recharge"
        '    !4. "SFR Package Natural Flow"
        '    !5. "BoundarySupply to Aquifer"  'maybe negative eventually
        '    !6. "SupplementalPumping to Aquifer"
        '    '! -----------------------------------------------------

        Dim lineStr As String = ReadLine
        ' Splitting on a single space or tab means two delimiters in a row give an empty field.
        ' Fields must therefore be separated by exactly one space or tab, or the positional
        ' indexes shift.
        Dim lineStrSplit() As String = lineStr.Split(" "c, ControlChars.Tab)

        ' NumProperties controls how many lines are copied through. NumBS read here is later
        ' replaced by the value on the boundary descriptor line.
        NumProperties = CInt(lineStrSplit(0))
        NumBS = CInt(lineStrSplit(1))
        DEMCount = CInt(lineStrSplit(2))
        BasinRCH = CInt(lineStrSplit(3))
        NodesCount = CInt(lineStrSplit(4))
        numRS = CSng(lineStrSplit(5))
        BasinCount = CInt(lineStrSplit(6))
        TotalNumReturns = CInt(lineStrSplit(7))

        'WRITE MF RIVER EXTENSION HEADER INFO TO EXPORT FILE
        objStreamWriter.WriteLine(ReadLine)

        ' The next NumProperties lines are copied to the output unchanged, right after the header
        ' line.
        For i = 1 To NumProperties
            ReadLine = objStreamReader1.ReadLine()
            objStreamWriter.WriteLine(ReadLine)
        Next i
        ' Boundary-segment descriptor line with six fields. It is written back out before the
        ' boundary section, and its fourth field sets how many boundary segments follow.
        ReadLine = objStreamReader1.ReadLine()
        Dim line As String = ReadLine

        lineStrSplit = line.Split(" "c, ControlChars.Tab)

        ReturnFilePath = lineStrSplit(0)
        ColSep = lineStrSplit(1)
        BasinTable = lineStrSplit(2)
        NumBS = CInt(lineStrSplit(3))
        BSindex = lineStrSplit(4)
        Observed = lineStrSplit(5)
        ' These constants are written into every segment record; only the roughness is non-zero.
        deltaT = 0
        Runoff = 0
        ETSW = 0
        PPTSW = 0
        RoughCh = 0.03F

        ' Fixed arrays indexed 0..100, with index 0 left empty. Boundary segments use 1..NumBS and
        ' basin segments use NumBS+1 onward, so the two together cannot go past index 100.
        Dim SegNum(100), ICalc(100), OutSeg(100), UpSeg(100) As Integer
        Dim HCond1(100), Thick1(100), ElevUp(100), Width1(100) As Single
        Dim HCond2(100), Thick2(100), ElevDn(100), Width2(100) As Single

        ' Each boundary segment takes three lines: four segment ids, then upstream conductivity,
        ' thickness, elevation and width, then the same four values downstream.
        For j = 1 To NumBS
            ReadLine = objStreamReader1.ReadLine()
            line = ReadLine

            lineStrSplit = line.Split(" "c, ControlChars.Tab)

            SegNum(j) = CInt(lineStrSplit(0))
            ICalc(j) = CInt(lineStrSplit(1))
            OutSeg(j) = CInt(lineStrSplit(2))
            UpSeg(j) = CInt(lineStrSplit(3))

            ReadLine = objStreamReader1.ReadLine()
            line = ReadLine

            lineStrSplit = line.Split(" "c, ControlChars.Tab)

            HCond1(j) = CSng(lineStrSplit(0))
            Thick1(j) = CSng(lineStrSplit(1))
            ElevUp(j) = CSng(lineStrSplit(2))
            Width1(j) = CSng(lineStrSplit(3))

            ReadLine = objStreamReader1.ReadLine()
            line = ReadLine

            lineStrSplit = line.Split(" "c, ControlChars.Tab)

            HCond2(j) = CSng(lineStrSplit(0))
            Thick2(j) = CSng(lineStrSplit(1))
            ElevDn(j) = CSng(lineStrSplit(2))
            Width2(j) = CSng(lineStrSplit(3))
        Next j

        ' Basin descriptor line. Its fourth field is the basin segment count and its sixth is the
        ' number of time steps used for every loop below.
        ReadLine = objStreamReader1.ReadLine()
        line = ReadLine

        lineStrSplit = line.Split(" "c, ControlChars.Tab)

        BasinName = lineStrSplit(0)
        ColSep = lineStrSplit(1)
        BasinTable = lineStrSplit(2)
        NumBasinRCH = lineStrSplit(3)
        RSindex = lineStrSplit(4)
        TimeSteps = lineStrSplit(5)
        ' Basin segments follow the boundary segments; with NumBS = 4 and NumBasinRCH = "6", they
        ' occupy indexes 5 through 10.
        BasinIndex_Initial = NumBS + 1

        BasinIndex_Final = CInt(NumBS + CDbl(NumBasinRCH))
        ' The second dimension of 50 caps the DiBasin value of any basin segment at 50.
        Dim DiBasin(BasinIndex_Final) As Integer
        Dim ReadArrQArr(BasinIndex_Final, 50) As Single
        Dim QDs0(BasinIndex_Final, 50) As Single
        Dim QDs1(BasinIndex_Final, 50) As Single
        ' Each basin segment takes six lines: ids plus its DiBasin count, upstream and downstream
        ' lines of three values each (no width), and three lines holding DiBasin values each.
        For j = BasinIndex_Initial To BasinIndex_Final

            ReadLine = objStreamReader1.ReadLine()
            line = ReadLine

            lineStrSplit = line.Split(" "c, ControlChars.Tab)

            SegNum(j) = CInt(lineStrSplit(0))
            ICalc(j) = CInt(lineStrSplit(1))
            OutSeg(j) = CInt(lineStrSplit(2))
            UpSeg(j) = CInt(lineStrSplit(3))
            DiBasin(j) = CInt(lineStrSplit(4))
            BasinIndex = DiBasin(j)

            ReadLine = objStreamReader1.ReadLine()
            line = ReadLine

            lineStrSplit = line.Split(" "c, ControlChars.Tab)

            HCond1(j) = CSng(lineStrSplit(0))
            Thick1(j) = CSng(lineStrSplit(1))
            ElevUp(j) = CSng(lineStrSplit(2))

            ReadLine = objStreamReader1.ReadLine()
            line = ReadLine

            lineStrSplit = line.Split(" "c, ControlChars.Tab)

            HCond2(j) = CSng(lineStrSplit(0))
            Thick2(j) = CSng(lineStrSplit(1))
            ElevDn(j) = CSng(lineStrSplit(2))

            ReadLine = objStreamReader1.ReadLine()
            line = ReadLine

            lineStrSplit = line.Split(" "c, ControlChars.Tab)

            ' Split fields are 0-based but stored from index 1, so field i-1 goes into column i.
            For i = 1 To BasinIndex
                ReadArrQArr(j, i) = CSng(lineStrSplit(i - 1))
            Next
            ReadLine = objStreamReader1.ReadLine()
            line = ReadLine

            lineStrSplit = line.Split(" "c, ControlChars.Tab)

            For i = 1 To BasinIndex
                QDs0(j, i) = CSng(lineStrSplit(i - 1))
            Next
            ReadLine = objStreamReader1.ReadLine()
            line = ReadLine

            lineStrSplit = line.Split(" "c, ControlChars.Tab)

            For i = 1 To BasinIndex
                QDs1(j, i) = CSng(lineStrSplit(i - 1))
            Next
        Next

        ' Path of the output database, made by replacing ".xy" in the first argument with
        ' "OUTPUT.mdb".
        Dim ModsimOutputDB As String = TextBoxMODSIMFile.Replace(".xy", "OUTPUT.mdb")
        Dim dbUtils As New ANNGeoInputs.MyDBUtils(TextBoxGeoDB, False)
        ' Jet SQL that pulls tables from the external databases with IN 'path'. It joins routing
        ' rows to nodes by name and sums Surf_In times the factor times DivOrInflow, divided by
        ' the day-of-month of EndDate. Results are grouped by time step and output column.
        Dim DivInflowSQL As String = " SELECT TimeSteps.TSIndex, Format([TSDate],'MMMYY') AS INSTNAM, MF_SFR_RoutingInfo.ColPosFile1, Sum(([Surf_In]*1233.48184*[DivOrInflow])/(Day([EndDate]))) AS Surf_In_cmd"
        DivInflowSQL = DivInflowSQL + " FROM (SELECT * FROM MF_SFR_RoutingInfo IN '" + SqlText(TextBoxGeoDB) + "') AS MF_SFR_RoutingInfo INNER JOIN ((SELECT * FROM TimeSteps IN  '" + SqlText(ModsimOutputDB) + _
            "') AS TimeSteps INNER JOIN ((SELECT * FROM DEMoutput IN '" + SqlText(ModsimOutputDB) + "') AS DEMoutput INNER JOIN (SELECT * FROM NodesInfo IN '" + SqlText(ModsimOutputDB) + _
            "') AS NodesInfo ON DEMoutput.NNo = NodesInfo.NNumber) ON TimeSteps.TSIndex = DEMoutput.TSIndex) ON MF_SFR_RoutingInfo.Mod_Name = NodesInfo.NName "
        ' Basin is in the GROUP BY so that HAVING can keep only the requested basin.
        DivInflowSQL += " GROUP BY TimeSteps.TSIndex, Format([TSDate],'MMMYY'),"
        DivInflowSQL += " MF_SFR_RoutingInfo.ColPosFile1, MF_SFR_RoutingInfo.Basin"
        DivInflowSQL = DivInflowSQL + " HAVING (((MF_SFR_RoutingInfo.Basin)='" + SqlText(Basin) + "'));"

        ' Same shape as the diversion query, but it sums Flow from link output matched by link
        ' name.
        Dim LinkInflowSQL As String = " SELECT TimeSteps.TSIndex, Format([TSDate],'MMMYY') AS INSTNAM, MF_SFR_RoutingInfo.ColPosFile1, Sum(([Flow]*1233.48184*[DivOrInflow])/(Day([EndDate]))) AS Surf_In_cmd" + _
            " FROM (SELECT * FROM MF_SFR_RoutingInfo IN '" + SqlText(TextBoxGeoDB) + "') AS MF_SFR_RoutingInfo INNER JOIN ((SELECT * FROM TimeSteps IN  '" + SqlText(ModsimOutputDB) + _
            "') AS TimeSteps INNER JOIN ((SELECT * FROM LinksOutput IN '" + SqlText(ModsimOutputDB) + "') AS LinksOutput INNER JOIN (SELECT * FROM LinksInfo IN '" + SqlText(ModsimOutputDB) + _
            "') AS LinksInfo ON LinksOutput.LNumber = LinksInfo.LNumber) ON TimeSteps.TSIndex = LinksOutput.TSIndex) ON MF_SFR_RoutingInfo.Mod_Name = LinksInfo.LName "
        LinkInflowSQL += " GROUP BY TimeSteps.TSIndex, Format([TSDate],'MMMYY'),"
        LinkInflowSQL += " MF_SFR_RoutingInfo.ColPosFile1, MF_SFR_RoutingInfo.Basin"
        LinkInflowSQL = LinkInflowSQL + " HAVING (((MF_SFR_RoutingInfo.Basin)='" + SqlText(Basin) + "'));"

        ' The diversion rows replace any existing MF_SFR_DiversionInflowTS table, and the link
        ' rows are appended to it, so the crosstab sees both sources.
        Dim DivInflowTbl As DataTable = dbUtils.GetTableFromDB(DivInflowSQL, "MF_SFR_DiversionInflowTS", False)
        dbUtils.DeleteExistingTables("MF_SFR_DiversionInflowTS")
        dbUtils.CreateTableInDB(DivInflowTbl)
        dbUtils.InsertValuesInDBTable(DivInflowTbl)
        Dim LinkInflowTbl As DataTable = dbUtils.GetTableFromDB(LinkInflowSQL, "MF_SFR_DiversionInflowTS", False)
        dbUtils.InsertValuesInDBTable(LinkInflowTbl)

        ' Pivots the combined inflows into one row per TSIndex and label, with one column per
        ' ColPosFile1 value. Those column names are read back as integers.
        Dim CrossTabSQL As String = " TRANSFORM Sum(MF_SFR_DiversionInflowTS.Surf_In_cmd) AS SumOfSurf_In_cmd"
        CrossTabSQL += " SELECT MF_SFR_DiversionInflowTS.TSIndex, MF_SFR_DiversionInflowTS.INSTNAM"
        CrossTabSQL += " FROM(MF_SFR_DiversionInflowTS)"
        CrossTabSQL += " GROUP BY MF_SFR_DiversionInflowTS.TSIndex, MF_SFR_DiversionInflowTS.INSTNAM"
        CrossTabSQL += " PIVOT MF_SFR_DiversionInflowTS.ColPosFile1;"
        Dim DivInflowCT As DataTable = dbUtils.GetTableFromDB(CrossTabSQL, "walker_MF_DivInflowTS_CT", False)

        Dim ResultInstants(CInt(TimeSteps)) As String
        Dim TimeSteps_Basin(CInt(TimeSteps), BasinIndex_Final) As Single
        ' TSIndex is shifted by one, so step 0 lands in row 1. Numbered columns fill flows, and
        ' the TSIndex column fills the label for each step.
        For Each col As DataColumn In DivInflowCT.Columns
            If col.ColumnName <> "TSIndex" And col.ColumnName <> "INSTNAM" Then
                For Each Row As DataRow In DivInflowCT.Rows
                    TimeSteps_Basin(CInt(Row.Item("TSIndex") + 1), CInt(col.ColumnName)) = CSng(Row.Item(col.ColumnName))
                Next
            ElseIf col.ColumnName = "TSIndex" Then
                For Each Row As DataRow In DivInflowCT.Rows
                    ResultInstants(CInt(Row.Item("TSIndex") + 1)) = CStr(Row.Item("INSTNAM"))
                Next
            End If
        Next

        ' Crosstab column j is moved to segment index BasinIndex_Initial + j - 1; with NumBS = 4,
        ' column 1 goes to segment 5. Boundary segments start at zero here.
        Dim QDs_1(CInt(TimeSteps), BasinIndex_Final) As Single
        For i = 1 To CInt(TimeSteps)
            j = 0
            For x = BasinIndex_Initial To BasinIndex_Final
                j = j + 1
                QDs_1(i, x) = TimeSteps_Basin(i, j)
            Next x
        Next i

        ' When the scenario's temporary table exists, it is used and a warning is raised.
        ' Otherwise the table named with an underscore and the scenario is used.
        Dim MF_MS_FastReturnTScurr As String = "MF_MS_FastReturnsTS" + scenarioName + "_TempTbl"
        Dim strsql As String
        If dbUtils.TableExist(MF_MS_FastReturnTScurr) = False Then  'if the current results table does not exist then use previous
            MF_MS_FastReturnTScurr = "MF_MS_FastReturnsTS_" + scenarioName
        Else
            RaiseEvent msgOut(vbCrLf + "       !!WARNING Incomplete Water Balance was found.  Using previous Fast response table !!!!" + vbCrLf)
        End If

        ' Crosstab of runoff per time step, converted by the factor and divided by the
        ' day-of-month of EndDate. Rows are matched on date and on DEM_NAME to DITCHORDER,
        ' filtered to the basin, and pivoted by COLNUM.
        strsql = "TRANSFORM Sum([" + MF_MS_FastReturnTScurr + "].[RUNOFF_AF]*1233.48184/Day([EndDate])) AS SumOfRUNOFF_cmd"
        strsql = strsql + " SELECT TimeSteps.TSIndex"
        strsql = strsql + " FROM ((SELECT * FROM TimeSteps IN '" + SqlText(ModsimOutputDB) + "') AS TimeSteps INNER JOIN (" + _
            MF_MS_FastReturnTScurr + " INNER JOIN MF_SFR_FastRetColInfo ON " + MF_MS_FastReturnTScurr + ".DEM_NAME = MF_SFR_FastRetColInfo.DITCHORDER) " + _
            "ON TimeSteps.TSDate = " + MF_MS_FastReturnTScurr + ".Date)"
        strsql = strsql + " WHERE(((" + MF_MS_FastReturnTScurr + ".BASIN) = '" + SqlText(Basin) + "'))"
        strsql = strsql + " GROUP BY TimeSteps.TSIndex"
        strsql = strsql + " PIVOT MF_SFR_FastRetColInfo.COLNUM;"

        Dim MF_FastRetTS As DataTable = dbUtils.GetTableFromDB(strsql, "MF_FastRetTS", False)

        ' Inner bound of 10 limits each return column to at most 10 weighted targets.
        Dim SumQandVB(MF_FastRetTS.Columns.Count, 10) As Single
        Dim QUs3(MF_FastRetTS.Columns.Count, 10) As Single
        Dim DiBasinCol(MF_FastRetTS.Columns.Count) As Integer
        Dim TSIndex_temp, ColIndex_File As Integer
        Dim dkey, dvalue, avalue As Integer
        ' One return.dat block is read per pivoted column, with TSIndex excluded by the minus one.
        ' Each block is a line with a leading value and a count n, then n lines of weight and
        ' target segment index. Block i is paired with the column named i, so blocks must follow
        ' COLNUM order.
        For i = 1 To MF_FastRetTS.Columns.Count - 1
            '! READ IN RETURN FILE BASIN DATA
            ReadLine = objStreamReader2.ReadLine()
            line = ReadLine

            lineStrSplit = line.Split(" "c, ControlChars.Tab)

            TSIndex_temp = CInt(lineStrSplit(0))
            DiBasinCol(i) = CInt(lineStrSplit(1))
            For avalue = 1 To DiBasinCol(i)

                ReadLine = objStreamReader2.ReadLine()
                line = ReadLine

                lineStrSplit = line.Split(" "c, ControlChars.Tab)

                SumQandVB(i, avalue) = CSng(lineStrSplit(0))
                QUs3(i, avalue) = CSng(lineStrSplit(1))
            Next
        Next

        Dim FastRetTS_Arr(MF_FastRetTS.Columns.Count, CInt(TimeSteps)) As Single
        For Each col As DataColumn In MF_FastRetTS.Columns
            If col.ColumnName <> "TSIndex" Then
                For Each Row As DataRow In MF_FastRetTS.Rows
                    ' Stored by column number and by TSIndex plus one, matching the one-based step
                    ' rows used for QDs_1.
                    FastRetTS_Arr(CInt(col.ColumnName), CInt(Row.Item("TSIndex") + 1)) = CSng(Row.Item(col.ColumnName))
                Next
            End If
        Next

        ' Adds weight times runoff to each target segment. If column 2 lists (0.4, 7) and (0.6, 8)
        ' and its runoff at step 3 is 100, segment 7 gains 40 and segment 8 gains 60 at step 3.
        For dkey = 1 To CInt(TimeSteps)
            For dvalue = 1 To MF_FastRetTS.Columns.Count
                For avalue = 1 To DiBasinCol(dvalue)
                    ColIndex_File = CInt(QUs3(dvalue, avalue))
                    QDs_1(dkey, ColIndex_File) = QDs_1(dkey, ColIndex_File) + SumQandVB(dvalue, avalue) * FastRetTS_Arr(dvalue, dkey)
                Next avalue
            Next dvalue
        Next dkey

        ' The boundary descriptor is written back with the NumBS that controls the loop below.
        Newline = ReturnFilePath.ToString() + " " + ColSep + " " + BasinTable.ToString() + " " + NumBS.ToString() + " " + BSindex.ToString() + " " + Observed.ToString()
        objStreamWriter.WriteLine(Newline)

        ' For each time step, the step label is followed by three lines per boundary segment: ids
        ' with flow and constants, then the upstream and downstream properties.
        For dkey = 1 To CInt(TimeSteps)
            objStreamWriter.WriteLine(ResultInstants(dkey).ToString())
            For j = 1 To NumBS
                'write out stream segment info
                objStreamWriter.WriteLine(SegNum(j).ToString() + " " + ICalc(j).ToString() + " " + OutSeg(j).ToString() + " " + UpSeg(j).ToString() + " " + QDs_1(dkey, j).ToString() + " " + Runoff.ToString() + " " + ETSW.ToString() + " " + PPTSW.ToString() + " " + RoughCh.ToString())
                objStreamWriter.WriteLine(HCond1(j).ToString() + " " + Thick1(j).ToString() + " " + ElevUp(j).ToString() + " " + Width1(j).ToString())
                objStreamWriter.WriteLine(HCond2(j).ToString() + " " + Thick2(j).ToString() + " " + ElevDn(j).ToString() + " " + Width2(j).ToString())
            Next
        Next

        ' Basin descriptor written back before the basin section.
        Newline = BasinName.ToString() + " " + ColSep + " " + BasinTable.ToString() + " " + NumBasinRCH.ToString() + " " + RSindex.ToString() + " " + TimeSteps.ToString()
        objStreamWriter.WriteLine(Newline)

        ' For each time step, every basin segment gets ids with DiBasin and flow, two lines of
        ' three values, then three lines of DiBasin values each. Each value is followed by a
        ' space.
        For dkey = 1 To CInt(TimeSteps)
            objStreamWriter.WriteLine(ResultInstants(dkey).ToString())
            For j = BasinIndex_Initial To BasinIndex_Final
                'write out stream segment info
                objStreamWriter.WriteLine(SegNum(j).ToString() + " " + ICalc(j).ToString() + " " + OutSeg(j).ToString() + " " + UpSeg(j).ToString() + " " + DiBasin(j).ToString() + " " + QDs_1(dkey, j).ToString() + " " + Runoff.ToString() + " " + ETSW.ToString() + " " + PPTSW.ToString() + " " + RoughCh.ToString())
                BasinIndex = DiBasin(j)
                objStreamWriter.WriteLine(HCond1(j).ToString() + " " + Thick1(j).ToString() + " " + ElevUp(j).ToString())
                objStreamWriter.WriteLine(HCond2(j).ToString() + " " + Thick2(j).ToString() + " " + ElevDn(j).ToString())
                For i = 1 To BasinIndex
                    objStreamWriter.Write(ReadArrQArr(j, i).ToString() + " ")
                Next i
                objStreamWriter.WriteLine()
                For i = 1 To BasinIndex
                    objStreamWriter.Write(QDs0(j, i).ToString() + " ")
                Next i
                objStreamWriter.WriteLine()
                For i = 1 To BasinIndex
                    objStreamWriter.Write(QDs1(j, i).ToString() + " ")
                Next i
                objStreamWriter.WriteLine()
            Next
        Next

        ' After both sections, each time step gets a record of three zero ids and 2. It is
        ' followed by drain and river lines carrying that step's label.
        Dim BSID As Integer = 0
        Dim GRSN As Integer = 2
        Dim QBar1_VB As String = "ALL_DRN"
        Dim RIV1_VB As String = "RIVER"
        For i = 1 To CInt(TimeSteps)
            'write out boundary supply info
            objStreamWriter.WriteLine(BSID.ToString() + " " + BSID.ToString() + " " + BSID.ToString() + " " + GRSN.ToString())
            objStreamWriter.WriteLine(QBar1_VB + " " + ResultInstants(i).ToString())
            objStreamWriter.WriteLine(RIV1_VB + " " + ResultInstants(i).ToString())
        Next
        ' All three files are closed only here, so nothing is released if an earlier step throws.
        objStreamReader1.Close()
        objStreamReader2.Close()
        objStreamWriter.Close()
    End Sub

End Class
