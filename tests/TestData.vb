Imports Xunit
Imports Npgsql

' Test data: each test stocks medicines of its own in the signed-in store (ST01), so that tests
' don't depend on each other or on the seed, and reads the stock back from the database.
Public Module TestData
    Private ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("DB_CONNECTION"),
        "Host=127.0.0.1;Database=deptissue;Username=deptissue;Password=deptissue")
    Public Const Store As String = "ST01"

    Private Function Execute(sSql As String, ParamArray values() As Object) As List(Of Object)
        Using con As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand(sSql, con)
            con.Open()
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            Dim result As New List(Of Object)
            Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    result.Add(reader.GetValue(0))
                End While
            End Using
            Return result
        End Using
    End Function

    ' A new breakable medicine (10 units a pack, 12% tax) with one ST01 batch per quantity, earliest
    ' expiry first; the MRP of the n-th batch is 10 + n.  Returns its code.
    Public Function NewMedicine(ParamArray quantities() As Integer) As String
        Dim sCode As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
        Execute("INSERT INTO medicine (it_code, it_name, mcc_breakable, mcn_breakableqty) VALUES (@p0, @p1, 'Y', 10)", sCode, "Test " & sCode)
        For i As Integer = 0 To quantities.Length - 1
            Execute("INSERT INTO batch (ou_code, it_code, itc_batchno, itd_expdate, itn_qty, itn_loose, itn_prate, itn_mrp, itn_strip, su_code, itn_pack, tx_code, itd_docdt, itc_docno, itc_doctype) " &
                    "VALUES ('ST01', @p0, @p1, DATE '2027-01-01' + @p2, @p3, 5, 8, @p4, 10, 'STR', 10, 'GST12', DATE '2026-11-01', 'GRN1', 'GRN')",
                    sCode, sCode & "-B" & (i + 1), i * 30, quantities(i), 10 + i)
        Next
        Return sCode
    End Function

    ' The quantity of each of the medicine's ST01 batches, earliest expiry first
    Public Function Stock(sCode As String) As Integer()
        Return Execute("SELECT itn_qty FROM batch WHERE it_code = @p0 AND ou_code = 'ST01' ORDER BY itd_expdate", sCode).Select(Function(o) CInt(o)).ToArray()
    End Function

    Public Function IssueCount(sIssueNo As String) As Integer
        Return CInt(Execute("SELECT count(*) FROM issue WHERE ou_code = 'ST01' AND im_no = @p0", sIssueNo)(0))
    End Function

    ' Fills the entry row as the medicine lookup does, enters the quantity and asks for the batches (btndummy)
    Public Sub Choose(page As PageClient, sCode As String, iQty As Integer)
        page.Form(page.Footer("txtMedName")) = "Test " & sCode
        page.Form(page.Footer("hidMedCode")) = sCode
        page.Form(page.Footer("hidQoh")) = Stock(sCode).Sum().ToString()
        page.Form(page.Footer("hidStockable")) = "Y"
        page.Form(page.Footer("hidAmount")) = "10"
        page.Form(page.Footer("hidbreakable")) = "Y"
        page.Form(page.Footer("hidbreakableQty")) = "10"
        page.Form(page.Footer("hidBatchRqd")) = "Y"
        page.Form(page.Footer("TxtQty")) = iQty.ToString()
        page.Press("btndummy")
    End Sub

    ' Chooses the medicine and quantity, then adds the line (AddRow)
    Public Sub AddLine(page As PageClient, sCode As String, iQty As Integer)
        Choose(page, sCode, iQty)
        page.Press(page.Footer("imgAdd"), True)
    End Sub

    ' Saves an issue of the given lines (code, quantity, ...) to sOutlet; returns the page and the issue's number
    Public Function SaveIssue(sOutlet As String, ParamArray lines() As Object) As (Page As PageClient, IssueNo As String)
        Dim page As PageClient = PageClient.Open()
        For i As Integer = 0 To lines.Length - 1 Step 2
            AddLine(page, CStr(lines(i)), CInt(lines(i + 1)))
        Next
        Dim sIssueNo As String = page.Form("TxtIssueNo")
        page.Form("hidOutletCode") = sOutlet
        page.Press("BtnSave")
        Assert.Contains("Entry Saved Successfully", page.Messages())
        Return (page, sIssueNo)
    End Function
End Module
