' Turns a comma-separated log of time, current, four cell voltages, temperature and a state column
' into sample arrays, then checks or fits resistance data against OCV and resistance tables that
' the caller loads. A COM client fills the tables through Read_ChemData and calls Read_CSVFile,
' which hands the parsed cells to Extract_VIT_Data. It then calls ReportQmax_ValidateRa or
' Cal_ChemError with a cell index and reads results through Read_DOD1n2 and Return_NewRaTable.
' Both entry points first derive Qmax from the rest voltages on either side of the state-1 span
' and the charge counted between them, then give each saved sample a charge-counted DOD.
' ReportQmax_ValidateRa back-solves a resistance per sample to rebuild the 15-entry Ra table.
' Cal_ChemError instead searches a resistance scale factor that minimises the largest DOD error.
' All steps share state through the g_ fields, so every cell call reuses the one parsed log.
Option Explicit On
Imports System.IO
Imports System.Math


''' <summary>
''' The class is exposed to COM under fixed class, interface and events ids; the three constants in
''' the region below repeat the same strings.
''' </summary>
<Microsoft.VisualBasic.ComClass("a3cdffcf-b15d-48ee-8d5e-329e300373c8", _
                                "8068901a-a659-4d5a-9c88-f354a3d23879", _
                                "ec2255c0-1295-486a-a881-745173fc78af")> _
Public Class ComCls_ChemSelect

#Region "COM GUIDs"
    Public Const ClassId As String = "a3cdffcf-b15d-48ee-8d5e-329e300373c8"
    Public Const InterfaceId As String = "8068901a-a659-4d5a-9c88-f354a3d23879"
    Public Const EventsId As String = "ec2255c0-1295-486a-a881-745173fc78af"
