Imports System.Configuration
Imports Cylaza.Mediware.CAS.Core
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain
    'Department issue: issue numbers, batch stock, saving, listing and removing issues
    Public Class DepartmentIssueBLL

        ''' <summary>
        ''' Each call opens a new connection from the "Store" connection string; the caller owns it
        ''' and closes it by disposing it in a Using block.
        ''' </summary>
        Private Shared Function OpenConnection() As NpgsqlConnection
            Dim con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Store").ConnectionString)
            con.Open()
            Return con
        End Function

        ''' <summary>
        ''' Runs one query on a connection of its own and returns all its rows; the connection is
        ''' disposed before returning, so the filled DataTable no longer depends on it.
        ''' </summary>
        Private Shared Function GetTable(ByVal sSql As String, ByVal ParamArray arrParams() As NpgsqlParameter) As DataTable
            Dim dt As New DataTable
            Using con As NpgsqlConnection = OpenConnection(), cmd As New NpgsqlCommand(sSql, con)
                cmd.Parameters.AddRange(arrParams)
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        'Next issue number of the outlet: numbers are counted on the outlet, so a removed issue's number is not given again
        Public Function GenerateIssueNo(ByVal sOutlet As String) As String
            ' The counter is only read here and moves only when SaveDepatmentIssue commits, so
            ' repeated calls before a save return the same number.
            Using con As NpgsqlConnection = OpenConnection(), cmd As New NpgsqlCommand("SELECT ou_lastissue + 1 FROM outlet WHERE ou_code = @ou", con)
                cmd.Parameters.AddWithValue("ou", sOutlet)
                ' Padded to at least six digits: with ou_lastissue 41 the query gives 42 and the
                ' result is "DI000042".
                Return "DI" & CInt(cmd.ExecuteScalar()).ToString("000000")
            End Using
        End Function

        'Batches of the medicine that the outlet holds in stock, earliest expiry first
        Public Function GeBatchDetailsForMedicine(ByVal sMedCode As String, ByVal sOutlet As String) As DataTable
            ' Only this outlet's batches with packs left (itn_qty > 0) are listed, and equal
            ' expiry dates fall back to the batch serial so the order is fixed. Dates come back as
            ' DD/MM/YYYY text, and the inner join drops a batch whose tax code has no tax row.
            Return GetTable("SELECT b.itc_batchno AS ""ITC_BATCHNO"", to_char(b.itd_expdate, 'DD/MM/YYYY') AS ""ITD_EXPDATE"", b.itn_prate AS ""ITN_PRATE"", " &
                            "b.itc_purtype AS ""ITC_PURTYPE"", b.itc_mrptype AS ""ITC_MRPTYPE"", b.itn_strip AS ""ITN_STRIP"", b.su_code AS ""SU_CODE"", " &
                            "b.itn_pack AS ""ITN_PACK"", b.tx_code AS ""TX_CODE"", t.txn_salper AS ""TXN_SALPER"", to_char(b.itd_docdt, 'DD/MM/YYYY') AS ""ITD_DOCDT"", " &
                            "b.itc_docno AS ""ITC_DOCNO"", b.itc_doctype AS ""ITC_DOCTYPE"", b.itn_qty AS ""ITN_QTY"", b.itc_slno AS ""ITC_SLNO"", " &
                            "b.itn_loose AS ""ITN_LOOSE"", b.itn_mrp AS ""ITN_MRP"" " &
                            "FROM batch b JOIN tax t ON t.tx_code = b.tx_code " &
                            "WHERE b.it_code = @it AND b.ou_code = @ou AND b.itn_qty > 0 ORDER BY b.itd_expdate, b.itc_slno",
                            New NpgsqlParameter("it", sMedCode), New NpgsqlParameter("ou", sOutlet))
        End Function

        'Saves the issue and its batch lines and takes the quantities off the batches; False when a batch no longer holds its quantity
        Public Function SaveDepatmentIssue(ByVal objMaster As DepartmentIssueDto, ByVal lstDetails As List(Of DepartmentIssueDto)) As Boolean
            ' One transaction covers the stock updates, the counter, the header and the lines, so
            ' either the whole issue is stored with its stock change or nothing is.
            Using con As NpgsqlConnection = OpenConnection(), tran As NpgsqlTransaction = con.BeginTransaction()
                ' Stock is taken before anything is inserted; with an empty list this loop does
                ' nothing and the header is still written.
                For Each objLine As DepartmentIssueDto In lstDetails
                    ' The WHERE clause matches only when this outlet's batch still holds at least
                    ' the asked packs and loose units, so a batch drained by another issue since
                    ' the page was loaded is left unchanged.
                    Using cmd As New NpgsqlCommand("UPDATE batch SET itn_qty = itn_qty - @qty, itn_loose = itn_loose - @loose " &
                                                   "WHERE itc_slno = @slno AND ou_code = @ou AND itn_qty >= @qty AND itn_loose >= @loose", con, tran)
                        cmd.Parameters.AddWithValue("qty", objLine.IDN_QTY)
                        cmd.Parameters.AddWithValue("loose", objLine.IDN_LOOSE)
                        cmd.Parameters.AddWithValue("slno", CInt(objLine.ITC_SLNO))
                        cmd.Parameters.AddWithValue("ou", objMaster.Ou_COde)
                        ' No changed row means a short or unknown batch, and the rollback undoes
                        ' the lines already deducted. For example, a batch down to 20 with a line
                        ' of 80 matches nothing and the save returns False.
                        If cmd.ExecuteNonQuery() = 0 Then
                            tran.Rollback()
                            Return False
                        End If
                    End Using
                Next

                Dim iSlno As Integer
                ' The outlet counter is raised in the same transaction as the header insert, so
                ' the number GenerateIssueNo showed is used up here; DeleteDepartmentIssue never
                ' lowers it.
                Using cmd As New NpgsqlCommand("UPDATE outlet SET ou_lastissue = ou_lastissue + 1 WHERE ou_code = @ou; " &
                                               "INSERT INTO issue (ou_code, im_no, imc_oucode, imn_amount, user_code, ho_code) " &
                                               "VALUES (@ou, @no, @dep, @amount, @user, @ho) RETURNING im_slno", con, tran)
                    cmd.Parameters.AddWithValue("ou", objMaster.Ou_COde)
                    cmd.Parameters.AddWithValue("no", objMaster.IM_NO)
                    cmd.Parameters.AddWithValue("dep", objMaster.IMC_OUCODE)
                    cmd.Parameters.AddWithValue("amount", objMaster.IMN_AMOUNT)
                    cmd.Parameters.AddWithValue("user", objMaster.UserCode)
                    cmd.Parameters.AddWithValue("ho", objMaster.MultiHospitalCode)
                    ' The UPDATE yields no rows, so the scalar is the new issue's im_slno from
                    ' RETURNING, which the lines below point to.
                    iSlno = CInt(cmd.ExecuteScalar())
                End Using

                ' Each line is stored against that serial with the batch serial, quantities and
                ' prices given by the caller; the stock was already taken above.
                For Each objLine As DepartmentIssueDto In lstDetails
                    Using cmd As New NpgsqlCommand("INSERT INTO issue_line (im_slno, itc_slno, it_code, idn_qty, idn_loose, idn_qoh, idn_amount, itn_prate, itn_mrp, itn_actmrp) " &
                                                   "VALUES (@im, @slno, @it, @qty, @loose, @qoh, @amount, @prate, @mrp, @actmrp)", con, tran)
                        cmd.Parameters.AddWithValue("im", iSlno)
                        cmd.Parameters.AddWithValue("slno", CInt(objLine.ITC_SLNO))
                        cmd.Parameters.AddWithValue("it", objLine.IT_CODE)
                        cmd.Parameters.AddWithValue("qty", objLine.IDN_QTY)
                        cmd.Parameters.AddWithValue("loose", objLine.IDN_LOOSE)
                        cmd.Parameters.AddWithValue("qoh", objLine.IDN_QOH)
                        cmd.Parameters.AddWithValue("amount", objLine.IDN_AMOUNT)
                        cmd.Parameters.AddWithValue("prate", objLine.ITN_PRATE)
                        cmd.Parameters.AddWithValue("mrp", objLine.ITN_MRP)
                        cmd.Parameters.AddWithValue("actmrp", objLine.ITN_ACTMRP)
                        cmd.ExecuteNonQuery()
                    End Using
                Next

                ' Reached only when every statement succeeded; an exception before it leaves the
                ' transaction uncommitted, and disposing it rolls it back.
                tran.Commit()
                Return True
            End Using
        End Function

        'Issues saved by the outlet; all of them when sIssueNo is ""
        Public Function GetMasterData(ByVal sOutlet As String, ByVal sIssueNo As String) As DataTable
            ' Slno numbers the returned rows from 1 in serial order. ReqNo is the serial as text,
            ' the same form GetChildTableData compares its sReqNo with. The inner join on
            ' imc_oucode gives the department name, so an issue whose department has no outlet row
            ' is not listed.
            Return GetTable("SELECT row_number() OVER (ORDER BY m.im_slno) AS ""Slno"", m.im_slno::text AS ""ReqNo"", m.im_no AS ""IssueNo"", " &
                            "o.ou_name AS ""DepName"", m.imc_oucode AS ""DepCode"", to_char(m.imd_date, 'DD/MM/YYYY') AS ""RequestDate"", m.imn_amount AS ""Amount"" " &
                            "FROM issue m JOIN outlet o ON o.ou_code = m.imc_oucode " &
                            "WHERE m.ou_code = @ou AND (@no = '' OR m.im_no = @no) ORDER BY m.im_slno",
                            New NpgsqlParameter("ou", sOutlet), New NpgsqlParameter("no", sIssueNo))
        End Function

        'Lines of one issue, each with its batch as the batch grid shows it
        Public Function GetChildTableData(ByVal sIssueNo As String, ByVal sOutlet As String, ByVal sReqNo As String) As DataTable
            ' The issue must match on number, outlet and serial together. Quantities and prices
            ' come from the stored line, while BActQty and BActLoose show what the batch holds
            ' now. Removed is a constant 0, and BType spells out MRP type code B, N or P, giving
            ' null for any other code.
            Return GetTable("SELECT l.it_code AS ""MedCode"", md.it_name AS ""MedDesc"", l.idn_qty AS ""Qty"", l.idn_loose AS ""Loose"", 0 AS ""Removed"", " &
                            "md.mcc_breakable AS ""Breakable"", md.mcn_breakableqty AS ""BreakableQty"", b.itc_batchno AS ""BatchCode"", " &
                            "to_char(b.itd_expdate, 'DD/MM/YYYY') AS ""BExpDate"", l.idn_qty AS ""BQty"", b.itn_qty AS ""BActQty"", l.idn_loose AS ""BLoose"", " &
                            "b.itn_loose AS ""BActLoose"", CASE b.itc_mrptype WHEN 'B' THEN 'Box' WHEN 'N' THEN 'No' WHEN 'P' THEN 'Pack' END AS ""BType"", " &
                            "l.itn_actmrp AS ""BMrp"", l.itn_mrp AS ""BAmount"", l.itn_prate AS ""BPRate"", b.itc_purtype AS ""BPurType"", b.itc_mrptype AS ""BMrpType"", " &
                            "b.itn_strip AS ""BStrip"", md.mcc_stockable AS ""BStockable"", md.mcc_batchrqd AS ""BBatchRod"", l.idn_qoh AS ""BQoH"", " &
                            "b.su_code AS ""BSUCode"", b.itn_pack AS ""BItnPack"", b.tx_code AS ""BTxCode"", t.txn_salper AS ""BTxSlaper"", " &
                            "to_char(b.itd_docdt, 'DD/MM/YYYY') AS ""BDocDt"", b.itc_docno AS ""BDocNo"", b.itc_doctype AS ""BDocType"", b.itc_slno AS ""BItcSlno"" " &
                            "FROM issue m JOIN issue_line l ON l.im_slno = m.im_slno JOIN batch b ON b.itc_slno = l.itc_slno " &
                            "JOIN medicine md ON md.it_code = l.it_code JOIN tax t ON t.tx_code = b.tx_code " &
                            "WHERE m.im_no = @no AND m.ou_code = @ou AND m.im_slno::text = @req ORDER BY md.it_name, b.itd_expdate",
                            New NpgsqlParameter("no", sIssueNo), New NpgsqlParameter("ou", sOutlet), New NpgsqlParameter("req", sReqNo))
        End Function

        'Outlets whose name holds the term, for the outlet lookup
        Public Function GetOutlets(ByVal sTerm As String) As DataTable
            ' ILIKE matches the term anywhere in the name regardless of case; an empty term
            ' matches every outlet.
            Return GetTable("SELECT ou_code AS ""Code"", ou_name AS ""Name"" FROM outlet WHERE ou_name ILIKE '%' || @term || '%' ORDER BY ou_name",
                            New NpgsqlParameter("term", sTerm))
        End Function

        'Medicines that the outlet holds in stock whose name holds the term, for the medicine lookup
        Public Function GetMedicines(ByVal sOutlet As String, ByVal sTerm As String) As DataTable
            ' The batch conditions sit in the inner join, so a medicine with no stocked batch at
            ' this outlet is left out. Qoh sums packs over those batches and Amount is their
            ' highest MRP; batches of 40 and 60 give a Qoh of 100.
            Return GetTable("SELECT m.it_code AS ""Code"", m.it_name AS ""Name"", sum(b.itn_qty) AS ""Qoh"", m.mcc_stockable AS ""Stockable"", " &
                            "max(b.itn_mrp) AS ""Amount"", m.mcc_breakable AS ""Breakable"", m.mcn_breakableqty AS ""BreakableQty"", m.mcc_batchrqd AS ""BatchRqd"" " &
                            "FROM medicine m JOIN batch b ON b.it_code = m.it_code AND b.ou_code = @ou AND b.itn_qty > 0 " &
                            "WHERE m.it_name ILIKE '%' || @term || '%' GROUP BY m.it_code ORDER BY m.it_name",
                            New NpgsqlParameter("ou", sOutlet), New NpgsqlParameter("term", sTerm))
        End Function

        'Puts the issue's quantities back on their batches and removes the issue; False when there was none to remove
        Public Function DeleteDepartmentIssue(ByVal objIssue As DepartmentIssueDto) As Boolean
            ' Both statements run as one command in one transaction. The batches named by the
            ' issue's lines get their packs and loose units back first, while the issue can still
            ' be joined, and then the issue row is deleted.
            Using con As NpgsqlConnection = OpenConnection(), tran As NpgsqlTransaction = con.BeginTransaction(),
                  cmd As New NpgsqlCommand("UPDATE batch b SET itn_qty = b.itn_qty + l.idn_qty, itn_loose = b.itn_loose + l.idn_loose " &
                                           "FROM issue m JOIN issue_line l ON l.im_slno = m.im_slno " &
                                           "WHERE b.itc_slno = l.itc_slno AND m.ou_code = @ou AND m.im_no = @no; " &
                                           "DELETE FROM issue WHERE ou_code = @ou AND im_no = @no", con, tran)
                cmd.Parameters.AddWithValue("ou", objIssue.Ou_COde)
                cmd.Parameters.AddWithValue("no", objIssue.IM_NO)
                ' The count covers both statements, so an unknown issue number gives 0 and False;
                ' committing then changes nothing.
                Dim iRemoved As Integer = cmd.ExecuteNonQuery()
                tran.Commit()
                Return iRemoved > 0
            End Using
        End Function

    End Class
End Namespace
