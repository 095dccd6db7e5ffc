' Reads a layered grid flow model's binary cell-by-cell budget file (.CCF) into per-step arrays,
' one per budget term, and answers flux and mass queries for single cells or for sets of cells.
' AssignFileName must run first, because every reader builds its path from FileNameBase.
' MODFLOWGeneralInfo or MODFLOWReadFlowData6 then set the grid size and step count that the
' concentration reader, the river-cell reader and the recharge reader and writer depend on. Mass
' values multiply stored fluxes by concentrations from MODFLOWReadConcentrationDataBIN, passing a
' validity flag through shared state, and ComputeAgregate totals both over a set of DataRows. The
' recharge methods load a text .RCH file into editable collections and keep its other lines, so
' MODFLOWRechargeWrite can rebuild the file.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.IO
Imports libsim

''' <summary>
''' One instance holds one model run's data. Each read method starts its data afresh rather than
''' merging it with what an earlier call stored.
''' </summary>
Public Class MODFLOWUtil
    ''' <summary>
    ''' Step count. MODFLOWGeneralInfo stores a file-size ratio that can be fractional, while
    ''' MODFLOWReadFlowData6 and GetRowColFromRchFile store a whole step number. NumTS truncates it.
    ''' Zero means no reader has run yet, and the recharge methods test for that.
    ''' </summary>
    Private Kstps As Double
    Private Kper As Integer
    ''' <summary>
    ''' Grid width and height. Cells are numbered row by row as (row - 1) * Ncol + column, from 1 to
    ''' Nrow * Ncol.
    ''' </summary>
    Private Ncol As Integer
    Private Nrow As Integer
    ''' <summary>
    ''' Every layer-0 sum loops over this count. MODFLOWReadFlowData6 stores it as a positive number
    ''' after negating the value found in the file.
    ''' </summary>
    Public Nlay As Integer 'added on 10/26/2009, NLay needed for diagnostics

    ''' <summary>
    ''' As MODFLOWReadFlowData6 fills them, each term array holds one element per record step
    ''' number. Each element is a flat Single array of Nlay * Nrow * Ncol + 1 values, in which layer
    ''' L, cell c sits at (L - 1) * Nrow * Ncol + c. Steps without a record of that term stay
    ''' Nothing.
    ''' </summary>
    Private WellsFluxVals() As Object 'Integer
    ''' <summary>
    ''' Filled together with WellsFluxVals from the same well records, but it holds withdrawals
    ''' only.
    ''' </summary>
    Private PumpFluxVals() As Object 'Integer
    ''' <summary>
    ''' Written by both the stream-leakage and the river-leakage records, so a step holding both
    ''' keeps whichever record came later in the file.
    ''' </summary>
    Public RiverFluxVals() As Object  'Integer
    Private RechFluxVals() As Object 'Integer
    Private ETFluxVals() As Object 'Integer
    Private DrainFluxVals() As Object 'Integer
    ''' <summary>
    ''' Three levels deep: Concentration(step)(layer)(cell), per layer whatever the version flag
    ''' says. ComputeAgregate tests it for Nothing to decide whether masses are computed at all.
    ''' </summary>
    Private Concentration() As Object
    Private StorageVals() As Object
    Private GHeadsFluxVals() As Object
    Private LakeSeepFluxVals() As Object
    ''' <summary>
    ''' MODFLOWReadFlowData6 declares its own local of this name, so the recharge layer indicators
    ''' it reads are not kept here.
    ''' </summary>
    Private activeCells() As Object

    ''' <summary>
    ''' The key is the river cell number as text, and the value is the layer of the first entry read
    ''' for that cell.
    ''' </summary>
    Private RivCellsLayer As Collection 'Loaded from a file  RowCol=Layer
    ''' <summary>
    ''' Distinct river cell numbers in the order they were read, reached 1-based through the default
    ''' property.
    ''' </summary>
    Private RivCells As Collection 'Loaded from a file
    ''' <summary>
    ''' Directory plus base name without extension, set by AssignFileName. The readers append .CCF,
    ''' 40.CCF, .RCH, .RIV or .DIS to it.
    ''' </summary>
    Private FileNameBase As String
    ''' <summary>
    ''' Full path of the binary concentration file. The caller must set it before calling
    ''' MODFLOWReadConcentrationDataBIN.
    ''' </summary>
    Public conFileName As String
    ''' <summary>
    ''' Lines of the .RCH file in order. "T&lt;step&gt;" markers stand where an internal array's
    ''' values were, and MODFLOWRechargeWrite replays the lines in this order.
    ''' </summary>
    Private RechargeFile As Collection
    ''' <summary>
    ''' One Collection of Nrow * Ncol values per step, in row order. RechChangeValue edits these
    ''' collections and MODFLOWRechargeWrite consumes them.
    ''' </summary>
    Private RechargeValues As Collection
    Private ETValues As Collection
    Public RiverCellsAvailable As Boolean = False
    ''' <summary>
    ''' Set in AssignFileName. It chooses the flat layer layout in CalcFlux and the rule that
    ''' derives FileNameBase.
    ''' </summary>
    Private MODFLOWVer2k As Boolean

    ''' <summary>
    ''' MODFLOWGeneralInfo and MODFLOWReadConcentrationDataBIN report a missing file through
    ''' MessageOut instead of throwing. The progress events carry a step count and then one tick per
    ''' step.
    ''' </summary>
    Public Event ShowProgressBar(ByVal msg As String, ByVal noTS As Integer)
    Public Event StepProgressBar()
    Public Event MessageOut(ByVal msg As String)

    ''' <summary>
    ''' Selects which budget term ComputeAgregate totals.
    ''' </summary>
    Public Enum MODFLOWDataType
        WellsFlux
        RiverFlux
        RechFlux
        ETFlux
        DrainFlux
        Concentration
        Storage
        GHeads
    End Enum

    ''' <summary>
    ''' RivCells stays Nothing until MODFLOWRiverCells has run.
    ''' </summary>
    Public ReadOnly Property RiverCellsNumber() As Integer
        Get
            Return RivCells.Count
        End Get
    End Property

    ''' <summary>
    ''' Default property, so obj(i) returns the i-th distinct river cell number, counted from 1 as
    ''' Collection items are.
    ''' </summary>
    Default Public ReadOnly Property RiverCells(ByVal Index As Integer) As Object
        Get
            Return RivCells.Item(Index)
        End Get
    End Property
    ''' <summary>
    ''' Takes the cell number as a string key: RiverCellsLayer("57") gives the layer stored for cell
    ''' 57.
    ''' </summary>
    Public ReadOnly Property RiverCellsLayer(ByVal Index As String) As Object
        Get
            Return RivCellsLayer.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Reads one cell's value for one step. Layer 0 sums layers 1..Nlay, and negOnly limits that
    ''' sum to negative terms; any other layer returns that layer's value with no sign filter. In
    ''' the version 2000 layout with Nrow 3 and Ncol 4, cell 5 in layer 2 is read at index (2 - 1) *
    ''' 12 + 5 = 17. Otherwise the element is indexed by step, then layer, then cell.
    ''' </summary>
    Private Function CalcFlux(ByRef m_Values As Object, ByVal TimeStep As Integer, ByVal CellNum As Integer, ByVal layer As Integer, ByVal negOnly As Boolean) As Single
        Dim i As Integer, flux As Single
        CalcFlux = 0 'Initialize to zero

        ' Element 1 serves as the test for whether the array was loaded at all. Nothing there
        ' returns 0 for any step.
        If m_Values(1) Is Nothing Then Exit Function

        If layer = 0 Then   'Discharge specified in layer 0 sum for all values, else use the layer specified
            For i = 1 To Nlay
                flux = 0
                If MODFLOWVer2k Then
                    flux = m_Values(TimeStep)((i - 1) * (Nrow * Ncol) + CellNum)
                Else
                    flux = m_Values(TimeStep)(i)(CellNum)
                End If
                ' With negOnly, layer values -2, 3 and -1 sum to -3; without it, they sum to 0.
                If (negOnly And flux < 0) Or Not negOnly Then CalcFlux += flux
            Next
        Else    'Return values for the layer requested
            If MODFLOWVer2k Then
                CalcFlux = m_Values(TimeStep)((layer - 1) * (Nrow * Ncol) + CellNum)
            Else
                CalcFlux = m_Values(TimeStep)(layer)(CellNum)
            End If
        End If
    End Function

    ''' <summary>
    ''' The flux wrappers pass outOnly on as negOnly, so it only affects layer-0 sums.
    ''' </summary>
    Public ReadOnly Property RiverFluxValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0, Optional ByVal outOnly As Boolean = False) As Single
        Get
            RiverFluxValue = CalcFlux(RiverFluxVals, TimeStep, CellNum, layer, outOnly)
        End Get
    End Property

    Public ReadOnly Property LakeSeepFluxValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0, Optional ByVal outOnly As Boolean = False) As Single
        Get
            LakeSeepFluxValue = CalcFlux(LakeSeepFluxVals, TimeStep, CellNum, layer, outOnly)
        End Get
    End Property

    Public ReadOnly Property RechFluxValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0, Optional ByVal outOnly As Boolean = False) As Single
        Get
            RechFluxValue = CalcFlux(RechFluxVals, TimeStep, CellNum, layer, outOnly)
        End Get
    End Property

    Public ReadOnly Property ETFluxValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0, Optional ByVal outOnly As Boolean = False) As Single
        Get
            ETFluxValue = CalcFlux(ETFluxVals, TimeStep, CellNum, layer, outOnly)
        End Get
    End Property

    Public ReadOnly Property WellsFluxValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0, Optional ByVal outOnly As Boolean = False) As Single
        Get
            WellsFluxValue = CalcFlux(WellsFluxVals, TimeStep, CellNum, layer, outOnly)
        End Get
    End Property

    Public ReadOnly Property PumpFluxValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0, Optional ByVal outOnly As Boolean = False) As Single
        Get
            PumpFluxValue = CalcFlux(PumpFluxVals, TimeStep, CellNum, layer, outOnly)
        End Get
    End Property

    Public ReadOnly Property DrainFluxValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0, Optional ByVal outOnly As Boolean = False) As Single
        Get
            Try
                DrainFluxValue = 0
                ' A step without a drain record returns 0. The Catch also returns 0 for any
                ' exception, such as a step beyond the array.
                If Not DrainFluxVals(TimeStep) Is Nothing Then
                    DrainFluxValue = CalcFlux(DrainFluxVals, TimeStep, CellNum, layer, outOnly)
                End If
            Catch ex As Exception
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Result flag of the most recent ConcentrationValue call; it is false when that value came out
    ''' negative.
    ''' </summary>
    Dim validConc As Boolean
    ''' <summary>
    ''' Returns a layer's concentration, or for layer 0 the mean of the layers whose value is not
    ''' -999. Layers holding 2, -999 and 4 give (2 + 4) / 2 = 3, and if every layer is -999 the
    ''' result stays 0. The flag it sets is read by CalcMass right after each call, so the call and
    ''' that check must stay together.
    ''' </summary>
    Public ReadOnly Property ConcentrationValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0) As Object
        Get
            validConc = True
            If layer = 0 Then   'Discharge specified in layer 0 sum for all values, else use the layer specified
                ConcentrationValue = 0
                Dim cont As Integer = 0
                For i As Integer = 1 To Nlay
                    Dim cone As Single = Concentration(TimeStep)(i)(CellNum)
                    If cone <> -999 Then
                        ConcentrationValue += cone
                        cont += 1
                    End If
                Next
                If cont > 0 Then ConcentrationValue /= cont

            Else    'Return values for the layer requested
                ConcentrationValue = Concentration(TimeStep)(layer)(CellNum)
            End If
            ' A negative result, including a single requested layer that holds -999, marks the
            ' value invalid.
            If ConcentrationValue < 0 Then validConc = False
        End Get
    End Property

    Public ReadOnly Property CellStorage(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0, Optional ByVal outOnly As Boolean = False) As Single
        Get
            CellStorage = CalcFlux(StorageVals, TimeStep, CellNum, layer, outOnly)
        End Get
    End Property
    Public ReadOnly Property CellGHeadsValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0, Optional ByVal outOnly As Boolean = False) As Single
        Get
            CellGHeadsValue = CalcFlux(GHeadsFluxVals, TimeStep, CellNum, layer, outOnly)
        End Get
    End Property
    'This functions are similar to the two above but instead of returning the flux value it returns the mass value
    Private Function CalcMass(ByRef m_Values As Object, ByVal TimeStep As Integer, ByVal CellNum As Integer, ByVal layer As Integer, Optional ByVal DrainVOL As Boolean = False) As Object
        ' Mass is flux times concentration, and only outflows (negative flux) with a valid
        ' concentration count. Layer 0 sums over all layers, each using its own concentration.
        ' Layer -1 returns at the first layer that qualifies. Each layer's flux is read through
        ' CalcFlux, which knows the version 2000 flat layout.
        CalcMass = 0
        Dim i As Integer, flux As Single, conc As Single


        If layer = 0 Or layer = -1 Then   'Discharge specified in layer 0 sum for all values, else use the layer specified
            For i = 1 To Nlay
                flux = 0
                ' The concentration is read before the flux so that validConc below belongs to
                ' this layer. Reading any other concentration in between would overwrite the flag.
                conc = ConcentrationValue(TimeStep, CellNum, i)
                flux = CalcFlux(m_Values, TimeStep, CellNum, i, False)
                If validConc And flux < 0 Then
                    CalcMass += flux * conc
                    If layer = -1 Then Return CalcMass
                End If
            Next
        Else    'Return values for the layer requested

            ' For a specific layer the concentration is that layer's own. With DrainVOL, the
            ' outflows of all layers are each multiplied by this one concentration: drain fluxes
            ' -3 and -1 with concentration 2 give -8. Without DrainVOL, the layer's flux is used
            ' whatever its sign.
            conc = ConcentrationValue(TimeStep, CellNum, layer)
            If validConc Then
                If DrainVOL Then
                    For i = 1 To Nlay
                        Dim flux2 As Single = CalcFlux(m_Values, TimeStep, CellNum, i, False)
                        If validConc And flux2 < 0 Then
                            CalcMass += flux2 * conc
                        End If
                    Next
                Else
                    CalcMass = CalcFlux(m_Values, TimeStep, CellNum, layer, False) * conc
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Mass properties return Object so that the Nothing from DrainMassValue can pass through. Only
    ''' drains use DrainVOL.
    ''' </summary>
    Public ReadOnly Property RiverMassValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0) As Object
        Get
            RiverMassValue = CalcMass(RiverFluxVals, TimeStep, CellNum, layer)
        End Get
    End Property
    Public ReadOnly Property LakeSeepMassValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0) As Object
        Get
            LakeSeepMassValue = CalcMass(LakeSeepFluxVals, TimeStep, CellNum, layer)
        End Get
    End Property

    Public ReadOnly Property RechMassValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0) As Object
        Get
            RechMassValue = CalcMass(RechFluxVals, TimeStep, CellNum, layer)
        End Get
    End Property

    Public ReadOnly Property ETMassValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0) As Object
        Get
            ETMassValue = CalcMass(ETFluxVals, TimeStep, CellNum, layer)
        End Get
    End Property

    Public ReadOnly Property WellsMassValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0) As Object
        Get
            WellsMassValue = CalcMass(WellsFluxVals, TimeStep, CellNum, layer)
        End Get
    End Property

    Public ReadOnly Property DrainMassValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0) As Object
        Get
            Try
                DrainMassValue = 0
                ' When an exception is caught the result is Nothing, which a Single target such as
                ' ComputeAgregate's Concen receives as 0.
                If Not DrainFluxVals(TimeStep) Is Nothing Then DrainMassValue = CalcMass(DrainFluxVals, TimeStep, CellNum, layer, True)
            Catch ex As Exception
                DrainMassValue = Nothing
            End Try
        End Get

    End Property

    Public ReadOnly Property CellGHeadsMassValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0) As Object
        Get
            CellGHeadsMassValue = CalcMass(GHeadsFluxVals, TimeStep, CellNum, layer)
        End Get
    End Property

    Public ReadOnly Property CellStorageMassValue(ByVal TimeStep As Integer, ByVal CellNum As Integer, Optional ByVal layer As Integer = 0) As Object
        Get
            CellStorageMassValue = CalcMass(StorageVals, TimeStep, CellNum, layer)
        End Get
    End Property

    ''' <summary>
    ''' Cells in one layer. A flat term array holds Nlay times this many values plus slot 0.
    ''' </summary>
    Public ReadOnly Property NumCells() As Integer
        Get
            Return Nrow * Ncol
        End Get
    End Property

    Public ReadOnly Property NumTS() As Integer
        Get
            ' Truncates Kstps, so a size ratio of 10.6 gives 10.
            Return Int(Kstps)
        End Get
    End Property
    Public ReadOnly Property NumColumns() As Integer
        Get
            Return Ncol
        End Get
    End Property

    'Change Rain Values
    Public Sub RechChangeValue(ByRef TimeStep As Integer, ByRef CellNum As Integer, ByRef value As Double)
        Dim tmpCol As Collection
        ' Collection items come back by reference, so the edit lands in the stored step
        ' collection. The ByRef arguments are never changed.
        tmpCol = RechargeValues(TimeStep)
        tmpCol.Remove(CellNum)
        ' After the removal, a CellNum one past the end means the removed item was the last one,
        ' and Before cannot point past the end, so the value is appended. Otherwise it is inserted
        ' before the item that slid into CellNum's place: changing item 3 of 5 puts the new value
        ' back at position 3.
        If CellNum = tmpCol.Count + 1 Then
            tmpCol.Add(value)
        Else
            tmpCol.Add(value, , CellNum)
        End If
        tmpCol = Nothing
    End Sub
    Public Sub ClearRechVals()
        ' RechargeFile is left as it is, so MODFLOWRechargeRead must run again before
        ' MODFLOWRechargeWrite.
        RechargeValues = New Collection
    End Sub

    Public Sub ClearFluxVals()
        ' ReDim to -1 makes each term array empty, so no step remains. Concentrations and river
        ' cells are not touched.
        ReDim WellsFluxVals(-1) : ReDim PumpFluxVals(-1) : ReDim RiverFluxVals(-1) : ReDim LakeSeepFluxVals(-1)
        ReDim RechFluxVals(-1) : ReDim ETFluxVals(-1) : ReDim DrainFluxVals(-1) : ReDim StorageVals(-1)
        ReDim GHeadsFluxVals(-1)
    End Sub

    Public Sub FluxQuery(ByRef QTS As Integer, ByRef QRow As Integer, ByRef QCol As Integer)
        Dim CellNum As Integer
        ' Row 2, column 3 with Ncol 10 gives cell 13. Each array below is indexed by this number
        ' alone, which in the flat layout is layer 1.
        CellNum = (QRow - 1) * Ncol + QCol
        System.Diagnostics.Debug.Indent()
        System.Diagnostics.Debug.Write("Cell Number: " & CellNum & "/n")
        System.Diagnostics.Debug.Write(" River Rech:  " & RiverFluxVals(QTS)(CellNum) & "/n")
        System.Diagnostics.Debug.Write(" Lake Seepage:  " & LakeSeepFluxVals(QTS)(CellNum) & "/n")
        System.Diagnostics.Debug.Write("Rech: " & RechFluxVals(QTS)(CellNum) & "/n")
        System.Diagnostics.Debug.Write("Wells: " & WellsFluxVals(QTS)(CellNum) & "/n")
        System.Diagnostics.Debug.Write("ET: " & ETFluxVals(QTS)(CellNum) & "/n")
        System.Diagnostics.Debug.Write("GenHed: " & DrainFluxVals(QTS)(CellNum) & "/n")
        System.Diagnostics.Debug.Unindent()
    End Sub


    Public Sub AssignFileName(ByRef FileNameWPath As String, ByVal VER2K As Boolean)
        ' The flag is kept for CalcFlux as well as being used for the name rule below.
        MODFLOWVer2k = VER2K
        If VER2K Then
            ' "D:\run\basin.ccf" gives the base "D:\run\basin".
            FileNameBase = System.IO.Path.GetDirectoryName(FileNameWPath) & "\" & System.IO.Path.GetFileNameWithoutExtension(FileNameWPath)
        Else
            ' Everything from the first "40" in the file name onward is dropped. "basin40.ccf"
            ' gives the base "basin", which MODFLOWGeneralInfo turns back into "basin40.CCF".
            FileNameBase = System.IO.Path.GetDirectoryName(FileNameWPath) & "\" & Split(System.IO.Path.GetFileNameWithoutExtension(FileNameWPath), "40")(0)
        End If
    End Sub

    ''' <summary>
    ''' Reads only the first record header to get the grid size, then estimates the step count from
    ''' the file length. The estimate assumes each step takes ten full-grid blocks of 4-byte values
    ''' plus 520 bytes. Nlay 2, Nrow 10 and Ncol 10 give 8520 bytes per step, so an 85200-byte file
    ''' gives 10 steps. A missing file leaves the previous sizes unchanged.
    ''' </summary>
    Public Sub MODFLOWGeneralInfo()
        Dim Kstp As Integer
        Dim Fline As String
        Dim FileNameCF As String
        Dim CF As IO.FileStream 'Binary file stream
        Dim sR As IO.BinaryReader
        Dim FlowDataType As String = New String(" ", 16)
        Dim FileLen As Long, FileLenExp As Long
        Dim dummy_int As Integer
        Dim stressPeriod As Integer

        ' MODFLOWReadFlowData6 appends .CCF to the same base, whereas this appends 40.CCF.
        FileNameCF = FileNameBase & "40.CCF"

        Dim FN As Integer = FreeFile()

        Debug.WriteLine("{0} already exists!", FileNameCF)

        If Not File.Exists(FileNameCF) Then
            RaiseEvent MessageOut("File " & FileNameCF & " doesn't exist")
            RaiseEvent MessageOut(" MODFLOW Output inizialization FAILED")
        Else
            CF = New FileStream(FileNameCF, FileMode.Open)
            Try
            sR = New IO.BinaryReader(CF)
            Kstp = 1

            dummy_int = sR.ReadInt32()
            stressPeriod = sR.ReadInt32()
            dummy_int = sR.ReadInt32()
            FlowDataType = New String(sR.ReadChars(16))
            Ncol = sR.ReadInt32()
            Nrow = sR.ReadInt32()
            Nlay = sR.ReadInt32()
            dummy_int = sR.ReadInt32()
            'Here we are going to calculate the number of timeSteps
            'fist calculate length of file
            FileLen = CF.Length
            'Calculate expected length of one time Step
            FileLenExp = (10 * Nlay * Nrow * Ncol * 4) + 520
            'second calculate number of time steps
            Kstps = FileLen / FileLenExp
            Finally
            ' The Finally closes the file whether or not one of the reads above throws.
            CF.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Works only on local collections. t receives 2, the second item of the first nested
    ''' collection, and no field changes.
    ''' </summary>
    Public Sub MODFLOWRecharge() 'Test recharge method
        Dim t As Integer
        Dim RechargeVals As New Collection
        Dim CellN As New Collection
        CellN.Add(1)
        CellN.Add(2)
        RechargeVals.Add(CellN)
        t = RechargeVals.Item(1).Item(2)
    End Sub

    ''' <summary>
    ''' Reads the river cell list as tokens through ReadFromFile. It fills RivCells with distinct
    ''' cell numbers and RivCellsLayer with each cell's layer, and defaults to the base name plus
    ''' .RIV.
    ''' </summary>
    Public Sub MODFLOWRiverCells(Optional ByVal Filename2 As String = "")
        Dim CellRow, CellCol, CellLayer, FN, L, I, NumVarRead As Integer
        Dim RivCellNum As Integer, OpenFile As String, CellsRead() As Integer = {0, 0, 0}
        Dim Delims = ","
        Dim B As String, SkipFirstColumn As String
        Dim isnew As Boolean
        If Filename2 = "" Then OpenFile = FileNameBase & ".RIV" Else OpenFile = Filename2

        RivCells = New Collection
        RivCellsLayer = New Collection

        ' The message does not stop the read. With Ncol 0 each cell number comes out as just its
        ' column.
        If Ncol = 0 Then MsgBox("The number of Columns is 0, read first the flows to obtain the Number of columns", MsgBoxStyle.Critical)
        FN = FreeFile()
        FileOpen(FN, OpenFile, OpenMode.Input)
        Try
        ' The first token is the entry count, and the next two tokens are skipped.
        NumVarRead = ReadFromFile(FN)

        B = ReadFromFile(FN) 'First Columns are  rch,row,column and concentration
        B = ReadFromFile(FN)
        For I = 1 To NumVarRead
            ' Each entry is six tokens: layer, row and column, then three that are read and
            ' dropped. Row 3, column 5 with Ncol 20 gives cell 45.
            CellsRead(0) = ReadFromFile(FN)
            CellsRead(1) = ReadFromFile(FN)
            CellsRead(2) = ReadFromFile(FN)
            B = ReadFromFile(FN)
            B = ReadFromFile(FN)
            B = ReadFromFile(FN)
            CellLayer = CellsRead(0) : CellRow = CellsRead(1) : CellCol = CellsRead(2)
            RivCellNum = (CellRow - 1) * Ncol + CellCol
            ' isnew is set when the number is already listed, and only numbers not seen before are
            ' added. A cell therefore keeps the layer of its first entry, and the key stays
            ' unique, as Collection.Add requires.
            isnew = False
            For L = 1 To RivCells.Count
                If RiverCells(L) = RivCellNum Then isnew = True : Exit For
            Next

            If Not isnew Then
                RivCells.Add(RivCellNum)
                RivCellsLayer.Add(CellLayer, RivCellNum.ToString)
            End If
        Next
        Finally
        FileClose(FN)
        End Try
        ' Set only when no exception escaped the read.
        RiverCellsAvailable = True
    End Sub

    ''' <summary>
    ''' Returns the next token: it skips delimiters, then collects characters until a delimiter or
    ''' the end of the file. For input "  12.5, abc" the first call returns "12.5" and consumes the
    ''' comma, and the next call returns "abc". A file holding only delimiters yields an empty
    ''' string.
    ''' </summary>
    Public Function ReadFromFile(ByRef Handle As Integer) As String 'This function reads values separated by delimiters
        Dim stringtemp As String
        Dim found As Boolean
        ReadFromFile = ""
        stringtemp = ""
        found = False
        While (Not found) And (EOF(Handle) = False)
            stringtemp = InputString(Handle, 1)
            If Not Is_Delimiter(stringtemp) Then found = True
        End While
        If EOF(Handle) = False Then
            While (Is_Delimiter(stringtemp) = False) And (EOF(Handle) = False)
                ReadFromFile = ReadFromFile & stringtemp
                stringtemp = InputString(Handle, 1)
            End While
        End If
        ' The last character of a file that ends without a delimiter still belongs to the token.
        If Not Is_Delimiter(stringtemp) Then ReadFromFile = ReadFromFile & stringtemp
    End Function

    ''' <summary>
    ''' A character is part of a token when IsNumeric accepts it, when it is an ASCII letter, or
    ''' when it is one of - + . _. Everything else, such as spaces, commas and line breaks,
    ''' separates tokens.
    ''' </summary>
    Public Function Is_Delimiter(ByRef char_Renamed As String) As Boolean
        If Not (IsNumeric(char_Renamed) Or char_Renamed = "a" Or char_Renamed = "b" Or char_Renamed = "c" Or _
            char_Renamed = "d" Or char_Renamed = "e" Or char_Renamed = "f" Or char_Renamed = "g" Or char_Renamed = "h" Or _
            char_Renamed = "i" Or char_Renamed = "j" Or char_Renamed = "k" Or char_Renamed = "l" Or char_Renamed = "m" Or _
            char_Renamed = "n" Or char_Renamed = "o" Or char_Renamed = "p" Or char_Renamed = "q" Or char_Renamed = "r" Or _
            char_Renamed = "s" Or char_Renamed = "t" Or char_Renamed = "u" Or char_Renamed = "v" Or char_Renamed = "w" Or _
            char_Renamed = "x" Or char_Renamed = "y" Or char_Renamed = "z" Or char_Renamed = "A" Or char_Renamed = "B" Or _
            char_Renamed = "C" Or char_Renamed = "D" Or char_Renamed = "E" Or char_Renamed = "F" Or char_Renamed = "G" Or _
            char_Renamed = "H" Or char_Renamed = "I" Or char_Renamed = "J" Or char_Renamed = "K" Or char_Renamed = "L" Or _
            char_Renamed = "M" Or char_Renamed = "N" Or char_Renamed = "O" Or char_Renamed = "P" Or char_Renamed = "Q" Or _
            char_Renamed = "R" Or char_Renamed = "S" Or char_Renamed = "T" Or char_Renamed = "U" Or char_Renamed = "V" Or _
            char_Renamed = "W" Or char_Renamed = "X" Or char_Renamed = "Y" Or char_Renamed = "Z" Or _
            char_Renamed = "-" Or char_Renamed = "+" Or char_Renamed = "." Or char_Renamed = "_") Then
            Is_Delimiter = True
        Else
            Is_Delimiter = False
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the .RCH file from RechargeFile, writing each step's values from RechargeValues
    ''' where a marker stands.
    ''' </summary>
    Public Sub MODFLOWRechargeWrite()
        Dim CellRow, CellCol, CellNO, FN, L, T, tsNum, nextval As Integer
        Dim Line, TSInfo As String, OpenFile As String
        Dim CellTmpCol As Collection

        OpenFile = FileNameBase & ".RCH"

        ' This check covers only the grid and step count. RechargeFile must already hold lines
        ' from MODFLOWRechargeRead.
        If Ncol = 0 Or Kstps = 0 Then
            MsgBox("The number of Columns (Time Steps) is 0, read first the flows to obtain the Number of columns", MsgBoxStyle.Critical)
            Exit Sub
        End If
        FN = FreeFile()
        FileOpen(FN, OpenFile, OpenMode.Output)

        T = RechargeFile.Count
        For L = 1 To T               'Reading the info Line by Line
            ' Only lines starting with "T" are step markers. The marker "T4" takes its values from
            ' RechargeValues(4).
            If Mid(RechargeFile(L), 1, 1) = "T" Then
                TSInfo = RechargeFile(L)
                tsNum = Right(TSInfo, Len(TSInfo) - 1)
                CellTmpCol = New Collection
                CellTmpCol = RechargeValues(tsNum)
                For CellRow = 1 To Nrow
                    Line = ""
                    nextval = 0
                    For CellCol = 1 To Ncol
                        CellNO = (CellRow - 1) * Ncol + CellCol
                        nextval = nextval + 1
                        ' Ten values go on each output line, and every grid row starts a new line,
                        ' so Ncol 23 writes lines of 10, 10 and 3 values.
                        If nextval > 10 Then
                            PrintLine(FN, Line)
                            Line = ""
                            nextval = 1
                        End If

                        Line = Line & Format(CellTmpCol(1), "0.000000000000000E+000 ")
                        ' Values are taken from the front and removed, so writing empties that
                        ' step's collection. A second write needs the values read again.
                        CellTmpCol.Remove(1) 'Clean up collection

                    Next
                    PrintLine(FN, Line)
                Next

            Else 'Line contains general information relateed to the rainfall file
                ' Header lines, constant-array lines and second-array lines are copied as read. A
                ' change made through RechChangeValue to a step that came from a constant array is
                ' therefore not written.
                PrintLine(FN, RechargeFile(L))
            End If
        Next
        FileClose(FN)
    End Sub

    ''' <summary>
    ''' Recovers the grid size from the .DIS file and the step number from the .RCH file when no
    ''' budget file has been read. The first loop stops at the first line starting with INTERNAL.
    ''' </summary>
    Public Sub GetRowColFromRchFile()
        Dim i As Integer
        Dim sReader As New StreamReader(FileNameBase & ".RCH")
        Dim LineRead As String
        Dim StringCutTSnum() As String
        Dim tsNum As Integer
        Do
            LineRead = sReader.ReadLine
            ' The last five characters are taken as the step number and converted on assignment: a
            ' line ending in "   12" gives 12.
            If LineRead.Contains("timestep") = True Then tsNum = LineRead.Substring(LineRead.Length - 5)
        Loop Until LineRead.StartsWith("INTERNAL") = True ' is there as the line is what we want
        LineRead = sReader.ReadLine 'the first line of the first array
        ' A grid row may run over several lines (ten values to a line), so the grid size is taken
        ' from the model's discretization file, whose first data line is NLAY NROW NCOL ...
        StringCutTSnum = Array.Find(File.ReadAllLines(FileNameBase & ".DIS"), Function(l) Not l.StartsWith("#")).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' A first data line "3 40 25 ..." gives Nrow 40 and Ncol 25, from fields 1 and 2 counting
        ' from 0.
        Ncol = StringCutTSnum(2)
        Do
            i += 1
            LineRead = sReader.ReadLine
        Loop Until LineRead Is Nothing OrElse LineRead.Contains("timestep") = True 'Find between following lines existence of a tishmestep
        Nrow = StringCutTSnum(1)
        ' From the line found above to the end of the file, so a file of one or two stress periods
        ' is counted too.
        Do Until LineRead Is Nothing
            If LineRead.Contains("timestep") = True Then
                tsNum = LineRead.Substring(LineRead.Length - 5) 'Save last timeStep as the number of timesteps
            End If
            LineRead = sReader.ReadLine
        Loop
        ' Kstps becomes the step number on the last timestep line in the file, not a count of such
        ' lines.
        Kstps = tsNum
        sReader.Close()

    End Sub
    ''' <summary>
    ''' Parses the recharge file with VB Input calls. It keeps every non-value line in RechargeFile
    ''' and one value collection per step in RechargeValues, so that RechChangeValue and
    ''' MODFLOWRechargeWrite can work on them.
    ''' </summary>
    Public Sub MODFLOWRechargeRead()
        Dim RedValue As Single = 0
        Dim CellRow, CellCol, FN, TimeS As Integer
        Dim RechT0, SpH0, tsNum, SpH As Integer
        Dim TS As Single
        Dim RedString As String
        Dim TmpCol As Collection
        Dim OpenFile As String
        Dim band As Boolean
        OpenFile = FileNameBase & ".RCH"
        'For the recharge file we are assuming that all the recharge is applied at the surface
        'This rule does not check that assumption

        RechargeFile = New Collection
        RechargeValues = New Collection
        ' When the flows have not been read, the grid size falls back to the model's .DIS file and
        ' the step count to the .RCH file itself.
        If Ncol = 0 Or Kstps = 0 Then
            GetRowColFromRchFile() 'Provisional patch
            If Ncol <= 0 Or Kstps <= 0 Then
                MsgBox("The number of Columns (Time Steps) is 0, read first the flows to obtain the Number of columns", MsgBoxStyle.Critical)
                Exit Sub
            End If

        End If
        'Lines contain general information related to the rainfall file
        FN = FreeFile()
        FileOpen(FN, OpenFile, OpenMode.Input)


        TmpCol = New Collection
        Input(FN, RechT0) 'Read first timeStep
        'Changed 9/13/2010 to write the first record
        'First the first line that describes what is under
        Input(FN, SpH0)
        ' The first pair becomes the first output line. RechT0 also decides below whether each
        ' step carries a second array.
        RechargeFile.Add(RechT0 & " " & SpH0)
        For TimeS = 1 To Kstps
            band = True
            Input(FN, tsNum) 'timestep number *notused
            Input(FN, SpH)
            RechargeFile.Add(tsNum & " " & SpH)
            ' A negative flag carries the previous step's values over by adding the same
            ' Collection object again, not a copy. Both step positions share it, so an edit
            ' through either shows in both. If the first step is negative, it gets the empty
            ' collection made before the loop.
            If tsNum < 0 Then
                RechargeValues.Add(TmpCol)
            Else
                RedString = LineInput(FN)
                RechargeFile.Add(RedString)
                TmpCol = New Collection
                ' An "I" header is followed by Nrow * Ncol values in row order. The "T" marker
                ' records where MODFLOWRechargeWrite must put them back.
                If Mid(RedString, 1, 1) = "I" Then
                    For CellRow = 1 To Nrow
                        For CellCol = 1 To Ncol

                            Input(FN, RedValue)
                            TmpCol.Add(RedValue)
                        Next
                    Next
                    RechargeValues.Add(TmpCol)
                    RechargeFile.Add("T" & TimeS)
                ElseIf Mid(RedString, 1, 1) = "C" Then
                    ' The constant is read from character 9 onward, so "CONSTANT    0.001" gives
                    ' 0.001. No marker is added, so only the header line is written back.
                    TS = Mid(RedString, 9, 23)
                    TmpCol = New Collection
                    For CellRow = 1 To Nrow
                        For CellCol = 1 To Ncol
                            TmpCol.Add(TS)
                        Next
                    Next
                    RechargeValues.Add(TmpCol)
                Else
                    MsgBox("There has been an error reading the recharge file, Unexpected string ", MsgBoxStyle.Critical)
                End If
            End If
            ' The second array (the recharge layers) is kept as read: its header line, then one
            ' line of values per row, which MODFLOWRechargeWrite copies back.
            If RechT0 = 2 And SpH > 0 Then
                ' This message appears once for every step that carries a second array.
                MsgBox("Option of the code NOT TESTED, it could generate errors" & Chr(13) & "Check that after finishing this cycle continues right")
                RedString = LineInput(FN)
                RechargeFile.Add(RedString)
                'This block of code needs to be tested
                If Mid(RedString, 1, 1) = "I" Then
                    For CellRow = 1 To Nrow
                        RedString = ""
                        For CellCol = 1 To Ncol
                            Input(FN, RedValue)
                            RedString = RedString & RedValue & " "
                        Next
                        RechargeFile.Add(RedString)
                    Next
                ElseIf Mid(RedString, 1, 1) = "C" Then
                Else
                    MsgBox("There has been an error reading the recharge file, Unexpected string ", MsgBoxStyle.Critical)
                End If
            End If
        Next
        FileClose(FN)
    End Sub
    Public Sub RUN_MODFLOW()
    End Sub

    Private Sub Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' The constructor only runs the empty initializer. Sizes and Kstps stay zero and the
    ''' collections stay Nothing until the read methods fill them.
    ''' </summary>
    Public Sub New()
        Call Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Loads per-layer concentration grids for each step from a binary file. It relies on Kstps,
    ''' Nlay, Nrow and Ncol already set by MODFLOWGeneralInfo or MODFLOWReadFlowData6.
    ''' </summary>
    Public Sub MODFLOWReadConcentrationDataBIN()
        Dim Kstp As Integer, C As Integer, R As Integer, L As Integer
        Dim TransportDataType As String = New String(" ", 16)
        Dim MTF As IO.FileStream
        Dim TmpConcentration() As Object
        Dim sR As IO.BinaryReader
        Dim dummy_int As Integer, ConcentrationInCell As Single
        Dim blockLen As Long, dummy_int2 As Long

        If Not File.Exists(conFileName) Then
            RaiseEvent MessageOut("File " & conFileName & " doesn't exist")
            RaiseEvent MessageOut(" MODFLOW Output inizialization FAILED")
        Else
            MTF = New FileStream(conFileName, FileMode.Open)
            Try
            sR = New BinaryReader(MTF)
            ' One slot per step plus slot 0, which stays Nothing.
            ReDim Concentration(Kstps)

            ReDim TmpConcentration(Nlay)
            Dim ConcData((Nrow * Ncol)) As Single
            RaiseEvent ShowProgressBar("Reading Concentration File.... ", Int(Kstps))
            ' A fixed offset skips the leading bytes. The integer found there is the marker value
            ' that must appear again around every step's block.
            sR.BaseStream.Position = 152
            dummy_int = sR.ReadInt32()
            For Kstp = 1 To Int(Kstps)
                RaiseEvent StepProgressBar()
                ' Skips forward as many bytes as the marker value, then expects to read the marker
                ' again. A mismatch stops the read with a message and leaves later steps Nothing.
                sR.BaseStream.Position = sR.BaseStream.Position + dummy_int
                dummy_int2 = sR.ReadInt32()
                If dummy_int <> dummy_int2 Then
                    MsgBox("The number read from file at time step " & Kstp & Chr(13) & _
                           "is not the expected. There might be and error reading XXXX.ccf file", MsgBoxStyle.Critical)
                    Exit Sub
                End If
                RaiseEvent StepProgressBar()
                blockLen = sR.ReadInt32()
                ReDim ConcData((Nrow * Ncol))
                For L = 1 To Nlay
                    For R = 1 To Nrow
                        For C = 1 To Ncol
                            ConcentrationInCell = sR.ReadSingle()
                            ConcData((R - 1) * Ncol + C) = ConcentrationInCell
                        Next C
                    Next R
                    ' Each layer gets its own copy, and the step gets a copy of the layer list.
                    ' Because every layer slot is replaced with a fresh copy before the next step
                    ' is stored, earlier steps keep their values.
                    TmpConcentration(L) = ConcData.Clone
                Next L
                Concentration(Kstp) = TmpConcentration.Clone

                dummy_int2 = sR.ReadInt32()
                If dummy_int <> dummy_int2 Then
                    MsgBox("The number read from file at time step " & Kstp & Chr(13) & _
                           "is not the expected. There might be and error reading XXXX.ccf file", MsgBoxStyle.Critical)
                    Exit Sub
                End If
                ' Between steps the reader scans forward four bytes at a time until the marker
                ' recurs, which lines it up with the next block. After the last step no scan is
                ' made.
                If (Kstp < Kstps) Then
                    Do
                        dummy_int2 = sR.ReadInt32()
                    Loop Until dummy_int = dummy_int2
                End If
            Next Kstp
            Finally
            MTF.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Totals one budget term over the given rows, each of which supplies a "Cell" number and, when
    ''' origCellArea is passed, a "Shape_Area". Fluxes are summed over all layers. Masses are
    ''' computed only once concentrations are loaded.
    ''' </summary>
    Public Function ComputeAgregate(ByVal m_Cells As System.Data.DataRow(), ByVal TStep As Integer, ByVal m_DataType As MODFLOWDataType, Optional ByVal origCellArea As Collection = Nothing) As Collection
        Dim macell As Integer
        Dim totFactor As Single, VolOut As Single, VolIn As Single, MassIn As Single, MassOut As Single, flux As Single, Concen As Single, masssever As Single

        For macell = 0 To m_Cells.Length - 1
            Concen = 0
            Select Case m_DataType
                Case MODFLOWDataType.WellsFlux
                    flux = WellsFluxValue(TStep, m_Cells(macell)("Cell"), , False)
                    If Not Concentration Is Nothing Then Concen = WellsMassValue(TStep, m_Cells(macell)("Cell"))

                Case MODFLOWDataType.RiverFlux
                    flux = RiverFluxValue(TStep, m_Cells(macell)("Cell"), , False)
                    If Not Concentration Is Nothing Then Concen = RiverMassValue(TStep, m_Cells(macell)("Cell"))
                Case MODFLOWDataType.RechFlux
                    flux = RechFluxValue(TStep, m_Cells(macell)("Cell"), , False)
                    If Not Concentration Is Nothing Then Concen = RechMassValue(TStep, m_Cells(macell)("Cell"))
                Case MODFLOWDataType.ETFlux
                    flux = ETFluxValue(TStep, m_Cells(macell)("Cell"), , False)
                    If Not Concentration Is Nothing Then Concen = ETMassValue(TStep, m_Cells(macell)("Cell"))
                Case MODFLOWDataType.DrainFlux
                    flux = DrainFluxValue(TStep, m_Cells(macell)("Cell"), , False)
                    ' Layer 2 with DrainVOL means the second layer's concentration is applied to
                    ' the drain outflows of every layer.
                    If Not Concentration Is Nothing Then Concen = DrainMassValue(TStep, m_Cells(macell)("Cell"), 2)
                Case MODFLOWDataType.Storage
                    flux = CellStorage(TStep, m_Cells(macell)("Cell"), , False)
                    If Not Concentration Is Nothing Then Concen = CellStorageMassValue(TStep, m_Cells(macell)("Cell"))
                Case MODFLOWDataType.GHeads
                    flux = CellGHeadsValue(TStep, m_Cells(macell)("Cell"), , False)
                    If Not Concentration Is Nothing Then Concen = CellGHeadsMassValue(TStep, m_Cells(macell)("Cell"))
            End Select
            ' When a row's area is smaller than the cell's original area, the flux is scaled by
            ' their ratio: 250 of 1000 gives 0.25, so -8 becomes -2. The mass value is not scaled.
            totFactor = 1
            If Not origCellArea Is Nothing Then
                If m_Cells(macell)("Shape_Area") < origCellArea(m_Cells(macell)("Cell")) Then
                    totFactor = m_Cells(macell)("Shape_Area") / origCellArea(m_Cells(macell)("Cell"))
                End If
            End If
            flux = totFactor * flux
            ' Positive scaled fluxes add to FluxIn, and the rest, zero included, add to FluxOut.
            If flux <> -999 Then
                If flux > 0 Then
                    MassIn = MassIn + flux
                Else
                    MassOut = MassOut + flux
                End If
            End If
            ' Only outflows count here: VolOut sums masses and VolIn sums fluxes. Their ratio is a
            ' flux-weighted concentration. Outflows of -2 with mass -6 and -1 with mass -1 give -7
            ' / -3 = 2.33.
            If Not Concentration Is Nothing Then
                If Concen <> -999 And flux <> -999 Then
                    If flux > 0 Then
                        VolIn += 0
                        MassIn += 0
                    Else
                        VolOut += Concen
                        VolIn += flux
                    End If
                End If
            End If
        Next
        ' Keys are FluxIn, FluxOut, Concentration and MassOut. With no rows, or with no outflow,
        ' Concentration is 0.
        ComputeAgregate = New Collection
        ComputeAgregate.Add(MassIn, "FluxIn")
        ComputeAgregate.Add(MassOut, "FluxOut")
        If VolIn <> 0 Then
            ComputeAgregate.Add(VolOut / VolIn, "Concentration")
        Else
            ComputeAgregate.Add(0, "Concentration")
        End If
        ComputeAgregate.Add(VolOut, "MassOut")
        Return ComputeAgregate
    End Function

    ''' <summary>
    ''' Walks the budget file record by record until its end. Each record header names a term by a
    ''' 16-character label, and the record's grid or cell list goes into that term's array at the
    ''' step number from the header. Sets Ncol, Nrow, Nlay and finally Kstps.
    ''' </summary>
    Public Function MODFLOWReadFlowData6()
        Dim record As Integer = 0, Kstp As Integer
        Dim Nwells As Integer, ICell As Integer
        Dim ncellsRead As Integer, tsRead As Integer
        Dim outunit As String, i As Integer, k As Integer
        Dim L As Integer, Q As Single
        Dim pumpArray() As Single
        Dim Row, Column As Integer
        Dim lyr, rw As Integer
        Dim FileLen As Long 'added to debug 9/13/2010
        Dim ExpectToRead As Single, seepTotal As Single
        Dim dummy_int As Integer, Laytyp As Integer, Layavg As Single, NoBytes As Integer, Ipps As Integer
        Dim ntimes As Integer, nexp As Integer, dum As String 'placeholder variables for unused read data
        Dim FlowDataType As String
        Dim FileNameCF As String = FileNameBase + ".CCF"
        nexp = FreeFile()
        Debug.WriteLine("{0} already exists!", FileNameCF)
        Dim FN As New FileStream(FileNameCF, FileMode.Open)
        Dim sReader As New BinaryReader(FN)
        FileLen = sReader.BaseStream.Length
        ' Each term array starts with two empty slots and is resized with ReDim Preserve to the
        ' record number of every header.
        StorageVals = New Array(1) {}
        WellsFluxVals = New Array(1) {}
        PumpFluxVals = New Array(1) {}
        DrainFluxVals = New Array(1) {}
        RiverFluxVals = New Array(1) {}
        LakeSeepFluxVals = New Array(1) {}
        ETFluxVals = New Array(1) {}
        GHeadsFluxVals = New Array(1) {}
        RechFluxVals = New Array(1) {}
        Dim activeCells(1) As Integer
        Dim flowArray(1) As Single
        Do
            'Here the File Pointer is at the end of previous read time step
            dummy_int = sReader.ReadInt32() 'These variables are used to check if there is a problem reading the time step
            tsRead = record
            ' The second integer of each header is the step index used for every term array. A
            ' change from the previous record advances the progress bar.
            record = sReader.ReadInt32()
            ReDim Preserve StorageVals(record)
            ReDim Preserve WellsFluxVals(record)
            ReDim Preserve PumpFluxVals(record)
            ReDim Preserve DrainFluxVals(record)
            ReDim Preserve RiverFluxVals(record)
            ReDim Preserve LakeSeepFluxVals(record)
            ReDim Preserve ETFluxVals(record)
            ReDim Preserve GHeadsFluxVals(record)
            ReDim Preserve RechFluxVals(record)

            If record <> tsRead Then
                RaiseEvent StepProgressBar()
            End If
            FlowDataType = New String(sReader.ReadChars(16))
            Ncol = sReader.ReadInt32()
            Nrow = sReader.ReadInt32()
            Nlay = sReader.ReadInt32()
            ' The layer count arrives negated in this file, so it is flipped.
            Nlay = Nlay * -1
            ' flowArray still has its starting length of 2 before the first record, so the grids
            ' are sized once. Later records clear indices 1 onward, giving each term a zeroed
            ' grid.
            If flowArray.Length = 2 Then
                ReDim activeCells(Nrow * Ncol)
                ReDim flowArray(Nlay * Nrow * Ncol)
            Else
                Array.Clear(flowArray, 1, flowArray.Length - 1)
            End If
            Laytyp = sReader.ReadInt32()
            Layavg = sReader.ReadSingle()
            ntimes = sReader.ReadInt32()
            Ipps = sReader.ReadInt32()

            ' Headers with type code 5 carry a count followed by that many minus one 16-character
            ' labels, which are skipped. NoBytes keeps its last value in records without code 5,
            ' and the lake-seepage case reads that many values per cell.
            If Laytyp = 5 Then
                NoBytes = sReader.ReadInt32()
                If NoBytes > 1 Then
                    For nexp = 2 To NoBytes
                        dum = New String(sReader.ReadChars(16))
                        Application.DoEvents()
                    Next
                End If
            End If
            'As the information in the ccf is so different, read every possibility

            'Reading Storage Calculates dh/dt for unsteady state simulations

            Select Case FlowDataType
                Case "         STORAGE"
                    For lyr = 1 To Nlay
                        For rw = 1 To Nrow
                            For k = 1 To Ncol
                                Q = sReader.ReadSingle()
                                flowArray((lyr - 1) * (Nrow * Ncol) + (rw - 1) * Ncol + k) = Q
                            Next
                        Next
                    Next
                    ' Every term stores a Clone, so clearing flowArray for the next record does
                    ' not reach stored steps.
                    StorageVals(record) = flowArray.Clone
                    'Reading "   CONSTANT HEAD"
                    'WC and WS are not recorded .CCF file so we just read it to advance the file pointer
                Case "   CONSTANT HEAD"
                    ' The list of cell-value pairs is read only to move past it; nothing is
                    ' stored.
                    ncellsRead = sReader.ReadInt32()
                    For i = 1 To ncellsRead
                        ICell = sReader.ReadInt32()
                        ExpectToRead = sReader.ReadSingle()
                    Next

                    'Reading "FLOW RIGHT FACE "  Conductanse for 2k this is the Sum, on the cell, of the flow through its faces
                    'where none of the faceflows have directions assigned. That is, the flows into the cell from a neighbor are
                    'given as positive, while the flows out of the cell to a neigbor are given as negative.
                Case "FLOW RIGHT FACE "
                    ' Face-flow grids are read and discarded so the file position stays in step
                    ' with the records.
                    For lyr = 1 To Nlay
                        For rw = 1 To Nrow
                            For k = 1 To Ncol
                                Q = sReader.ReadSingle()
                            Next
                        Next
                    Next

                    'Reading "FLOW FRONT FACE "
                Case "FLOW FRONT FACE "
                    For lyr = 1 To Nlay
                        For rw = 1 To Nrow
                            For k = 1 To Ncol
                                Q = sReader.ReadSingle()
                            Next
                        Next
                    Next

                    'Reading "FLOW LOWER FACE "
                Case "FLOW LOWER FACE "
                    For lyr = 1 To Nlay
                        For rw = 1 To Nrow
                            For k = 1 To Ncol
                                Q = sReader.ReadSingle()
                            Next
                        Next
                    Next

                    'Reading Wells
                Case "           WELLS"
                    ncellsRead = sReader.ReadInt32()
                    ReDim pumpArray((Nlay * Nrow * Ncol))

                    For i = 1 To ncellsRead
                        ' Each list entry gives a cell number and a rate. Cells of the second and
                        ' deeper layers are counted on from the first layer's last cell.
                        ICell = sReader.ReadInt32()
                        'Obtaining cell Column:
                        If ICell <= Nrow * Ncol Then
                            L = 1
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        ElseIf (ICell > Nrow * Ncol) And (ICell <= (Nrow * Ncol) * Nlay) Then
                            ' The layer comes from integer division. With 100 cells per layer,
                            ' cell 250 gives (249 \ 100) + 1 = 3 and in-layer cell 50.
                            L = (ICell - 1) \ (Nrow * Ncol) + 1
                            ICell = ICell - (L - 1) * (Nrow * Ncol)
                            ' When the in-layer cell is a multiple of Ncol, Column is 0 and Row is
                            ' one more than the true row. Even so, (Row - 1) * Ncol + Column still
                            ' equals the in-layer cell: 50 with Ncol 10 gives row 6, column 0 and
                            ' offset 50.
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        Else
                            MessageBox.Show("unknown cell number")

                        End If
                        Q = sReader.ReadSingle()
                        ' The zero test and the addition give the same result, so several entries
                        ' for one cell add up.
                        If flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) = 0 Then
                            flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) = Q
                        Else
                            flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) += Q
                        End If
                        If Q < 0 Then
                            ' Only withdrawals go here. They are stored at the in-layer cell
                            ' number, so all layers share a slot.
                            pumpArray(ICell) += Q
                        End If
                    Next 'i

                    WellsFluxVals(record) = flowArray.Clone
                    PumpFluxVals(record) = pumpArray.Clone

                    'Reading "          DRAINS"
                Case "          DRAINS"
                    ncellsRead = sReader.ReadInt32()
                    ' Drain and river-leakage records have two integers before the list, and the
                    ' second is the entry count. Any cell past the first layer is placed in layer
                    ' 2 by subtracting one layer's cells.
                    ncellsRead = sReader.ReadInt32()
                    For i = 1 To ncellsRead
                        ICell = sReader.ReadInt32()
                        If ICell <= Nrow * Ncol Then
                            L = 1
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        ElseIf ICell > Nrow * Ncol Then
                            L = 2
                            ICell = ICell - (Nrow * Ncol)
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        End If
                        Q = sReader.ReadSingle()
                        If flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) = 0 Then
                            flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) = Q
                        Else
                            flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) += Q
                        End If
                    Next i
                    DrainFluxVals(record) = flowArray.Clone

                    'Reading "  STREAM LEAKAGE"
                Case "  STREAM LEAKAGE"
                    ' A single integer gives the count here. The result goes into RiverFluxVals,
                    ' the same array the river-leakage case writes.
                    ncellsRead = sReader.ReadInt32()


                    For i = 1 To ncellsRead
                        ICell = sReader.ReadInt32()

                        If ICell <= Nrow * Ncol Then
                            L = 1
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        ElseIf ICell > Nrow * Ncol Then
                            L = 2
                            ICell = ICell - (Nrow * Ncol)
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        End If
                        Q = sReader.ReadSingle()
                        If flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) = 0 Then
                            flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) = Q
                        Else
                            flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) += Q
                        End If
                    Next 'i

                    RiverFluxVals(record) = flowArray.Clone
                    'Reading "   LAKE  SEEPAGE"
                Case "   LAKE  SEEPAGE"
                    ncellsRead = sReader.ReadInt32()
                    ReDim pumpArray((Nlay * Nrow * Ncol))
                    For i = 1 To ncellsRead
                        ICell = sReader.ReadInt32()
                        If ICell <= Nrow * Ncol Then
                            L = 1
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        ElseIf (ICell > Nrow * Ncol) Then
                            L = 2
                            ICell = ICell - (Nrow * Ncol)
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        End If
                        ' NoBytes values follow each cell. The first is added into the lake grid,
                        ' and each later one overwrites the same pumpArray slot.
                        For nexp = 1 To NoBytes
                            Q = sReader.ReadSingle()
                            If nexp = 1 Then
                                flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) += Q 'a big file stores the values in a thing of complicated logic that does NOT make sense

                            Else

                                pumpArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) = Q
                            End If
                        Next 'nexp
                    Next 'i
                    seepTotal = SumofArray(flowArray)
                    LakeSeepFluxVals(record) = flowArray.Clone
                    'Reading "   RIVER LEAKAGE"
                Case "   RIVER LEAKAGE"
                    ncellsRead = sReader.ReadInt32()
                    ncellsRead = sReader.ReadInt32()
                    For i = 1 To ncellsRead
                        ICell = sReader.ReadInt32()
                        If ICell <= Nrow * Ncol Then
                            L = 1
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        ElseIf ICell > Nrow * Ncol Then
                            L = 2
                            ICell = ICell - (Nrow * Ncol)
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        End If
                        Q = sReader.ReadSingle()
                        If flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) = 0 Then
                            flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) = Q
                        Else
                            flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) += Q
                        End If
                    Next i
                    RiverFluxVals(record) = flowArray.Clone
                    'Reading "              ET"
                Case "              ET"
                    ' A single-layer grid is read and written into the layer-1 slots, so deeper
                    ' layers stay zero.
                    lyr = 1
                    For rw = 1 To Nrow
                        For k = 1 To Ncol
                            Q = sReader.ReadSingle()
                            flowArray((lyr - 1) * (Nrow * Ncol) + (rw - 1) * Ncol + k) = Q
                        Next
                    Next
                    ETFluxVals(record) = flowArray.Clone
                    'Reading " HEAD DEP BOUNDS" 'Mo specify the general time head variable
                Case " HEAD DEP BOUNDS"
                    ncellsRead = sReader.ReadInt32() 'Number Of Cells WHERE The Head Dependent Boundary condition will be applied
                    For i = 1 To ncellsRead
                        ICell = sReader.ReadInt32()

                        If ICell <= Nrow * Ncol Then
                            L = 1
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        ElseIf ICell > Nrow * Ncol Then
                            L = 2
                            ICell = ICell - (Nrow * Ncol)
                            Column = (ICell Mod Ncol)
                            Row = (ICell - Column) / Ncol + 1
                        End If
                        Q = sReader.ReadSingle()
                        If flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) = 0 Then
                            flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) = Q
                        Else
                            flowArray((L - 1) * (Nrow * Ncol) + (Row - 1) * Ncol + Column) += Q
                        End If
                    Next
                    GHeadsFluxVals(record) = flowArray.Clone

                    'Reading simulations where GMT is used to read the recharge in the grid
                Case "        RECHARGE"
                    ' A grid of layer numbers comes first, then a grid of rates, and each rate is
                    ' added at the layer its indicator names. Indicator 2 for row 1, column 3 in a
                    ' 10 by 10 grid puts the rate at index 100 + 3 = 103.
                    Array.Clear(activeCells, 1, activeCells.Length - 1)

                    For rw = 1 To Nrow
                        For k = 1 To Ncol
                            activeCells(((rw - 1) * Ncol) + k) = sReader.ReadInt32()
                        Next
                    Next
                    For rw = 1 To Nrow
                        For k = 1 To Ncol
                            L = activeCells(((rw - 1) * Ncol) + k)
                            flowArray((L - 1) * (Nrow * Ncol) + (rw - 1) * Ncol + k) += sReader.ReadSingle()
                        Next
                    Next
                    RechFluxVals(record) = flowArray.Clone
            End Select

        Loop While FN.Position < FN.Length

        Dim reportstring As String = "MODFLOW *.ccf file finished reading successfuly"
        reportstring += vbCrLf & "   NoRows = " & CStr(Nrow)
        reportstring += vbCrLf & "   NoCols = " & CStr(Ncol)
        reportstring += vbCrLf & "   NoLayers = " & CStr(Nlay)
        reportstring += vbCrLf & "   Last Stress Period = " & CStr(record)
        reportstring += vbCrLf & "   Last Stress Period = " & CStr(record)
        RaiseEvent MessageOut(reportstring)
        ' Kstps becomes the last record's step number, which the other readers then use as the
        ' step count.
        Kstps = record
        FN.Close()

        ' Only the ET array is returned. The other terms are reached through the fields and
        ' properties.
        Return ETFluxVals
    End Function

    Private Function SumofArray(ByVal a As Array) As Single
        Dim T As Single = 0
        Dim i As Integer = 0
        ' For Each converts every element to Single, and the result is the plain total.
        For Each V As Single In a
            T += V
            If V > 0 Then
                i += 1
            End If
        Next
        Return T 'Returns the sum of the values in the array
    End Function

End Class