#End Region

    'Declare global variables
    '=======================
    Public Const CONST_OCVab_SZ As Short = 40
    Public Const CONST_Rab_SECTION1 As Short = 10
    Public Const CONST_Rab_SECTION2 As Short = 2
    ''' <summary>
    ''' Ra and Rb tables have 15 grid points: 7 spaced 100/9 apart from 0, then 8 more spaced 200/63
    ''' apart up to 100. DOD_atRaTable and Interp_R_frmRTable hard-code this split.
    ''' </summary>
    Public Const CONST_Rab_SZ As Short = 15
    ''' <summary>
    ''' The voltages of the four cells sit in adjacent columns starting at the voltage column, so
    ''' every per-cell array is indexed 0 to 3.
    ''' </summary>
    Public Const CONST_MaxNumCell As Short = 4
    ''' <summary>
    ''' Number of samples Extract_VIT_Data kept; every per-sample loop below uses it as its bound.
    ''' </summary>
    Public g_shtTotalPoint As Short
    ''' <summary>
    ''' Per cell, the voltage on the last state-0 row before the change to state 1.
    ''' </summary>
    Public g_sngVocv1(CONST_MaxNumCell - 1) As Single
    ''' <summary>
    ''' Per cell, the voltage on the last row Read_CSVFile counted, read after the state-1 span.
    ''' </summary>
    Public g_sngVocv2(CONST_MaxNumCell - 1) As Single
    ''' <summary>
    ''' Charge counted from the first row after the change to state 1 up to the last state-1 row.
    ''' </summary>
    Public g_sngQTotal As Single
    ''' <summary>
    ''' Per cell (first index) and per saved sample (second index) voltages.
    ''' </summary>
    Public g_sngVorg(CONST_MaxNumCell - 1, 60) As Single
    ''' <summary>
    ''' Sample buffers hold indexes 0 to 60; Extract_VIT_Data sets them back to that size for each
    ''' log and then trims them to the saved count.
    ''' </summary>
    Public g_sngIorg(60) As Single
    ''' <summary>
    ''' Running charge at each saved sample, measured from the first row after the change to state
    ''' 1.
    ''' </summary>
    Public g_sngQPass(60) As Single
    ''' <summary>
    ''' Charge-counted DOD per sample. Interp_Yi_frmXYArray searches it as its x axis, so it has to
    ''' rise from sample to sample.
    ''' </summary>
    Public g_sngDODorg(60) As Single
    ''' <summary>
    ''' Absolute gap per sample between the DOD read back from compensated voltage and g_sngDODorg,
    ''' rewritten by every Cal_DODerr call.
    ''' </summary>
    Public g_sngDODerr(60) As Single
    ''' <summary>
    ''' Temperature per saved sample; it selects the hi or lo Rb table around 250 and scales the OCV
    ''' b term.
    ''' </summary>
    Public g_sngTemp(60) As Single
    ''' <summary>
    ''' Sample with the largest DOD error from the latest Find_MaxDODerr call; DODerr_LocalMax_Func
    ''' evaluates only this sample.
    ''' </summary>
    Public g_shtMaxDODerrIndex As Short
    ''' <summary>
    ''' Element (cell, 0) holds the DOD at Vocv1 and element (cell, 1) the DOD at Vocv2, both
    ''' written by Cal_Qmax.
    ''' </summary>
    Public g_sngDOD(CONST_MaxNumCell - 1, 2) As Single
    Public g_sngRaTable(CONST_Rab_SZ - 1) As Single
    Public g_sngRbhTable(CONST_Rab_SZ - 1) As Single
    Public g_sngRblTable(CONST_Rab_SZ - 1) As Single
    Public g_sngRbSingleTable(CONST_Rab_SZ - 1) As Single
    Public g_sngRaSingleTable(CONST_Rab_SZ - 1) As Single
    ''' <summary>
    ''' The OCV a and b tables have 40 entries spaced 100/39 DOD apart; the OCV at a point is a + b
    ''' / 32768 * temperature.
    ''' </summary>
    Public g_sngOCVaTable(CONST_OCVab_SZ - 1) As Single
    Public g_sngOCVbTable(CONST_OCVab_SZ - 1) As Single
    ''' <summary>
    ''' Output of Update_RaTable, read back one entry at a time through Return_NewRaTable.
    ''' </summary>
    Public g_sngUpdatedRaTable(CONST_Rab_SZ - 1) As Single


    ''' <summary>
    ''' Loads the whole file into a row-by-column string grid, finds the two state-change rows, and
    ''' passes everything to Extract_VIT_Data, which fills the g_ sample arrays.
    ''' </summary>
    Public Sub Read_CSVFile(ByVal strFileName As String, _
                            ByVal shtNumDataPoints As Short, _
                            ByVal sngSkipTimeSec As Single, _
                            ByVal sngDelta_mV As Single)
        Dim shtColIndex() As Short
        Dim shtStateCol As Short
        Dim i, maxRow As Integer
        Dim strCellValue(1, 1) As String
        Dim CheckStageChg(1) As Integer
        Dim nColUbound As Integer
        Dim nRowUbound As Integer
        Dim ii As Integer
        Dim nChar As Byte
        Dim strSplit() As String
        Dim strLine() As String
        Dim objReader As StreamReader

        ' The voltage column is the first of four adjacent cell columns (3 to 6), because
        ' Extract_VIT_Data reads voltage + j for each cell.
        ReDim shtColIndex(3)
        shtColIndex(0) = 1   'Time
        shtColIndex(1) = 2   'Current
        shtColIndex(2) = 3   'Voltage
        shtColIndex(3) = 7   'Temperature
        shtStateCol = 9

        If File.Exists(strFileName) Then
            objReader = New StreamReader(strFileName)
            ' The whole file is read at once and split into lines; each line is checked for commas
            ' further down.
            strLine = objReader.ReadToEnd().Split(Environment.NewLine)
            objReader.Close()

            nRowUbound = UBound(strLine)
            ' maxRow starts at the last line index and drops by one for each comma-less line, so a
            ' file ending in a newline yields a maxRow that points at the last data row.
            maxRow = nRowUbound

            'Determine the number of columns by analyzing the first line.
            For ii = 0 To nRowUbound
                'the first line of data
                If strLine(ii).IndexOf(",") > 0 Then
                    ' Both branches leave the loop, so only the first line decides: a first line
                    ' with no comma, or a comma only at position 0, stops the whole read.
                    strSplit = strLine(ii).Split(",")
                    Exit For
                Else
                    MsgBox("This is not a csv formate")
                    Exit Sub
                End If
            Next ii
            ' The first line fixes the column count; a later comma line with fewer fields makes
            ' strSplit(i) run past the end of the array and throw.
            nColUbound = UBound(strSplit)
            nChar = CByte(strSplit.Length)

            'Extract all the texts into strCellValue
            ReDim strCellValue(nRowUbound, nColUbound)
            For ii = 0 To nRowUbound
                If strLine(ii).IndexOf(",") > 0 Then
                    strSplit = strLine(ii).Split(",")
                    For i = 0 To nColUbound
                        strCellValue(ii, i) = strSplit(i)

                        'Determine the start and end row of data to be processed
                        If ii > 0 Then
                            ' Marks the last state-0 row before a 0-to-1 step. If the log steps
                            ' more than once, the last step wins.
                            If strCellValue(ii, shtStateCol) = "1" And strCellValue(ii - 1, shtStateCol) = "0" Then
                                CheckStageChg(0) = ii - 1
                            ElseIf strCellValue(ii, shtStateCol) = "2" And strCellValue(ii - 1, shtStateCol) = "1" Then
                                ' Marks the last state-1 row before a 1-to-2 step; this row ends
                                ' the stretch that Extract_VIT_Data samples.
                                CheckStageChg(1) = ii - 1
                            End If
                        End If

                    Next i
                Else
                    maxRow = maxRow - 1
                End If
            Next ii
        Else
            MsgBox("File not found!")
            Exit Sub
        End If

        ' The grid, maxRow and the two change rows must describe the same file, because
        ' Extract_VIT_Data indexes rows by their position in the file.
        Extract_VIT_Data(strCellValue, maxRow, shtNumDataPoints, shtColIndex, CheckStageChg, sngSkipTimeSec, sngDelta_mV)

    End Sub

    ''' <summary>
    ''' Returns the largest DOD error left after the resistance scale factor has been tuned for cell
    ''' nCellx, or 100 when Qmax cannot be formed. Read_CSVFile and the tables must already be
    ''' loaded.
    ''' </summary>
    Public Function Cal_ChemError(ByVal nCellx As Byte) As Single
        Dim sngRscale As Single
        Dim sngQmax As Single
        Dim Rescale_err As Boolean

        Rescale_err = False
        sngQmax = Cal_Qmax(nCellx)
        ' Qmax is 0 when both rest voltages map to the same DOD; 100 then serves as the error
        ' result and the search is skipped.
        If sngQmax = 0 Then
            Rescale_err = True
            Cal_ChemError = 100.0
        End If

        If Rescale_err = False Then
            'calculate expected error before rescaling Ra table.
            Cal_DODorg(sngQmax, nCellx)
            ' Searches scale factors from 0 to 100 to a tolerance of 0.001, starting from 1 (the
            ' table used unscaled), and returns the error at the best factor.
            Cal_ChemError = Minimization(0, 100, 0.001, sngRscale, 1, nCellx)
        End If

        'Since the pseudo-OCV method related factor has recalculated to Vocv1 and Vocv2 whose values passed to Qmax calculation, therefore, even if
        'Dod is rescale to DOD+E, Rocv OCV method can not take effect which can make the DOD normalized with zero error based on Vocv1 and Vocv2 )
        'Only minimize the DOD error based on resistance factor


    End Function

    ''' <summary>
    ''' Returns Qmax for cell nCellx and leaves the rebuilt Ra table in g_sngUpdatedRaTable. It
    ''' returns 0 if any rebuilt entry came out negative.
    ''' </summary>
    Public Function ReportQmax_ValidateRa(ByVal nCellx As Byte, ByVal bSingleRb As Boolean) As Single
        Dim sngQmax As Single
        Dim updated_ok As Boolean

        sngQmax = Cal_Qmax(nCellx)

        'Update Ra table based on current data
        Cal_DODorg(sngQmax, nCellx)
        updated_ok = Update_RaTable(nCellx, bSingleRb)

        ' A negative entry usually means Interp_Yi_frmXYArray returned -1 because a grid DOD fell
        ' outside the sampled range.
        If updated_ok = True Then
            ReportQmax_ValidateRa = sngQmax
        Else
            ReportQmax_ValidateRa = 0.0
        End If

    End Function

    ''' <summary>
    ''' Meaningful only after ReportQmax_ValidateRa; i runs from 0 to 14.
    ''' </summary>
    Public Function Return_NewRaTable(ByVal i As Short) As Single
        Return_NewRaTable = g_sngUpdatedRaTable(i)
    End Function

    ''' <summary>
    ''' Stores one Short table value as a Single. An unknown table name is ignored, and i must lie
    ''' within that table (40 entries for the OCV tables, 15 for the others).
    ''' </summary>
    Public Sub Read_ChemData(ByVal sTableName As String, ByVal i As Short, ByVal shtData As Short)
        Select Case sTableName
            Case "OCVa"
                g_sngOCVaTable(i) = shtData
            Case "OCVb"
                g_sngOCVbTable(i) = shtData
            Case "R_b_hi"
                g_sngRbhTable(i) = shtData
            Case "R_b_lo"
                g_sngRblTable(i) = shtData
            Case "R_a0"
                g_sngRaTable(i) = shtData
            Case "R_a0_Single"
                g_sngRaSingleTable(i) = shtData
            Case "R_b_Single"
                g_sngRbSingleTable(i) = shtData
        End Select
    End Sub

    ''' <summary>
    ''' nDoDindex 0 gives the DOD at Vocv1 and 1 the DOD at Vocv2; both are valid only after
    ''' Cal_Qmax has run for that cell.
    ''' </summary>
    Public Function Read_DOD1n2(ByVal nCellx As Byte, ByVal nDoDindex As Byte) As Single
        Read_DOD1n2 = g_sngDOD(nCellx, nDoDindex)
    End Function
    '**********************************************************************************************************
    ' Private Function
    '**********************************************************************************************************
    Private Function Cal_Qmax(ByVal nCellx As Byte) As Single
        ' Qmax = |QTotal / (DOD2 - DOD1)| * 100. For example, QTotal 20 with DOD1 10 and DOD2 50
        ' gives 20 / 40 * 100 = 50.
        Dim DOD1, DOD2 As Single

        ' Each rest voltage is read at the temperature of the sample nearest to it.
        DOD1 = Interp_DOD_frmOCVTable(g_sngVocv1(nCellx), g_sngTemp(0))
        DOD2 = Interp_DOD_frmOCVTable(g_sngVocv2(nCellx), g_sngTemp(g_shtTotalPoint - 1))
        g_sngDOD(nCellx, 0) = DOD1
        g_sngDOD(nCellx, 1) = DOD2

        'Since DOD1 can not equl to DOD2, Therefore, Vocv1 and Vocv2 are the two different OCV data
        If DOD1 = DOD2 Then
            Cal_Qmax = 0
        Else
            Cal_Qmax = Abs(g_sngQTotal / (DOD2 - DOD1)) * 100     'value returned is Ah unit so need to convert into 100 Ah unit
        End If
    End Function

    ''' <summary>
    ''' Walks every row once. It reads Vocv1 just before the state-1 span, waits sngSkipTimeVal
    ''' seconds into the span while still counting charge, then saves samples on a row schedule or
    ''' on a voltage move. It reads Vocv2 and the total charge at num_rows. The buffers are trimmed
    ''' to the number of samples kept.
    ''' </summary>
    Public Sub Extract_VIT_Data(ByVal strarray(,) As String, _
                                ByVal num_rows As Integer, _
                                ByVal shtTotalPoints As Short, _
                                ByVal ColIndex() As Short, _
                                ByVal StageChange() As Integer, _
                                ByVal sngSkipTimeVal As Single, _
                                ByVal sngDeltaV As Single)
        Dim shtFirstChgRow, shtSecChgRow As Integer
        Dim shtNumDataToSkip As Integer
        Dim b_FindVocv1 As Boolean
        Dim shtIndex As Integer
        Dim shtStartRowUseVocv1 As Integer
        Dim shtNextRow2SaveData As Integer
        Dim i, j As Integer
        Dim sngCurrSum As Single
        Dim sngDeltaTimeSec As Single
        Dim sngCurrV As Single
        Dim sngLastDeltaV As Single

        Dim shtColS_Time As Short           'Time column index in the VIT file
        Dim shtColI_Cur As Short
        Dim shtColV_Voltage As Short
        Dim shtColTemp As Short
        Dim shtNumDelete As Short

        shtColS_Time = ColIndex(0)
        shtColI_Cur = ColIndex(1)
        shtColV_Voltage = ColIndex(2)
        shtColTemp = ColIndex(3)

        shtFirstChgRow = StageChange(0)
        shtSecChgRow = StageChange(1)
        b_FindVocv1 = False
        shtIndex = 0
        shtNumDelete = 0
        ' The buffers go back to 61 entries on each call, so a second log does not inherit the
        ' first log's trimmed sizes.
        ReDim g_sngIorg(60)
        ReDim g_sngVorg(CONST_MaxNumCell - 1, 60)
        ReDim g_sngQPass(60)
        ReDim g_sngTemp(60)

        For i = 0 To num_rows

            ' Acting one row early makes Vocv1 come from row shtFirstChgRow itself, the last
            ' state-0 row; this needs shtFirstChgRow to be at least 1.
            If (i = shtFirstChgRow - 1) Then
                'Store the Vocv1 value at the first row of stage change that is from power off to power on
                For j = 0 To CONST_MaxNumCell - 1
                    g_sngVocv1(j) = CSng(strarray(i + 1, shtColV_Voltage + j))   'The VIT file is in 100 Ah unit already
                Next
                shtStartRowUseVocv1 = shtFirstChgRow + 1
                ' Rows between scheduled samples. For example, change rows 10 and 309 with 50
                ' points give Floor(300 / 50) = 6, so shtTotalPoints sets the spacing rather than
                ' a hard cap.
                shtNumDataToSkip = CInt(Math.Floor(((shtSecChgRow - shtFirstChgRow + 1) / shtTotalPoints)))
            ElseIf (i >= shtFirstChgRow + 1) And (b_FindVocv1 = False) Then
                'Perform Qmax by adding current at every row of stage change from power on to power off
                If i = shtFirstChgRow + 1 Then
                    sngCurrSum = 0
                    ' Despite its name, this holds the time of the first row after the change
                    ' here, the reference for the skip-time test.
                    sngLastDeltaV = CSng(strarray(i, shtColS_Time))
                    shtNextRow2SaveData = i
                    ' With no skip time the first row after the change already qualifies and
                    ' charge counting starts there.
                    If sngSkipTimeVal = 0 Then
                        shtStartRowUseVocv1 = i
                    Else
                        shtStartRowUseVocv1 = shtNextRow2SaveData + shtNumDataToSkip
                    End If
                End If
                If i = shtStartRowUseVocv1 Then
                    sngDeltaTimeSec = CSng(strarray(i, shtColS_Time)) - sngLastDeltaV
                    ' Once sngSkipTimeVal seconds have passed since the first row after the
                    ' change, sampling starts at this row.
                    If sngDeltaTimeSec >= sngSkipTimeVal Then
                        b_FindVocv1 = True
                        shtIndex = 0
                        sngCurrV = CSng(strarray(i, shtColV_Voltage))
                        ' Stepping back one row makes the For revisit this row under the next
                        ' branch, where it becomes sample 0 with its charge added from
                        ' shtNextRow2SaveData.
                        i = i - 1
                    Else
                        'recalculate Qsum just for the above row deleted
                        sngCurrSum = -0.5 * (CSng(strarray(i, shtColS_Time)) - CSng(strarray(shtNextRow2SaveData, shtColS_Time))) * _
                                    (CSng(strarray(i, shtColI_Cur)) + CSng(strarray(shtNextRow2SaveData, shtColI_Cur))) / 1000 + sngCurrSum
                        shtNextRow2SaveData = i
                        shtStartRowUseVocv1 = shtNextRow2SaveData + shtNumDataToSkip
                    End If
                End If
            ElseIf (i >= shtFirstChgRow + 1) And (b_FindVocv1 = True) And (i <= shtSecChgRow) Then
                ' Reused here as the voltage gap between this row and the last saved sample.
                sngLastDeltaV = Math.Abs(sngCurrV - CSng(strarray(i, shtColV_Voltage)))
                ' A row is saved on its scheduled turn, or earlier when the voltage has moved more
                ' than sngDeltaV, so fast-changing stretches get denser samples.
                If (i = shtStartRowUseVocv1) Or (sngLastDeltaV > sngDeltaV) Then
                    g_sngIorg(shtIndex) = CSng(strarray(i, shtColI_Cur))
                    g_sngTemp(shtIndex) = CSng(strarray(i, shtColTemp))
                    ' Trapezoid charge since the last kept row. For example, rows 10 s apart at
                    ' -2000 each give -0.5 * 10 * (-4000) / 1000 = 20, so negative current adds
                    ' positive charge.
                    sngCurrSum = -0.5 * (CSng(strarray(i, shtColS_Time)) - CSng(strarray(shtNextRow2SaveData, shtColS_Time))) * _
                                (CSng(strarray(i, shtColI_Cur)) + CSng(strarray(shtNextRow2SaveData, shtColI_Cur))) / 1000 + sngCurrSum
                    g_sngQPass(shtIndex) = sngCurrSum
                    For j = 0 To CONST_MaxNumCell - 1
                        g_sngVorg(j, shtIndex) = CSng(strarray(i, shtColV_Voltage + j))   'The VIT file is in 100 Ah unit already
                    Next
                    ' Reference voltage for the next sngDeltaV test.
                    sngCurrV = CShort(strarray(i, shtColV_Voltage))

                    '***********2005.03.17
                    'Condition to handle the case when the shtNextRow2SaveData = shtStartRowUseVocv1
                    If i = shtStartRowUseVocv1 Then
                        shtNextRow2SaveData = i
                        ' The schedule advances only while it stays at or before shtSecChgRow.
                        ' Otherwise it stays on a row already passed, and only voltage moves save
                        ' from then on.
                        If shtStartRowUseVocv1 + shtNumDataToSkip <= shtSecChgRow Then
                            shtStartRowUseVocv1 = shtStartRowUseVocv1 + shtNumDataToSkip
                        End If
                    Else
                        shtNextRow2SaveData = i
                        ' A save triggered by voltage restarts the schedule shtNumDataToSkip rows
                        ' after this row.
                        shtStartRowUseVocv1 = i + shtNumDataToSkip
                    End If
                    shtIndex = shtIndex + 1
                End If
            ElseIf i = num_rows Then
                ' Only reached when num_rows lies past shtSecChgRow; otherwise the sampling branch
                ' above takes that row and Vocv2 stays unset.
                For j = 0 To CONST_MaxNumCell - 1
                    g_sngVocv2(j) = CSng(strarray(i, shtColV_Voltage + j))  'The VIT file is in 100 Ah unit already
                Next
                ' Adds the charge from the last kept row to the last discharge row.
                g_sngQTotal = -0.5 * (CSng(strarray(shtSecChgRow, shtColS_Time)) - CSng(strarray(shtNextRow2SaveData, shtColS_Time))) * _
                            (CSng(strarray(shtSecChgRow, shtColI_Cur)) + CSng(strarray(shtNextRow2SaveData, shtColI_Cur))) / 1000 + g_sngQPass(shtIndex - 1)
            End If
        Next i

        ' shtTotalPoints is ByVal, so this count reaches other methods only through
        ' g_shtTotalPoint.
        shtTotalPoints = CShort(shtIndex)
        g_shtTotalPoint = shtTotalPoints

        ' ReDim Preserve keeps the saved samples and drops the unused tail; for g_sngVorg only the
        ' last dimension changes, as Preserve allows.
        ReDim Preserve g_sngIorg(shtTotalPoints - 1)
        ReDim Preserve g_sngVorg(CONST_MaxNumCell - 1, shtTotalPoints - 1)
        ReDim Preserve g_sngQPass(shtTotalPoints - 1)
        ReDim Preserve g_sngTemp(shtTotalPoints - 1)
        ReDim g_sngDODorg(g_shtTotalPoint - 1)
        ReDim g_sngDODerr(g_shtTotalPoint - 1)

    End Sub

    ''' <summary>
    ''' OCV at one table grid point; grid index k stands for DOD k * 100 / 39.
    ''' </summary>
    Private Function Cal_OCV(ByVal index As Short, ByVal sngTemp As Single) As Single
        Cal_OCV = g_sngOCVaTable(index) + g_sngOCVbTable(index) / 32768 * sngTemp
    End Function

    ''' <summary>
    ''' Charge-counted DOD per sample, offset by the DOD at Vocv1. For example, QPass 10, Qmax 50
    ''' and DOD1 10 give 10 / 50 * 100 + 10 = 30.
    ''' </summary>
    Private Sub Cal_DODorg(ByVal sngQmax As Single, ByVal nCellx As Byte)
        Dim i As Short

        For i = 0 To g_shtTotalPoint - 1
            g_sngDODorg(i) = g_sngQPass(i) / sngQmax * 100 + g_sngDOD(nCellx, 0)
        Next
    End Sub

    ''' <summary>
    ''' Builds each of the 15 Ra entries. Entries whose grid DOD lies inside the sampled range take
    ''' the per-sample resistance interpolated directly; entries outside it take the old entry times
    ''' an end factor. Returns False on the first negative entry.
    ''' </summary>
    Private Function Update_RaTable(ByVal nCellx As Byte, ByVal bSingleRb As Boolean) As Boolean
        Dim sngRcomp(g_shtTotalPoint - 1) As Single
        Dim j_high, j_low As Boolean
        Dim shtIndex As Short
        Dim sngDOD As Single
        Dim sngRaFactor As Single
        Dim sngRaFromTable As Single

        j_high = False
        j_low = False
        ' sngRcomp holds one back-solved Ra per sample and forms the y axis for every
        ' interpolation below.
        Cal_Rcomp(nCellx, bSingleRb, sngRcomp)

        'Calculate new Ra table based on high/low boundary case and interpolated case
        For shtIndex = 0 To CONST_Rab_SZ - 1
            sngDOD = DOD_atRaTable(shtIndex)
            ' DOD_atRaTable returns a fraction, while g_sngDODorg is in percent.
            sngDOD = sngDOD * 100
            If bSingleRb = True Then
                sngRaFromTable = g_sngRaSingleTable(shtIndex)
            Else
                sngRaFromTable = g_sngRaTable(shtIndex)
            End If

            ' All grid points below the first sample share one factor, computed at the first such
            ' point and reused through j_low.
            If sngDOD < g_sngDODorg(0) Then
                If j_low = False Then
                    sngRaFactor = Find_RaEndptFactor(shtIndex, True, sngRcomp, bSingleRb)
                    j_low = True
                End If
                g_sngUpdatedRaTable(shtIndex) = sngRaFromTable * sngRaFactor
            ElseIf sngDOD > g_sngDODorg(g_shtTotalPoint - 1) Then
                If j_high = False Then
                    sngRaFactor = Find_RaEndptFactor(shtIndex, False, sngRcomp, bSingleRb)
                    j_high = True
                End If
                g_sngUpdatedRaTable(shtIndex) = sngRaFromTable * sngRaFactor
            Else
                g_sngUpdatedRaTable(shtIndex) = Interp_Yi_frmXYArray(g_sngDODorg, sngRcomp, sngDOD)
            End If

            'Condition to trap calculation error
            If g_sngUpdatedRaTable(shtIndex) < 0 Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Inverts Cal_Resistance per sample: ΔV / I * 1000, divided by the Rb temperature factor,
    ''' leaves Ra referred to temperature 250.
    ''' </summary>
    Private Sub Cal_Rcomp(ByVal nCellx As Byte, ByVal bSingleRb As Boolean, ByRef sngRcomp() As Single)
        Dim shtIndex As Short
        Dim sngDeltaVb As Single
        Dim sngOCV As Single
        Dim sngResistance As Single
        Dim sngRbTable As Double
        Dim sngRb_temp_factor As Double

        For shtIndex = 0 To g_shtTotalPoint - 1
            'Calculation of Ra need to get the related OCV, based on Vocv1 from the DOD to first inderia diff and
            ' calculate Ra after, it makes both delta V are the same
            sngOCV = Cal_InterpOCV(g_sngDODorg(shtIndex), g_sngTemp(shtIndex))
            sngDeltaVb = g_sngVorg(nCellx, shtIndex) - sngOCV
            ' Resistance from the voltage gap over current. For example, V 3700, OCV 3800 and I
            ' -2000 give -100 / -2000 * 1000 = 50.
            sngResistance = sngDeltaVb / g_sngIorg(shtIndex) * 1000

            'Calculate Rb factor
            If bSingleRb = True Then
                sngRbTable = Interp_R_frmRTable(g_sngRbSingleTable, g_sngDODorg(shtIndex))
            Else
                ' 250 selects the hi or lo Rb table and is subtracted in the exponent below.
                If g_sngTemp(shtIndex) > 250 Then
                    sngRbTable = Interp_R_frmRTable(g_sngRbhTable, g_sngDODorg(shtIndex))
                Else
                    sngRbTable = Interp_R_frmRTable(g_sngRblTable, g_sngDODorg(shtIndex))
                End If
            End If
            ' Rb temperature factor exp(Rb / 65536 * (T - 250)), which is 1 at temperature 250.
            sngRb_temp_factor = Exp(sngRbTable / 65536 * (g_sngTemp(shtIndex) - 250))

            sngRcomp(shtIndex) = CSng(sngResistance / sngRb_temp_factor)

        Next
    End Sub

    ''' <summary>
    ''' Grid points 0 to 6 give 0 to 6/9 in steps of 1/9; points 7 to 14 give 7/9 to 1 in steps of
    ''' 2/63. Point 14 gives 7/9 + 14/63 = 1.
    ''' </summary>
    Private Function DOD_atRaTable(ByVal shtGridpt As Short) As Single
        If shtGridpt < 7 Then
            DOD_atRaTable = (1 / 9) * shtGridpt
        Else
            DOD_atRaTable = 7 / 9 + (((shtGridpt - 7) / 63) * 2)
        End If
    End Function

    ''' <summary>
    ''' Returns the ratio of back-solved Ra to table Ra at the nearest grid point inside the sampled
    ''' range, for scaling the entries that lie beyond it.
    ''' </summary>
    Private Function Find_RaEndptFactor(ByVal shtGridpt As Short, ByVal bLowSide As Boolean, ByVal sngRcomp() As Single, ByVal bSingleRb As Boolean) As Single
        Dim sngRa_from_Table, sngRa_DOD, DODfrmTable As Single
        Dim shtNumGridtoInterp As Short

        shtNumGridtoInterp = 1

        If bLowSide = True Then
            DODfrmTable = DOD_atRaTable(shtGridpt + shtNumGridtoInterp) * 100
            ' On the low side, walks upward until a grid point reaches g_sngDODorg(0), so the
            ' interpolation below stays in range.
            Do While (DODfrmTable < g_sngDODorg(0))
                shtNumGridtoInterp = shtNumGridtoInterp + 1
                DODfrmTable = DOD_atRaTable(shtGridpt + shtNumGridtoInterp) * 100
            Loop
            If bSingleRb = True Then
                sngRa_from_Table = g_sngRaSingleTable(shtGridpt + shtNumGridtoInterp)
            Else
                sngRa_from_Table = g_sngRaTable(shtGridpt + shtNumGridtoInterp)
            End If
            sngRa_DOD = Interp_Yi_frmXYArray(g_sngDODorg, sngRcomp, DODfrmTable)
            Find_RaEndptFactor = sngRa_DOD / sngRa_from_Table
        Else
            ' On the high side, only the grid point just below is used. Update_RaTable calls this
            ' at the first point past the last sample, so that neighbour is normally in range.
            DODfrmTable = DOD_atRaTable(shtGridpt - shtNumGridtoInterp) * 100
            If bSingleRb = True Then
                sngRa_from_Table = g_sngRaSingleTable(shtGridpt - shtNumGridtoInterp)
            Else
                sngRa_from_Table = g_sngRaTable(shtGridpt - shtNumGridtoInterp)
            End If
            sngRa_DOD = Interp_Yi_frmXYArray(g_sngDODorg, sngRcomp, DODfrmTable)
            Find_RaEndptFactor = sngRa_DOD / sngRa_from_Table
        End If

    End Function

    ''' <summary>
    ''' Linear interpolation of yArray at Xi over the first g_shtTotalPoint entries of an ascending
    ''' xArray; it returns -1 outside that span.
    ''' </summary>
    Private Function Interp_Yi_frmXYArray(ByVal xArray() As Single, ByVal yArray() As Single, ByVal Xi As Single) As Single
        Dim shtIndex As Short
        Dim X1, X2, Y1, Y2 As Single

        'Boundary condition
        If (Xi < xArray(0)) Or (Xi > xArray(g_shtTotalPoint - 1)) Then
            Interp_Yi_frmXYArray = -1.0       'Trap unexpected condition
            Exit Function
        End If

        ' An exact match returns its y value, which also covers Xi equal to the last x before the
        ' loop would look past it.
        For shtIndex = 0 To g_shtTotalPoint - 1
            If Xi = xArray(shtIndex) Then
                Interp_Yi_frmXYArray = yArray(shtIndex)
                Exit Function
            ElseIf (Xi > xArray(shtIndex)) And (Xi < xArray(shtIndex + 1)) Then
                X1 = xArray(shtIndex)
                X2 = xArray(shtIndex + 1)
                Y1 = yArray(shtIndex)
                Y2 = yArray(shtIndex + 1)

                Interp_Yi_frmXYArray = Y1 + (Xi - X1) * (Y2 - Y1) / (X2 - X1)
                Exit Function
            End If
        Next
    End Function

    ''' <summary>
    ''' Interpolates the a and b tables at an arbitrary DOD before combining them; Cal_OCV combines
    ''' them only at grid points.
    ''' </summary>
    Private Function Cal_InterpOCV(ByVal sngXx As Single, ByVal sngTemp As Single) As Single
        Dim ocv1, ocv2 As Single

        ocv1 = Interp_OCV_frmOCVTable(g_sngOCVaTable, sngXx)
        ocv2 = Interp_OCV_frmOCVTable(g_sngOCVbTable, sngXx)

        Cal_InterpOCV = ocv1 + ocv2 / 32768 * sngTemp
    End Function

    Private Function Interp_OCV_frmOCVTable(ByVal sngY_axes() As Single, ByVal sngXx As Single) As Single
        'This function can be used to calculate either OCVa condition or OCVb condition
        Dim shtIndex As Short
        Dim X1, X2, Y1, Y2 As Single
        Dim intv As Single

        'Boundary Condition checking
        If sngXx < 0 Then
            ' DOD is clamped to 0 to 100, so values out of range take the end entries.
            sngXx = 0
        ElseIf sngXx > 100 Then
            sngXx = 100
        End If

        intv = 100 / (CONST_OCVab_SZ - 1)

        'Note: Since intv has already been known, the array index i can be determined directly, therefore,
        'it is not necessary to apply for-loop 
        shtIndex = CShort(Math.Floor(sngXx / intv))
        ' The grid index comes straight from the spacing: DOD 30 gives Floor(30 / 2.564) = 11, so
        ' X1 = 28.21, X2 = 30.77. DOD 100 gives 39 and the last entry.
        If shtIndex = CONST_OCVab_SZ - 1 Then
            Interp_OCV_frmOCVTable = sngY_axes(CONST_OCVab_SZ - 1)
            Exit Function
        End If

        X1 = (intv * shtIndex)
        X2 = (intv * (shtIndex + 1))


        'Compute the y-axis OCV value basing on shtIndex 
        Y1 = sngY_axes(shtIndex)
        Y2 = sngY_axes(shtIndex + 1)

        If sngXx = X1 Then
            Interp_OCV_frmOCVTable = Y1
        Else
            Interp_OCV_frmOCVTable = (Y1 + (sngXx - X1) * (Y2 - Y1) / (X2 - X1))
        End If

    End Function

    ''' <summary>
    ''' Inverts the temperature-adjusted OCV table. The OCV falls as DOD rises, so a voltage at or
    ''' above the grid-0 OCV gives 0 and one at or below the last gives 100.
    ''' </summary>
    Private Function Interp_DOD_frmOCVTable(ByVal sngYx As Single, ByVal sngTemp As Single) As Single
        'This function is to calculate the DOD value by referring to OCV-DOD table
        '=========================================================================
        Dim shtIndex As Short
        Dim X1, X2, Y1, Y2 As Single
        Dim intv As Single
        Dim ocv1, ocv2 As Single

        intv = 100 / (CONST_OCVab_SZ - 1)

        ocv1 = Cal_OCV(0, sngTemp)
        ocv2 = Cal_OCV(CONST_OCVab_SZ - 1, sngTemp)
        If sngYx >= ocv1 Then
            Interp_DOD_frmOCVTable = 0
            Exit Function
        ElseIf sngYx <= ocv2 Then
            Interp_DOD_frmOCVTable = 100
            Exit Function
        End If

        ' Finds the grid pair whose OCVs bracket the voltage and interpolates DOD between them. If
        ' no pair brackets it, the function returns the default 0.
        For shtIndex = 0 To CONST_OCVab_SZ - 1
            ocv1 = Cal_OCV(shtIndex, sngTemp)
            ocv2 = Cal_OCV(CShort(shtIndex + 1), sngTemp)

            If sngYx = ocv1 Then
                Interp_DOD_frmOCVTable = shtIndex * intv
                Exit Function
            ElseIf (sngYx < ocv1) And (sngYx > ocv2) Then
                Y1 = shtIndex * intv
                Y2 = ((shtIndex + 1) * intv)
                X1 = ocv1
                X2 = ocv2

                Interp_DOD_frmOCVTable = Y1 + (Y2 - Y1) * (sngYx - X1) / (X2 - X1)
                Exit Function
            End If
        Next

    End Function

    '-------------------------------------------------------------------------------------------------------------------
    Private Function Cal_Resistance(ByVal sngDOD As Single, ByVal sngTemp As Single) As Single
        ' Table resistance at a DOD and temperature: interpolated Ra times the Rb factor. For
        ' example, Rb 6553.6 at temperature 260 gives exp(0.1 * 10) ≈ 2.718.
        Dim sngRa As Single
        Dim sngRb_Factor As Double
        Dim sngRb_from_Table As Double

        ' Only g_sngRaTable and the hi and lo Rb tables are read here, whatever bSingleRb was in
        ' other calls.
        sngRa = Interp_R_frmRTable(g_sngRaTable, sngDOD)
        If sngTemp > 250 Then
            sngRb_from_Table = Interp_R_frmRTable(g_sngRbhTable, sngDOD)
        Else
            sngRb_from_Table = Interp_R_frmRTable(g_sngRblTable, sngDOD)
        End If
        sngRb_Factor = Exp(sngRb_from_Table / 65536 * (sngTemp - 250))

        Cal_Resistance = CSng(sngRa * sngRb_Factor)
    End Function

    Private Function Interp_R_frmRTable(ByVal sngY_axes() As Single, ByVal sngXx As Single) As Single
        Dim shtIndex, shtSection1Pts As Short
        Dim bNextSection2 As Boolean
        Dim intv, intv_section1 As Single
        Dim X1, X2, Y1, Y2 As Single

        bNextSection2 = False
        shtSection1Pts = 7

        ' Section 1 spacing is 100/9 ≈ 11.11, so section 1 covers 0 to 77.78.
        intv = 100 / 9
        intv_section1 = intv

        ' Below 77.78 the index comes straight from the spacing: 30 gives index 2, X1 22.22, X2
        ' 33.33, entries 2 and 3.
        If sngXx < shtSection1Pts * intv Then
            shtIndex = CShort(Math.Floor(sngXx / intv))
        Else
            ' Section 2 spacing is 200/63 ≈ 3.175, counted from 77.78.
            intv = 200 / (9 * shtSection1Pts)
            shtIndex = CShort(Math.Floor((sngXx - shtSection1Pts * intv_section1) / intv))
            ' shtIndex = 7 means sngXx reached 100 %, so the last entry is returned.
            If shtIndex = CONST_Rab_SZ - 1 - shtSection1Pts Then
                Interp_R_frmRTable = sngY_axes(CONST_Rab_SZ - 1)
                Exit Function
            End If
            bNextSection2 = True
        End If

        ' In section 2 the index steps back while X1 lies above sngXx, in case rounding in Floor
        ' placed it one cell too high.
        Do
            X1 = (shtIndex * intv)
            If bNextSection2 = False Then Exit Do
            X1 = X1 + shtSection1Pts * intv_section1
            If sngXx < X1 Then
                shtIndex = shtIndex - 1
            Else
                Exit Do
            End If
        Loop
        If bNextSection2 = True Then
            X2 = ((shtIndex + 1) * intv + (shtSection1Pts * intv))
            shtIndex = shtIndex + shtSection1Pts
        End If

        ' Index 6 (66.67 to 77.78 %) and every section-2 cell land in the Else. X2 is rebuilt on
        ' the section-2 grid and shtIndex ends at the lower table entry. Example: sngXx = 90 gives
        ' shtIndex = 3, X1 = 87.30, X2 = 90.48, entries 10 and 11.
        If shtIndex + 1 < shtSection1Pts Then
            X2 = (shtIndex + 1) * intv
        Else
            shtIndex = CShort(shtIndex + 1 - shtSection1Pts)
            intv = 200 / (9 * shtSection1Pts)
            X2 = shtIndex * intv + shtSection1Pts * intv_section1
            shtIndex = shtIndex + shtSection1Pts
            shtIndex = CShort(shtIndex - 1)
        End If

        'Compute the y-axis R value basing on shtIndex 
        Y1 = sngY_axes(shtIndex)
        Y2 = sngY_axes(shtIndex + 1)

        ' Linear interpolation between the two chosen entries.
        Interp_R_frmRTable = (Y1 + (sngXx - X1) * (Y2 - Y1) / (X2 - X1))

    End Function
    '----------------------------------------------------------------------------------------------

    Private Sub Cal_DODerr(ByVal sngRscale As Single, ByVal nCellx As Byte)
        ' For each sample, removes I * R * sngRscale from the measured voltage, reads the DOD that
        ' voltage maps to, and stores its gap from the charge-counted DOD.
        Dim shtIndex As Short
        Dim sngResistance As Single
        Dim sngVx As Single
        Dim sngDOD As Single

        For shtIndex = 0 To g_shtTotalPoint - 1
            sngResistance = Cal_Resistance(g_sngDODorg(shtIndex), g_sngTemp(shtIndex))
            ' A scale of 1 uses the table resistance as it stands; 0 uses the raw measured
            ' voltage.
            sngVx = g_sngVorg(nCellx, shtIndex) - g_sngIorg(shtIndex) * sngResistance / 1000 * sngRscale
            sngDOD = Interp_DOD_frmOCVTable(sngVx, g_sngTemp(shtIndex))
            g_sngDODerr(shtIndex) = Abs(sngDOD - g_sngDODorg(shtIndex))
        Next
    End Sub

    ''' <summary>
    ''' Returns the largest stored error and records its index. The strict &gt; keeps the first
    ''' sample when several share the maximum.
    ''' </summary>
    Private Function Find_MaxDODerr() As Single
        Dim shtIndex, shtIndexErr As Short

        shtIndexErr = 0

        For shtIndex = 0 To g_shtTotalPoint - 1
            If g_sngDODerr(shtIndex) > g_sngDODerr(shtIndexErr) Then
                shtIndexErr = shtIndex
            End If
        Next

        g_shtMaxDODerrIndex = shtIndexErr

        Find_MaxDODerr = g_sngDODerr(shtIndexErr)
    End Function

    ''' <summary>
    ''' Evaluates every sample and refreshes g_shtMaxDODerrIndex, which later local evaluations rely
    ''' on.
    ''' </summary>
    Private Function DODerr_GlobalMax_Func(ByVal sngRscale As Single, ByVal nCellx As Byte) As Single

        Cal_DODerr(sngRscale, nCellx)


        DODerr_GlobalMax_Func = Find_MaxDODerr()

    End Function

    ''' <summary>
    ''' Re-evaluates only the sample picked by the last Find_MaxDODerr. This is cheaper but valid
    ''' only after a global pass for the same cell.
    ''' </summary>
    Private Function DODerr_LocalMax_Func(ByVal sngRscale As Single, ByVal nCellx As Byte) As Single
        Dim sngRx As Single
        Dim sngVx As Single
        Dim sngDOD As Single

        sngRx = Cal_Resistance(g_sngDODorg(g_shtMaxDODerrIndex), g_sngTemp(g_shtMaxDODerrIndex))
        sngVx = g_sngVorg(nCellx, g_shtMaxDODerrIndex) - g_sngIorg(g_shtMaxDODerrIndex) * sngRx / 1000 * sngRscale
        sngDOD = Interp_DOD_frmOCVTable(sngVx, g_sngTemp(g_shtMaxDODerrIndex))

        DODerr_LocalMax_Func = Abs(sngDOD - g_sngDODorg(g_shtMaxDODerrIndex))

    End Function

    ''' <summary>
    ''' Two stages: Minimize_local narrows the range around xGuess at ten times the tolerance, then
    ''' a global golden search runs over the narrowed range.
    ''' </summary>
    Private Function Minimization(ByVal xStart As Single, _
                                   ByVal xEnd As Single, _
                                   ByVal tol As Single, _
                                   ByRef xmin As Single, _
                                   ByVal xGuess As Single, _
                                   ByVal nCellx As Byte) As Single

        ' xStart and xEnd are ByRef here, so this call replaces them with the bracket passed to
        ' Golden.
        Minimize_local(xStart, xEnd, tol * 10, xGuess, nCellx)
        Minimization = Golden(xStart, xEnd, tol, xmin, False, nCellx)

    End Function

    ''' <summary>
    ''' Steps from xInitGuess while the global maximum error keeps falling. Each step runs a golden
    ''' search on the current worst sample only. It then returns in xStart and xEnd a bracket around
    ''' the last good point.
    ''' </summary>
    Private Function Minimize_local(ByRef xStart As Single, _
                                    ByRef xEnd As Single, _
                                    ByVal tol As Single, _
                                    ByVal xInitGuess As Single, _
                                    ByVal nCellx As Byte) As Single

        Dim err_p1, err_p2, err_p3 As Single
        Dim x1, x2, xmid As Single

        ' The errors start at 100 so the first real evaluation counts as an improvement.
        err_p2 = 100
        err_p3 = 100
        err_p1 = 100
        x2 = xStart
        x1 = xStart
        'Note: if err_p1<err_p2<err_p3, then xStart will be equal to xv2 and xEnd will be equal to xInitGuess
        xmid = xInitGuess

        Cal_DODerr(xmid, nCellx)
        err_p1 = Find_MaxDODerr
        ' Stops when the error stops falling or when a step moves less than tol.
        Do While (err_p1 < err_p2 And (Abs(xmid - x2) > tol))
            x1 = x2
            x2 = xmid
            err_p3 = err_p2
            err_p2 = err_p1

            ' Golden receives xStart and xEnd by value, so each step searches the whole range
            ' again, using the worst sample found by the preceding Cal_DODerr.
            Golden(xStart, xEnd, tol, xmid, True, nCellx)

            Cal_DODerr(xmid, nCellx)
            err_p1 = Find_MaxDODerr
        Loop

        ' Mirrors xmid to the side of x2 opposite x1. For example, x1 0, x2 1, xmid 0.6 becomes 1
        ' + 0.6 = 1.6, and it is then clamped to the range.
        If x1 > x2 Then
            If xmid > x2 Then
                xmid = x2 - Abs(x1 - xmid)
            End If
            If xmid < xStart Then
                xmid = xStart
            End If
        Else
            If xmid < x2 Then
                xmid = x2 + Abs(x1 - xmid)
            End If
            If xmid > xEnd Then
                xmid = xEnd
            End If
        End If

        ' If the bracket is no wider than tol, one end is pushed out by the gap to x2 so the
        ' global search gets a usable interval.
        If Abs(xmid - x1) <= tol Then
            If x2 < xmid Then
                x1 = x2 - Abs(xmid - x2)
            Else
                xmid = x2 + Abs(x2 - xmid)
            End If
        End If

        ' The bracket may come out with xStart above xEnd; Golden measures the interval with Abs,
        ' so either order works.
        xStart = x1
        xEnd = xmid


    End Function

    ''' <summary>
    ''' Golden-section search for the scale factor between ax and bx that minimises the chosen
    ''' error; the midpoint goes to xmin and the error there is returned.
    ''' </summary>
    Private Function Golden(ByVal ax As Single, _
                            ByVal bx As Single, _
                            ByVal tol As Single, _
                            ByRef xmin As Single, _
                            ByVal bLocalSearch As Boolean, _
                            ByVal nCellx As Byte) As Single

        Dim r, c As Single
        Dim x1, x2, err1, err2 As Single

        ' r ≈ 0.618 and c ≈ 0.382 place the two probes; for 0 to 100 they start at 38.2 and 61.8.
        r = (Math.Sqrt(5) - 1) / 2
        c = 1 - r

        x1 = ax + c * (bx - ax)
        If bLocalSearch = True Then
            err1 = DODerr_LocalMax_Func(x1, nCellx)
        Else
            err1 = DODerr_GlobalMax_Func(x1, nCellx)
        End If

        x2 = ax + r * (bx - ax)
        If bLocalSearch = True Then
            err2 = DODerr_LocalMax_Func(x2, nCellx)
        Else
            err2 = DODerr_GlobalMax_Func(x2, nCellx)
        End If

        While Abs(bx - ax) > tol
            ' The side with the larger error is dropped, and the surviving probe is reused so that
            ' each pass needs only one new evaluation.
            If Abs(err1) > Abs(err2) Then
                ax = x1
                x1 = x2
                err1 = err2
                x2 = ax + r * (bx - ax)
                If bLocalSearch = True Then
                    err2 = DODerr_LocalMax_Func(x2, nCellx)
                Else
                    err2 = DODerr_GlobalMax_Func(x2, nCellx)
                End If
            Else
                bx = x2
                x2 = x1
                err2 = err1
                x1 = ax + c * (bx - ax)
                If bLocalSearch = True Then
                    err1 = DODerr_LocalMax_Func(x1, nCellx)
                Else
                    err1 = DODerr_GlobalMax_Func(x1, nCellx)
                End If
            End If
        End While

        ' The final estimate is the midpoint of an interval at most tol wide.
        xmin = (ax + bx) / 2

        If bLocalSearch = True Then
            Golden = DODerr_LocalMax_Func(xmin, nCellx)
        Else
            Golden = DODerr_GlobalMax_Func(xmin, nCellx)
        End If

    End Function


End Class
