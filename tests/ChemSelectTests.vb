Imports Xunit

' The example's sample log was made from chem_a.csv: DOD 10 % to 76.67 %, 4000 charge units at
' -2000 mA, Qmax 6000, temperature 300, cell n with R_a0 times 1 + 0.05 n.
Public Class ChemSelectTests

    ''' <summary>
    ''' Builds the full path of a sample file copied next to the test assembly, so the tests do not
    ''' depend on the working directory.
    ''' </summary>
    Private Shared Function Sample(ByVal strName As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strName)
    End Function

    ''' <summary>
    ''' Creates a fresh COM object through its ProgId and loads log.csv with 50 points requested, so
    ''' each test starts from unshared state.
    ''' </summary>
    Private Shared Function LoadLog(ByVal sngSkipTimeSec As Single, ByVal sngDelta_mV As Single) As Object
        Dim objChem As Object = CreateObject("ClassLibrary1.ComCls_ChemSelect")
        objChem.Read_CSVFile(Sample("log.csv"), CShort(50), sngSkipTimeSec, sngDelta_mV)
        Return objChem
    End Function

    ''' <summary>
    ''' Loads the log with no skip time and a 50 mV step, then feeds one chemistry file: field 0
    ''' names the table and field i goes to index i - 1. Each value passes through CShort, so the
    ''' file must hold integers that fit in Short.
    ''' </summary>
    Private Shared Function LoadLogAndChem(ByVal strChemFile As String) As Object
        Dim objChem As Object = LoadLog(0, 50)
        Dim strFields() As String
        For Each strLine As String In IO.File.ReadAllLines(Sample(strChemFile))
            strFields = strLine.Split(","c)
            For i As Integer = 1 To strFields.Length - 1
                objChem.Read_ChemData(strFields(0), CShort(i - 1), CShort(strFields(i)))
            Next
        Next
        Return objChem
    End Function

    ''' <summary>
    ''' Reads the 15 entries, 0 to 14, of the Ra table left by the latest ReportQmax_ValidateRa
    ''' call.
    ''' </summary>
    Private Shared Function ReadRaTable(ByVal objChem As Object) As Single()
        Dim sngRa(14) As Single
        For i As Integer = 0 To 14
            sngRa(i) = objChem.Return_NewRaTable(CShort(i))
        Next
        Return sngRa
    End Function

    <Fact>
    Public Sub Read_CSVFile_KeepsScheduledSamplesRestVoltagesAndCharge()
        Dim objChem As Object = LoadLog(0, 50)
        ' With 50 points requested, 51 samples are expected.
        Assert.Equal(51, CInt(objChem.g_shtTotalPoint))
        Assert.Equal(4075.0F, CSng(objChem.g_sngVocv1(3)))
        Assert.Equal(3685.0F, CSng(objChem.g_sngVocv2(3)))
        Assert.Equal(4000.0, CDbl(objChem.g_sngQTotal), 2)
        Assert.Equal(0.0F, CSng(objChem.g_sngQPass(0)))
        Assert.Equal(3957.0F, CSng(objChem.g_sngVorg(3, 0)))
        ' A later log with more samples than the one before it on the same object.
        objChem.Read_CSVFile(Sample("log.csv"), CShort(20), 0.0F, 50.0F)
        objChem.Read_CSVFile(Sample("log.csv"), CShort(50), 0.0F, 50.0F)
        Assert.Equal(51, CInt(objChem.g_shtTotalPoint))
    End Sub

    <Fact>
    Public Sub Read_CSVFile_SkipTimeStartsSamplingLaterButCountsItsCharge()
        Dim objChem As Object = LoadLog(30, 50)
        ' A 30 s skip gives one sample fewer than the run without a skip. The charge passed before
        ' the first kept sample shows up in g_sngQPass(0), and g_sngQTotal stays 4000.
        Assert.Equal(50, CInt(objChem.g_shtTotalPoint))
        Assert.Equal(80.0, CDbl(objChem.g_sngQPass(0)), 2)
        Assert.Equal(3960.0F, CSng(objChem.g_sngVorg(0, 0)))
        Assert.Equal(4000.0, CDbl(objChem.g_sngQTotal), 2)
    End Sub

    <Fact>
    Public Sub Read_CSVFile_VoltageStepKeepsExtraSamples()
        Dim objChem As Object = LoadLog(0, 8)
        ' An 8 mV step keeps samples beyond the 51 that the schedule keeps.
        Assert.InRange(CInt(objChem.g_shtTotalPoint), 52, 61)
        ' The last kept row is before the last discharge row; the charge in between still counts.
        Assert.Equal(4000.0, CDbl(objChem.g_sngQTotal), 2)
    End Sub

    <Fact>
    Public Sub Cal_ChemError_SmallForTheLogsChemistryLargerForAnother()
        ' chem_a.csv is the chemistry the log was made from, so its error is expected near zero.
        ' chem_b.csv is expected to give at least 2.
        Assert.InRange(CSng(LoadLogAndChem("chem_a.csv").Cal_ChemError(CByte(0))), 0.0F, 0.5F)
        Assert.InRange(CSng(LoadLogAndChem("chem_b.csv").Cal_ChemError(CByte(0))), 2.0F, 99.0F)
    End Sub

    <Fact>
    Public Sub Cal_ChemError_Is100WhereBothRestsMapToTheSameDOD()
        Dim objChem As Object = LoadLogAndChem("chem_a.csv")
        ' Setting all 40 OCVa entries to 3000 flattens the curve, so both rest voltages map to the
        ' same DOD.
        For i As Integer = 0 To 39
            objChem.Read_ChemData("OCVa", CShort(i), CShort(3000))
        Next
        Assert.Equal(100.0F, CSng(objChem.Cal_ChemError(CByte(0))))
    End Sub

    <Fact>
    Public Sub Read_DOD1n2_GivesTheDODOfBothRests()
        Dim objChem As Object = LoadLogAndChem("chem_a.csv")
        ' Cal_ChemError runs first, and then the DOD of each rest is read. The expected values are
        ' near 10 % and 76.67 %, the DOD range of the log.
        objChem.Cal_ChemError(CByte(0))
        Assert.InRange(CSng(objChem.Read_DOD1n2(CByte(0), CByte(0))), 9.9F, 10.1F)
        Assert.InRange(CSng(objChem.Read_DOD1n2(CByte(0), CByte(1))), 76.5F, 76.8F)
    End Sub

    <Fact>
    Public Sub ReportQmax_ValidateRa_GivesBackQmaxAndTheRaTableOfEachCell()
        Dim objChem As Object = LoadLogAndChem("chem_a.csv")
        ' Line index 2 of chem_a.csv is its Ra table. Field 0 is the name, so entry i is field i +
        ' 1.
        Dim strRa() As String = IO.File.ReadAllLines(Sample("chem_a.csv"))(2).Split(","c)
        Dim sngRa() As Single
        For nCell As Integer = 0 To 3
            Assert.InRange(CSng(objChem.ReportQmax_ValidateRa(CByte(nCell), False)), 5950.0F, 6050.0F)
            sngRa = ReadRaTable(objChem)
            For i As Integer = 0 To 14
                ' Cell n is expected to scale by 1 + 0.05 n. For cell 2 that is 1.1 times the file
                ' value, within 2 %.
                Assert.InRange(sngRa(i) / (CSng(strRa(i + 1)) * (1 + 0.05F * nCell)), 0.98F, 1.02F)
            Next
        Next
        ' Fewer than 40 samples.
        objChem.Read_CSVFile(Sample("log.csv"), CShort(20), 0.0F, 50.0F)
        ' Qmax stays near 6000 after a reload with only 20 points.
        Assert.InRange(CSng(objChem.ReportQmax_ValidateRa(CByte(0), False)), 5950.0F, 6050.0F)
    End Sub

    <Fact>
    Public Sub ReportQmax_ValidateRa_Is0WhereAnUpdatedRaEntryIsNegative()
        Dim objChem As Object = LoadLogAndChem("chem_a.csv")
        ' An OCV curve below the first discharge voltages makes Ra at DOD 0 negative.
        For i As Integer = 0 To 39
            ' OCVa runs from 3900 down to 3861, one mV per entry.
            objChem.Read_ChemData("OCVa", CShort(i), CShort(3900 - i))
        Next
        Assert.Equal(0.0F, CSng(objChem.ReportQmax_ValidateRa(CByte(0), False)))
    End Sub

    <Fact>
    Public Sub ReportQmax_ValidateRa_SingleRbTableReferredToTheSameTemperature()
        ' chem_b.csv holds R_a0_Single = R_a0 and R_b_Single = R_b_hi; the log is at 300.
        Dim objChem As Object = LoadLogAndChem("chem_b.csv")
        Dim sngTwoTables(), sngSingle() As Single
        Assert.NotEqual(0.0F, CSng(objChem.ReportQmax_ValidateRa(CByte(0), False)))
        sngTwoTables = ReadRaTable(objChem)
        Assert.NotEqual(0.0F, CSng(objChem.ReportQmax_ValidateRa(CByte(0), True)))
        sngSingle = ReadRaTable(objChem)
        For i As Integer = 0 To 14
            ' At the log's temperature of 300, the single-table path and the two-table path are
            ' expected to give the same Ra table to 3 decimal places.
            Assert.Equal(sngTwoTables(i), sngSingle(i), 3)
        Next
    End Sub
End Class
