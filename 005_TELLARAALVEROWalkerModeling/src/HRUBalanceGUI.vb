''' <summary>
''' The HRU water-balance dialog. The balance reads the run's output database (DEMOutput: the water
''' delivered to each ditch's demand node), and from WBWorkSpace\GISDB_Debug.mdb the HRU sub-polygons
''' 0100_MASMF_U_SME_U_HRU_SubPolys (DITCHASSIG: the ditch, Shape_AreaPadj: area in m², Row/Col: the
''' Mason cell, Row_1/Col_1: the Smith cell, RunoffFrac: the share of a surplus that runs off) and
''' the crop need HRU_IWR (Year, Month, IWR in m/day).
''' </summary>
Public Class HRUBalanceGUI
    Private m_Prefs As ALVEROPreferences
    Private m_ScnName As String
    Private m_Iteration As Boolean

    Public WB_ITERATIONREADY As Boolean = False

    Public Event onMessageOUT(ByVal msg As String)

    ''' <summary>
    ''' Model cells are 100 m squares, as MODFLOWOutput's summaries take them (area / 100 / 100).
    ''' </summary>
    Private Const CellArea As Double = 100.0 * 100.0

    Public Sub New(ByVal prefs As ALVEROPreferences, ByVal scenarioName As String, ByVal iteration As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Prefs = prefs
        m_ScnName = scenarioName
        m_Iteration = iteration
        TextBoxMODSIMFile.Text = m_Prefs.GetActiveMODSIMFile()
        RadioButtonIWRAvg.Checked = CStr(m_Prefs.GetGeneralInfoRow("Default IWR Avg")) = "True"
        RadioButtonIWRYear.Checked = Not RadioButtonIWRAvg.Checked
        GetRCHFileMason()
        GetRCHFileSmith()
        ' Opened from its button the dialog stays open after OK to show the run's messages.
        If Not iteration Then OK_Button.DialogResult = DialogResult.None
    End Sub

    Public Shared Function CreateAccessDatabase(ByVal DatabaseFullPath As String) As Boolean
        Return Controller.CreateAccessDatabase(DatabaseFullPath)
    End Function

    Public Shared Sub CreateUpdateQueryinDB(ByVal m_db As MyDBUtils, ByVal query As String, ByVal queryName As String)
        Controller.CreateUpdateQueryinDB(m_db, query, queryName)
    End Sub

    ''' <summary>
    ''' The fast returns of the last balance become the inflows of the network's 'FR_' nodes: node
    ''' FR_x gets the runoff of ditch x in each time step (0 where there is none).
    ''' </summary>
    Public Sub LoadFastReturns(ByVal MODSIMFile As String)
        Dim geoDB As New MyDBUtils(m_Prefs.GetGeneralInfoRow("GeoMODSIM DB FIle"), False)
        Dim returns As DataTable = geoDB.GetTableFromDB("SELECT * FROM MF_MS_FastReturnsTS_" & m_ScnName, "FastReturns")
        Dim model As Model = ModelingMain.ReadNetwork(MODSIMFile)
        Dim stepOf As New Dictionary(Of Date, Integer)
        For ts As Integer = 0 To model.NumberOfTimeSteps - 1
            stepOf(model.StepDate(ts)) = ts
        Next
        For Each node As Melvorix.Modsim.ModsimModel.Node In model.Nodes_All
            If Not node.name.StartsWith("FR_") Then Continue For
            Dim runoff(model.NumberOfTimeSteps - 1) As Double
            For Each row As DataRow In returns.Rows
                If CStr(row("DEM_NAME")) = node.name.Substring(3) AndAlso stepOf.ContainsKey(CDate(row("Date"))) Then
                    runoff(stepOf(CDate(row("Date")))) += CDbl(row("RUNOFF_AF"))
                End If
            Next
            MODFLOWGUI2.SetSeries(model, node.m.inflow, runoff)
        Next
        ModelingMain.WriteNetwork(model, MODSIMFile)
    End Sub

    Public Sub LoadMODSIMFile(ByVal MODSIMFile As String)
        TextBoxMODSIMFile.Text = MODSIMFile
        CheckBoxMODSIMReady.Checked = IO.File.Exists(MODSIMFile.Replace(".xy", "OUTPUT.mdb"))
        If Not CheckBoxMODSIMReady.Checked Then RaiseEvent onMessageOUT("  **** ERROR *****   No MODSIM output for " & MODSIMFile)
    End Sub

    Public Sub GetRCHFileMason()
        TextBoxModflowFile.Text = MODFLOWGUI2.ModelFile(m_Prefs, "Mason") & ".rch"
    End Sub

    Public Sub GetRCHFileSmith()
        TextBoxModflow_2File.Text = MODFLOWGUI2.ModelFile(m_Prefs, "Smith") & ".rch"
    End Sub

    ''' <summary>
    ''' Per time step the water delivered to a ditch is spread over its sub-polygons by area. A
    ''' polygon's surplus over its crop need (IWR × area) runs off by RunoffFrac as a fast return and
    ''' recharges its cell with the rest; a deficit is pumped from the cell. Recharge (m/day) and
    ''' pumping (m³/day) are written to each basin's recharge and well files, the fast returns (acre-feet
    ''' per step) to MF_MS_FastReturnsTS_&lt;Scenario&gt; in the GeoMODSIM database.
    ''' </summary>
    Public Sub WATERBALANCEITERATION(ByVal MODSIMFile As String)
        Dim output As New MyDBUtils(MODSIMFile.Replace(".xy", "OUTPUT.mdb"), False)
        Dim steps() As DataRow = output.GetTableFromDB("SELECT * FROM TimeSteps", "TimeSteps").Select("", "TSIndex")
        Dim nodes As DataTable = output.GetTableFromDB("SELECT * FROM NodesInfo", "NodesInfo")
        Dim delivered As New Dictionary(Of String, Double)
        For Each row As DataRow In output.GetTableFromDB("SELECT * FROM DEMOutput", "DEMOutput").Rows
            delivered(CStr(nodes.Select("NNumber = " & CStr(row("NNo")))(0)("NName")) & "|" & CStr(row("TSIndex"))) = CDbl(row("Surf_In"))
        Next
        Dim gisDB As New MyDBUtils(m_Prefs.WBWorkSpace & "\GISDB_Debug.mdb", False)
        Dim polys As DataTable = gisDB.GetTableFromDB("SELECT * FROM 0100_MASMF_U_SME_U_HRU_SubPolys", "HRU_SubPolys")
        Dim iwr As DataTable = gisDB.GetTableFromDB("SELECT * FROM HRU_IWR", "HRU_IWR")
        Dim ditchArea As New Dictionary(Of String, Double)
        For Each poly As DataRow In polys.Rows
            If Not ditchArea.ContainsKey(CStr(poly("DITCHASSIG"))) Then ditchArea(CStr(poly("DITCHASSIG"))) = 0
            ditchArea(CStr(poly("DITCHASSIG"))) += CDbl(poly("Shape_AreaPadj"))
        Next

        Dim fastReturns As New DataTable("MF_MS_FastReturnsTS_" & m_ScnName)
        fastReturns.Columns.Add("DEM_NAME", GetType(String))
        fastReturns.Columns.Add("Date", GetType(Date))
        fastReturns.Columns.Add("BASIN", GetType(String))
        fastReturns.Columns.Add("RUNOFF_AF", GetType(Double))
        Dim basins(,) As String = {{"Mason", TextBoxModflowFile.Text, "Row", "Col"}, {"Smith", TextBoxModflow_2File.Text, "Row_1", "Col_1"}}
        For b As Integer = 0 To 1
            RaiseEvent onMessageOUT("     Water balance " & basins(b, 0) & ": " & basins(b, 1))
            Dim grid As New MODFLOWUtil()
            grid.AssignFileName(basins(b, 1), True)
            grid.GetRowColFromRchFile()
            Dim ncol As Integer = grid.NumColumns
            Dim nrow As Integer = grid.NumCells \ ncol
            Dim wells As New List(Of DataTable)
            Dim inputs As New MODFLOWInputs(basins(b, 1), m_ScnName)
            For Each stepRow As DataRow In steps
                Dim days As Integer = CDate(stepRow("EndDate")).Day
                Dim need As Double = CropNeed(iwr, CDate(stepRow("TSDate")))
                Dim rch(nrow, ncol) As Double
                Dim pumping As New DataTable("SuppPumping")
                pumping.Columns.Add("Row_1", GetType(Integer))
                pumping.Columns.Add("Col_1", GetType(Integer))
                pumping.Columns.Add("SumOfActualPumping_cmd", GetType(Double))
                pumping.PrimaryKey = New DataColumn() {pumping.Columns(0), pumping.Columns(1)}
                For Each poly As DataRow In polys.Rows
                    If IsDBNull(poly(basins(b, 2))) OrElse CInt(poly(basins(b, 2))) < 1 Then Continue For
                    Dim row As Integer = CInt(poly(basins(b, 2))), col As Integer = CInt(poly(basins(b, 3)))
                    Dim ditch As String = CStr(poly("DITCHASSIG"))
                    Dim area As Double = CDbl(poly("Shape_AreaPadj"))
                    Dim water As Double = 0
                    If delivered.ContainsKey(ditch & "|" & CStr(stepRow("TSIndex"))) Then
                        water = delivered(ditch & "|" & CStr(stepRow("TSIndex"))) * MODFLOWGUI2.M3PerAF / days * area / ditchArea(ditch)
                    End If
                    Dim surplus As Double = water - need * area
                    If surplus >= 0 Then
                        Dim runoff As Double = surplus * CDbl(poly("RunoffFrac"))
                        rch(row, col) += (surplus - runoff) / CellArea
                        AddFastReturn(fastReturns, ditch, CDate(stepRow("TSDate")), basins(b, 0), runoff * days / MODFLOWGUI2.M3PerAF)
                    Else
                        Dim cell As DataRow = pumping.Rows.Find(New Object() {row, col})
                        If cell Is Nothing Then cell = pumping.Rows.Add(row, col, 0.0)
                        cell("SumOfActualPumping_cmd") = CDbl(cell("SumOfActualPumping_cmd")) + surplus
                    End If
                Next
                inputs.BuildRchFile(CInt(stepRow("TSIndex")) + 1, nrow, ncol, rch, basins(b, 1))
                wells.Add(pumping)
            Next
            ' The well file's header: the most wells of a step, and the budget unit of the recharge file.
            Dim maxWells As Integer = 0
            For Each pumping As DataTable In wells
                maxWells = Math.Max(maxWells, pumping.Rows.Count)
            Next
            Dim noRecharge As New DataTable("MBR")
            For Each name As String In New String() {"LAYER", "ROW", "COL", "RCH"}
                noRecharge.Columns.Add(name)
            Next
            Dim noLeakage As New DataTable("DitchLeak")
            For Each name As String In New String() {"LAYER", "ROW", "COL", "CellLeakage"}
                noLeakage.Columns.Add(name)
            Next
            Dim header As String = String.Format("{0,10}{1,10}", maxWells, 40)
            For ts As Integer = 0 To wells.Count - 1
                inputs.BuildWelFiles(ts, noRecharge, wells(ts), noLeakage, header)
            Next
        Next

        Dim geoDB As New MyDBUtils(m_Prefs.GetGeneralInfoRow("GeoMODSIM DB FIle"), False)
        geoDB.DeleteExistingTables(fastReturns.TableName)
        geoDB.CreateTableInDB(fastReturns)
        geoDB.InsertValuesInDBTable(fastReturns)
        RaiseEvent onMessageOUT("     Fast returns: " & fastReturns.Rows.Count & " rows in " & fastReturns.TableName)
    End Sub

    ''' <summary>
    ''' The crop need (m/day) in the month of the date: that year's, or with Average IWR checked the
    ''' mean of all years.
    ''' </summary>
    Private Function CropNeed(ByVal iwr As DataTable, ByVal stepDate As Date) As Double
        Dim total As Double = 0, count As Integer = 0
        For Each row As DataRow In iwr.Rows
            If CInt(row("Month")) = stepDate.Month AndAlso (RadioButtonIWRAvg.Checked OrElse CInt(row("Year")) = stepDate.Year) Then
                total += CDbl(row("IWR"))
                count += 1
            End If
        Next
        If count = 0 Then Throw New InvalidOperationException("HRU_IWR has no crop need for " & stepDate.ToString("yyyy-MM"))
        Return total / count
    End Function

    Private Shared Sub AddFastReturn(ByVal returns As DataTable, ByVal ditch As String, ByVal stepDate As Date, ByVal basin As String, ByVal af As Double)
        For Each row As DataRow In returns.Rows
            If CStr(row("DEM_NAME")) = ditch AndAlso CDate(row("Date")) = stepDate AndAlso CStr(row("BASIN")) = basin Then
                row("RUNOFF_AF") = CDbl(row("RUNOFF_AF")) + af
                Return
            End If
        Next
        returns.Rows.Add(ditch, stepDate, basin, af)
    End Sub

    ''' <summary>
    ''' Writes each basin's stream-routing file from its recharge file's folder (MODFLOWInputs.ExecuteSFR).
    ''' </summary>
    Public Sub WATERBALANCEITERATIONSFR()
        Dim basins(,) As String = {{"Mason", TextBoxModflowFile.Text}, {"Smith", TextBoxModflow_2File.Text}}
        For b As Integer = 0 To 1
            RaiseEvent onMessageOUT("     SFR file " & basins(b, 0) & ": " & basins(b, 1).Replace(".rch", ".sfr"))
            Dim inputs As New MODFLOWInputs(basins(b, 1), m_ScnName)
            AddHandler inputs.msgOut, AddressOf OnInputsMessage
            inputs.ExecuteSFR(TextBoxMODSIMFile.Text, m_Prefs.GetGeneralInfoRow("GeoMODSIM DB FIle"), basins(b, 0))
        Next
    End Sub

    Private Sub OnInputsMessage(ByVal msg As String)
        RaiseEvent onMessageOUT(msg)
    End Sub

    ''' <summary>
    ''' In a run OK only marks the dialog ready. Opened from its button it runs the balance on the
    ''' network in the box.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        WB_ITERATIONREADY = True
        If m_Iteration Then Return
        Try
            LoadMODSIMFile(TextBoxMODSIMFile.Text)
            If CheckBoxMODSIMReady.Checked Then WATERBALANCEITERATION(TextBoxMODSIMFile.Text)
        Catch ex As Exception
            RaiseEvent onMessageOUT("  **** ERROR *****   " & ex.Message)
        End Try
    End Sub

    Private Sub ShowMessage(ByVal msg As String) Handles Me.onMessageOUT
        If Not TextBoxLog.IsHandleCreated OrElse TextBoxLog.InvokeRequired Then Return
        TextBoxLog.AppendText(msg & vbCrLf)
    End Sub

End Class
