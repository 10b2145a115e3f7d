' Example COM client: creates the class by its ProgId and calls it late-bound.
' Arguments: log CSV, number of points, skip time in s, voltage step in mV, cell (0 to 3),
' then one or more chemistry files (one table a line: its name, then its values).
Module Program
    Sub Main(ByVal args() As String)
        Dim objChem As Object
        Dim nCell As Byte
        Dim bSingleRb As Boolean
        Dim strFields() As String
        Dim strRa As String
        Dim i, f As Integer

        If args.Length < 6 Then
            Console.WriteLine("usage: Example.exe LOG POINTS SKIP_S DELTA_MV CELL CHEM [CHEM ...]")
            Exit Sub
        End If

        objChem = CreateObject("ClassLibrary1.ComCls_ChemSelect")
        nCell = CByte(args(4))
        objChem.Read_CSVFile(args(0), CShort(args(1)), CSng(args(2)), CSng(args(3)))
        If objChem.g_shtTotalPoint = 0 Then Exit Sub

        For f = 5 To args.Length - 1
            bSingleRb = False
            For Each strLine As String In IO.File.ReadAllLines(args(f))
                strFields = strLine.Split(","c)
                If strFields(0) = "R_b_Single" Then bSingleRb = True
                For i = 1 To strFields.Length - 1
                    objChem.Read_ChemData(strFields(0), CShort(i - 1), CShort(strFields(i)))
                Next
            Next

            Console.WriteLine(IO.Path.GetFileName(args(f)))
            Console.WriteLine("  chemistry error: " & objChem.Cal_ChemError(nCell))
            Console.WriteLine("  DOD1: " & objChem.Read_DOD1n2(nCell, 0) & "  DOD2: " & objChem.Read_DOD1n2(nCell, 1))
            Console.WriteLine("  Qmax: " & objChem.ReportQmax_ValidateRa(nCell, bSingleRb))
            strRa = ""
            For i = 0 To 14
                strRa = strRa & " " & objChem.Return_NewRaTable(CShort(i))
            Next
            Console.WriteLine("  new Ra table:" & strRa)
        Next
    End Sub
End Module
