' A Windows form that reads MODFLOW flow output for one or both basins and loads the non-zero cell
' values into a new Access debug database. It then builds summary queries from that data.
' GenerateMODFLOWDebug drives the work: for each checked basin, WriteBasinMODFLOWoutput calls
' ModflowOutputRead to load the file into the shared modflow field, then writes rows to a
' temporary CSV. After the CSV is closed, it is imported as a table named after the active run
' file. Queries saved in the same database then sum that table per basin and per stress period.
Imports System.IO
Imports Melvorix.GEODSS.ANNGeoInputs


Public Class MODFLOWOutput
    ''' <summary>
    ''' Supplies the workspace folders, the run ID and the active MODSIM file name used for every
    ''' path and table name.
    ''' </summary>
    Private m_prefs As ALVEROPreferences
    ''' <summary>
    ''' Carries progress and error text to listeners, including messages forwarded from the MODFLOW
    ''' reader.
    ''' </summary>
    Public Event MsgOut(ByVal msg As String)

    Public Sub New(ByVal prefs As ALVEROPreferences)
        ' This call is required by the designer.
        InitializeComponent()
        m_prefs = prefs
        LabelActiveRun.Text = Path.GetFileNameWithoutExtension(m_prefs.GetActiveMODSIMFile)

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Setting DialogResult closes a form shown with ShowDialog; no output is generated by this
    ''' handler.
    ''' </summary>
    Private Sub ButtonGenAnalysis_Click(sender As Object, e As EventArgs) Handles ButtonGenAnalysis.Click


        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Public Sub GenerateMODFLOWDebug()
        Dim debugDBname As String = m_prefs.WBWorkSpace & "\MODFLOW_Debug_" & m_prefs.runID & ".mdb"

        If Not IO.Directory.Exists(m_prefs.WBWorkSpace) Then
            IO.Directory.CreateDirectory(m_prefs.WBWorkSpace)
        End If

        ' A database left by an earlier call with the same run ID is removed, so each call builds
        ' its tables in a new database.
        If IO.File.Exists(debugDBname) Then IO.File.Delete(debugDBname)
        If Not File.Exists(debugDBname) Then
            ' On failure a message is raised and nothing more is done.
            If Not HRUBalanceGUI.CreateAccessDatabase(debugDBname) Then
                RaiseEvent MsgOut("  ** Failed to create MODFLOW debug Database ** " & vbNewLine & _
                                  debugDBname)
                Exit Sub
            End If
        End If
        Dim dbUtils As New MyDBUtils(debugDBname, False)

        ' The table name goes into SQL in brackets, so a file name with spaces or hyphens, or one
        ' that starts with a digit, is a valid name.
        Dim tableName As String = "[" & Path.GetFileNameWithoutExtension(m_prefs.GetActiveMODSIMFile) & "]"
        ' The CSV sits in the workspace folder because the import query reads it through the text
        ' driver from that folder.
        Dim tempMODFLOWSummary As String = m_prefs.WBWorkSpace & "\tempMODFLOW.csv"

        Dim writer As New StreamWriter(tempMODFLOWSummary, False)

        ' Finally closes, and so flushes, the writer even if reading a basin fails, before the
        ' file is imported.
        Try
            ToolStripStatusLabel1.Text = "Reading smith MODFLOW output file ..."

            Me.Refresh()

            ' With HDR=Yes in the import, these header names become the column names of the
            ' imported table.
            writer.WriteLine("TS, row, col, Recharge, Pumps, Wells, ET, LakeSeep, RiverLeak, GHeads,Storage, Basin")
            ' This zero row with basin None is always written, so the imported table has a TS 0
            ' row even when no basin is checked.
            writer.WriteLine("0,0,0,0.000,0.000,0.000,0.000,0.000,0.000,0.000,0.000,None")

            If CheckBoxSmith.Checked Then
                WriteBasinMODFLOWoutput(writer, "smith")
            End If

            ' The progress bar is reset before the second basin is read.
            Me.ToolStripProgressBar1.Value = 0

            ToolStripStatusLabel1.Text = "Reading Mason MODFLOW output file ..."
            Me.Refresh()
            If CheckBoxMason.Checked Then
                WriteBasinMODFLOWoutput(writer, "mason")
            End If
        Finally
            writer.Close()
        End Try

        ToolStripStatusLabel1.Text = "Importing MODFLOW output to DB ..."
        Me.Refresh()

        ' Jet's text driver reads tempMODFLOW.csv, with "#" standing in for the dot, from the
        ' workspace folder given in the connect string.
        Dim Query As String = "SELECT * INTO " & tableName & " FROM [tempMODFLOW#CSV] IN '" & _
                    "'  'text;database=" & m_prefs.WBWorkSpace & "\;FMT=Delimited;HDR=Yes'"

        ' SELECT INTO creates the table, so any table of that name must be dropped first.
        dbUtils.DeleteExistingTables(Path.GetFileNameWithoutExtension(m_prefs.GetActiveMODSIMFile))
        dbUtils.ExecuteQuery(Query, False)

        IO.File.Delete(m_prefs.WBWorkSpace & "\tempMODFLOW.csv")

        ' Each cell row is joined to GIS sub-polygons by grid row and column, and each flux is
        ' weighted by Shape_AreaPadj/100/100. For example, Recharge 0.5 on an area of 20000 gives
        ' 0.5*20000/100/100 = 1.
        If CheckBoxMason.Checked Then
            Query = "SELECT " & tableName & ".Basin, " & tableName & ".TS, " & _
                "[0100_MASMF_U_SME_U_HRU_SubPolys].DITCHASSIG, Sum(" & _
                "[Recharge]*[Shape_AreaPadj]/100/100) AS Recharge_m3"
            Query &= " , Sum([Wells]*[Shape_AreaPadj]/100/100) AS Pumping_m3, " & _
                "Sum([LakeSeep]*[Shape_AreaPadj]/100/100) AS LakeSeep_M3"
            Query &= " FROM (SELECT * FROM 0100_MASMF_U_SME_U_HRU_SubPolys IN '" & _
                m_prefs.WBWorkSpace & "\GISDB_Debug.mdb') AS 0100_MASMF_U_SME_U_HRU_SubPolys "

            Query &= " INNER JOIN " & tableName & " ON ([0100_MASMF_U_SME_U_HRU_SubPolys].Row" & _
                " = " & tableName & ".row) AND ([0100_MASMF_U_SME_U_HRU_SubPolys].Col = " & _
                tableName & ".col)"
            Query &= " GROUP BY " & tableName & ".Basin, " & tableName & _
                ".TS, [0100_MASMF_U_SME_U_HRU_SubPolys].DITCHASSIG"
            ' Both basins share one imported table, so HAVING keeps only this basin's rows.
            Query &= " HAVING (((" & tableName & ".Basin)='mason'));"

            HRUBalanceGUI.CreateUpdateQueryinDB(dbUtils, Query, _
                                                "masonSummary_" & m_prefs.runID)
        End If

        If CheckBoxSmith.Checked Then

            Query = "SELECT " & tableName & ".Basin, " & tableName & ".TS, " & _
                "[0100_MASMF_U_SME_U_HRU_SubPolys].DITCHASSIG, Sum(" & _
                "[Recharge]*[Shape_AreaPadj]/100/100) AS Recharge_m3"
            Query &= " , Sum([Wells]*[Shape_AreaPadj]/100/100) AS Pumping_m3, " & _
                "Sum([LakeSeep]*[Shape_AreaPadj]/100/100) AS LakeSeep_M3"
            Query &= " FROM (SELECT * FROM 0100_MASMF_U_SME_U_HRU_SubPolys IN '" & _
                m_prefs.WBWorkSpace & "\GISDB_Debug.mdb') AS 0100_MASMF_U_SME_U_HRU_SubPolys "

            ' This basin joins on the Row_1 and Col_1 fields of the GIS table instead of Row and
            ' Col.
            Query &= " INNER JOIN " & tableName & " ON ([0100_MASMF_U_SME_U_HRU_SubPolys].Row_1" & _
                " = " & tableName & ".row) AND ([0100_MASMF_U_SME_U_HRU_SubPolys].Col_1 = " & _
                tableName & ".col)"
            Query &= " GROUP BY " & tableName & ".Basin, " & tableName & _
                ".TS, [0100_MASMF_U_SME_U_HRU_SubPolys].DITCHASSIG"
            Query &= " HAVING (((" & tableName & ".Basin)='smith'));"

            HRUBalanceGUI.CreateUpdateQueryinDB(dbUtils, Query, _
                                                "smithSummary_" & m_prefs.runID)
        End If

        ' Totals span all basins per time step, including the TS 0 placeholder row; this query
        ' name has no run ID.
        Query = "SELECT " & tableName & ".TS, Sum(" & tableName & ".Recharge) AS SumOfRecharge, Sum(" & tableName & ".Pumps) AS SumOfPumps, "
        Query &= " Sum(" & tableName & ".Wells) AS SumOfWells, Sum(" & tableName & ".LakeSeep) AS SumOfLakeSeep"
        Query &= " FROM " & tableName & ""
        Query &= " GROUP BY " & tableName & ".TS;"
        HRUBalanceGUI.CreateUpdateQueryinDB(dbUtils, Query, "CCFSummaryByStressPeriod")

        ToolStripStatusLabel1.Text = "Done."
        Me.ToolStripProgressBar1.Value = 0

        MessageBox.Show("Done")
    End Sub

    ''' <summary>
    ''' Cells are walked row by row. A cell number is NumColumns*(row-1)+col, so with 50 columns,
    ''' row 3 column 4 is cell 104. numRows is NumCells/NumColumns converted to Integer, so an
    ''' inexact quotient is rounded.
    ''' </summary>
    Private Sub WriteBasinMODFLOWoutput(ByRef writer As StreamWriter, ByVal basin As String)
        ModflowOutputRead(basin)

        Dim numRows As Integer = modflow.NumCells / modflow.NumColumns

        Dim totalRecharge As Single

        For timestep = 1 To modflow.NumTS
            totalRecharge = 0.0
            For row = 1 To numRows
                For col = 1 To modflow.NumColumns

                    Dim cellNum As Integer = modflow.NumColumns * (row - 1) + col

                    Dim rechFlux As Single = modflow.RechFluxValue(timestep, cellNum, 0, False)
                    Dim pumpFlux As Single = modflow.PumpFluxValue(timestep, cellNum, 0, False)
                    Dim wellsFlux As Single = modflow.WellsFluxValue(timestep, cellNum, 0, False)
                    ' The Wells column holds well flux minus pump flux; for example, wells -3 and
                    ' pumps -1 give -2.
                    Dim wellsFluxAdj As Single = wellsFlux - pumpFlux
                    Dim ETFlux As Single = modflow.ETFluxValue(timestep, cellNum, 0, False)
                    Dim lakeFlux As Single = modflow.LakeSeepFluxValue(timestep, cellNum, 0, False)
                    Dim riverFlux As Single = modflow.RiverFluxValue(timestep, cellNum, 0, False)
                    Dim ghFlux As Single = modflow.CellGHeadsValue(timestep, cellNum, 0, False)

                    Dim thisStorage As Single = modflow.CellStorage(timestep, cellNum, 0, False)

                    ' Sizes are summed, so only a cell whose every flux is zero is left out.
                    Dim MODFLOWsum As Single = Math.Abs(rechFlux) + Math.Abs(pumpFlux) + Math.Abs(wellsFluxAdj) + Math.Abs(ETFlux) + Math.Abs(lakeFlux) + Math.Abs(riverFlux) + Math.Abs(ghFlux) + Math.Abs(thisStorage)

                    If MODFLOWsum <> 0.0 Then
                        writer.WriteLine(timestep & "," & row & "," & col & "," & _
                                         rechFlux & "," & pumpFlux & "," & wellsFluxAdj & "," & _
                                         ETFlux & "," & lakeFlux & "," & riverFlux & "," & _
                                         ghFlux & "," & thisStorage & "," & basin)
                        totalRecharge += rechFlux
                    End If
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Replaced on each basin read; WriteBasinMODFLOWoutput reads its counts and values only after
    ''' ModflowOutputRead has loaded it.
    ''' </summary>
    Private WithEvents modflow As MODFLOWUtil
    ''' <summary>
    ''' Builds the path as MODFLOWWorkSpace\basin\file; the smith basin's file name carries its
    ''' basin prefix.
    ''' </summary>
    Private Sub ModflowOutputRead(ByVal basin As String)
        Dim modflowOutput As String

        Dim defaultOUtput As String = "tr9606"
        If basin = "smith" Then defaultOUtput = "smithtr9606"

        modflowOutput = m_prefs.MODFLOWWorkSpace & "\" & basin & "\" & defaultOUtput
        modflow = New MODFLOWUtil()
        ' Each new reader gets its messages routed through OnModflowMessage to MsgOut.
        AddHandler modflow.MessageOut, AddressOf OnModflowMessage

        ' The file name must be assigned before MODFLOWReadFlowData6 reads the flow data.
        modflow.AssignFileName(modflowOutput, True)
        RaiseEvent MsgOut("   Reading: " & modflowOutput)

        modflow.MODFLOWReadFlowData6()
    End Sub

    ''' <summary>
    ''' Relays reader messages unchanged, so callers need only handle MsgOut.
    ''' </summary>
    Private Sub OnModflowMessage(ByVal msg As String)
        RaiseEvent MsgOut(msg)
    End Sub

End Class
