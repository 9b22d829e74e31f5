Imports Cylaza.Mediware.CAS
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Data
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Partial Class Store_DepartmentIssue
    Inherits System.Web.UI.Page
#Region "Variable Declaration"
    ''' <summary>
    ''' Issue number produced by FillIssueNo. The page object is rebuilt on every request, so this
    ''' value lives only for the request that generated it; the number itself is carried to later
    ''' postbacks by TxtIssueNo.
    ''' </summary>
    Private _DocNo As String = ""
    ''' <summary>
    ''' Shared helper used here for error logging and for sending client script to the browser
    ''' through RunScript.
    ''' </summary>
    Dim _genFun As New GenFunction
    ''' <summary>
    ''' Working table of chosen batch rows for one request. FillChildRepeater gives it its columns,
    ''' and AddRow and BtnCalculate_Click fill it from RptAllData and the batch grid. It starts with
    ''' no columns and no rows on each request.
    ''' </summary>
    Dim _DtChildtab As New DataTable
#End Region

    'Fill Issue Number Shall be Generated from Outlet Wise
    Private Sub FillIssueNo()
        ' Asks the business layer for the next issue number of the outlet held in session and
        ' stamps today's server date as dd/MM/yyyy. If the session OutletCode is missing, ToString
        ' throws before either box is written, and the catch only logs it.
        Dim objIssue As New DepartmentIssueBLL
        Try
            Dim currentOutlet As String = Session("OutletCode").ToString()

            ' _DocNo keeps the number for this request only; SaveDepartmentIssue reads TxtIssueNo
            ' again, so the textbox value is what gets saved.
            _DocNo = objIssue.GenerateIssueNo(currentOutlet)
            TxtIssueNo.Value = _DocNo

            txtDate.Value = Date.Now.Date.ToString("dd/MM/yyyy")

        Catch ex As Exception
            ' Logs the method name, message and requested URL; no message is shown to the user, so
            ' the boxes keep whatever they held before.
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    'Fill Ghead First Time AddItems, BatchDetail Repeaters
    Public Sub FillRepeater()
        ' Binds empty tables so both repeaters render with no item rows. The footer of RptAddItems
        ' is where a medicine is entered, and the handlers below reach it as the last child
        ' control of the repeater. Column names must match the binding expressions in the item
        ' templates.
        Dim DtAddItems As New DataTable
        DtAddItems.Columns.Add("Slno")
        DtAddItems.Columns.Add("MedDesc")
        DtAddItems.Columns.Add("MedCode")
        DtAddItems.Columns.Add("Qty")
        DtAddItems.Columns.Add("Loose")

        Dim DtBatchDet As New DataTable
        DtBatchDet.Columns.Add("BatchCode")
        DtBatchDet.Columns.Add("BQty")
        DtBatchDet.Columns.Add("BLoose")
        DtBatchDet.Columns.Add("BType")
        DtBatchDet.Columns.Add("BMrp")
        DtBatchDet.Columns.Add("BAmount")

        RptAddItems.DataSource = DtAddItems
        RptAddItems.DataBind()

        RptBatchDet.DataSource = DtBatchDet
        RptBatchDet.DataBind()
    End Sub

    'Fill Ghead only Batchdetail Repeaters because first time AddItems holdsthe data
    Public Sub FillBatchRepeater()
        ' Uses the same empty batch schema as FillRepeater but leaves RptAddItems alone. It runs
        ' after an item is added or the entry row is cleared, so the batch grid empties while
        ' added items keep their rows.
        Dim DtBatchDet As New DataTable
        DtBatchDet.Columns.Add("BatchCode")
        DtBatchDet.Columns.Add("BQty")
        DtBatchDet.Columns.Add("BLoose")
        DtBatchDet.Columns.Add("BType")
        DtBatchDet.Columns.Add("BMrp")
        DtBatchDet.Columns.Add("BAmount")

        RptBatchDet.DataSource = DtBatchDet
        RptBatchDet.DataBind()
    End Sub

    ''' <summary>
    ''' Gives _DtChildtab the column set that mirrors the hidA... hidden fields of RptAllData. Call
    ''' it at most once per request and before any rows are added, because a second call would add
    ''' columns that already exist. Amount is the only typed column (Double); every other value is
    ''' stored as text and converted where it is read.
    ''' </summary>
    Public Sub FillChildRepeater()
        _DtChildtab.Columns.Add("MedCode")
        _DtChildtab.Columns.Add("Qty")
        _DtChildtab.Columns.Add("Loose")
        _DtChildtab.Columns.Add("BatchNo")
        _DtChildtab.Columns.Add("PRate")
        _DtChildtab.Columns.Add("Amount", System.Type.GetType("System.Double"))
        _DtChildtab.Columns.Add("ExpDate")
        _DtChildtab.Columns.Add("PurType")
        _DtChildtab.Columns.Add("MrpType")
        _DtChildtab.Columns.Add("Mrp")
        _DtChildtab.Columns.Add("ActMrp")
        _DtChildtab.Columns.Add("Strip")
        _DtChildtab.Columns.Add("Stockable")
        _DtChildtab.Columns.Add("BatchRod")
        _DtChildtab.Columns.Add("QoH")
        _DtChildtab.Columns.Add("SUCode")
        _DtChildtab.Columns.Add("ItnPack")
        _DtChildtab.Columns.Add("TxCode")
        _DtChildtab.Columns.Add("TxSlaper")
        _DtChildtab.Columns.Add("DocDt")
        _DtChildtab.Columns.Add("DocNo")
        _DtChildtab.Columns.Add("DocType")
        _DtChildtab.Columns.Add("ItcSlno")
        _DtChildtab.Columns.Add("ActQty")
        _DtChildtab.Columns.Add("ActLoose")
    End Sub

    'Saving The Department Issue
    Private Sub SaveDepartmentIssue()
        ' Header DTO for the issue. In remove mode the same object is reused for every flagged
        ' row, so each delete call sees its own row's values written over the previous ones.
        Dim objIssueDto As New Core.DepartmentIssueDto
        ' Holds one DTO per batch row of RptAllData; header and lines go to the business layer
        ' together in a single call.
        Dim lstIssueDto As New List(Of Core.DepartmentIssueDto)
        Dim objIssueSveBll As New Domain.DepartmentIssueBLL
        Try
            ' hidRemovedMode picks the action. Empty means save the issue being built. "R", set
            ' when a saved entry is deleted from the list, means delete the flagged saved entries.
            ' Any other value does nothing.
            If hidRemovedMode.Value = "" Then
                'Validate the Page
                If ValidatePage() = False Then
                    ' Leaves before any DTO is filled; ValidatePage has already shown its own
                    ' message.
                    Exit Sub
                End If

                objIssueDto.IMC_OUCODE = hidOutletCode.Value
                objIssueDto.IM_NO = TxtIssueNo.Value
                objIssueDto.IMN_AMOUNT = CDbl(TxtAmount.Value)

                ' The user, outlet and hospital codes must be in session; a missing one throws,
                ' and the catch reports "Data Not Saved".
                objIssueDto.UserCode = Session("UserCode").ToString
                objIssueDto.Ou_COde = Session("OutletCode").ToString
                objIssueDto.MultiHospitalCode = Session("HoCode").ToString


                ' Each RptAllData item is one chosen batch of one medicine, and its hidden fields
                ' are copied into a line DTO. An empty numeric or date field (other than loose)
                ' makes CInt, CDbl or CDate throw, and the whole save is abandoned through the
                ' catch.
                With RptAllData
                    For i = 0 To RptAllData.Items.Count - 1
                        Dim objBatchDetails As New Core.DepartmentIssueDto
                        objBatchDetails.ITC_BATCHNO = DirectCast(.Items(i).FindControl("hidABatchNo"), HtmlInputHidden).Value
                        objBatchDetails.IDN_QTY = CInt(DirectCast(.Items(i).FindControl("hidAQty"), HtmlInputHidden).Value)
                        ' An empty loose value is saved as 0. IIf evaluates both branch
                        ' expressions, which here are only two reads of the same field.
                        objBatchDetails.IDN_LOOSE = CInt(IIf(DirectCast(.Items(i).FindControl("hidALoose"), HtmlInputHidden).Value = "", "0", DirectCast(.Items(i).FindControl("hidALoose"), HtmlInputHidden).Value))
                        objBatchDetails.ITN_PRATE = CDbl(DirectCast(.Items(i).FindControl("hidAPRate"), HtmlInputHidden).Value)
                        objBatchDetails.IDN_AMOUNT = CDbl(DirectCast(.Items(i).FindControl("hidAAmount"), HtmlInputHidden).Value)
                        objBatchDetails.ITD_EXPDATE = CDate(DirectCast(.Items(i).FindControl("hidAExpDate"), HtmlInputHidden).Value)
                        objBatchDetails.ITC_PURTYPE = DirectCast(.Items(i).FindControl("hidAPurType"), HtmlInputHidden).Value
                        objBatchDetails.ITC_DOCNO = DirectCast(.Items(i).FindControl("hidADocNo"), HtmlInputHidden).Value
                        objBatchDetails.ITC_DOCTYPE = DirectCast(.Items(i).FindControl("hidADocType"), HtmlInputHidden).Value
                        objBatchDetails.ITD_DOCDT = CDate(DirectCast(.Items(i).FindControl("hidADocDt"), HtmlInputHidden).Value)
                        ' Ou_COde on each line is the issuing outlet from session, while
                        ' IMC_OUCODE below is the receiving outlet picked in the form.
                        objBatchDetails.Ou_COde = Session("OutletCode").ToString
                        objBatchDetails.IT_CODE = DirectCast(.Items(i).FindControl("hidAMedCode"), HtmlInputHidden).Value
                        objBatchDetails.ITN_MRP = CDbl(DirectCast(.Items(i).FindControl("hidAMrp"), HtmlInputHidden).Value)
                        objBatchDetails.ITN_ACTMRP = CDbl(DirectCast(.Items(i).FindControl("hidAActMrp"), HtmlInputHidden).Value)
                        objBatchDetails.ITC_MRPTYPE = DirectCast(.Items(i).FindControl("hidAMrpType"), HtmlInputHidden).Value
                        objBatchDetails.ITN_STRIP = CInt(DirectCast(.Items(i).FindControl("hidAStrip"), HtmlInputHidden).Value)
                        objBatchDetails.MCC_STOCKABLE = DirectCast(.Items(i).FindControl("hidAStockable"), HtmlInputHidden).Value
                        objBatchDetails.MCC_BATCHRQD = DirectCast(.Items(i).FindControl("hidABatchRod"), HtmlInputHidden).Value
                        objBatchDetails.IDN_QOH = CDbl(DirectCast(.Items(i).FindControl("hidAQoH"), HtmlInputHidden).Value)
                        objBatchDetails.SU_CODE = DirectCast(.Items(i).FindControl("hidASUCode"), HtmlInputHidden).Value
                        objBatchDetails.ITN_PACK = CDbl(DirectCast(.Items(i).FindControl("hidAItnPack"), HtmlInputHidden).Value)
                        objBatchDetails.TX_CODE = DirectCast(.Items(i).FindControl("hidATxCode"), HtmlInputHidden).Value
                        objBatchDetails.TXN_SLAPER = CDbl(DirectCast(.Items(i).FindControl("hidATxSlaper"), HtmlInputHidden).Value)
                        objBatchDetails.IMC_OUCODE = hidOutletCode.Value
                        objBatchDetails.ITC_SLNO = DirectCast(.Items(i).FindControl("hidAItcSlno"), HtmlInputHidden).Value
                        ' Every line carries the issue number of the header, taken from the same
                        ' textbox.
                        objBatchDetails.IM_NO = TxtIssueNo.Value
                        lstIssueDto.Add(objBatchDetails)

                    Next
                End With
                ' A False result is shown as insufficient batch quantity, so any refusal by the
                ' business layer reaches the user under that message.
                Dim IsSaved As Boolean = objIssueSveBll.SaveDepatmentIssue(objIssueDto, lstIssueDto)

                If IsSaved = False Then
                    ShowMessage("In sufficient Quantity on Batch")
                ElseIf IsSaved = True Then
                    ShowMessage("Entry Saved Successfully")
                    ' After a save, the saved-entries list is reloaded, a fresh issue number is
                    ' fetched and the entry area is emptied, in that order. ClearControls does not
                    ' touch TxtIssueNo, so the new number stays visible.
                    FillMasterRepeater()
                    FillIssueNo()
                    ClearControls()

                Else
                    ShowMessage("Data Not Saved")
                End If
            ElseIf hidRemovedMode.Value = "R" Then
                Dim IsDelete As Boolean = False
                ' Walks the saved-entries list. Rows the user marked with DeleteEntry carry
                ' hiditemremoved = "1" and were hidden, but hidden items stay in Items, so they
                ' are found here.
                With RptDepIssueDetails
                    For j = 0 To RptDepIssueDetails.Items.Count - 1
                        Dim hidissueremoved As HtmlInputHidden = CType(.Items(j).FindControl("hiditemremoved"), HtmlInputHidden)
                        If hidissueremoved.Value = "1" Then
                            objIssueDto.Ou_COde = Session("OutletCode").ToString
                            objIssueDto.IM_NO = CType(.Items(j).FindControl("lblIssueNo"), Label).Text
                            objIssueDto.IssueDate = CDate(CType(.Items(j).FindControl("lblReqDate"), Label).Text)
                            objIssueDto.Imc_Slno = CType(.Items(j).FindControl("lblReqNo"), Label).Text
                            objIssueDto.IMC_OUCODE = DirectCast(.Items(j).FindControl("hdnDepCode"), HtmlInputHidden).Value
                            objIssueDto.UserCode = Session("UserCode").ToString
                            ' The delete call is written before IsDelete, so it runs for every
                            ' flagged row. IsDelete ends True when at least one delete succeeded;
                            ' for example, results False, True, False give True and the success
                            ' message.
                            IsDelete = objIssueSveBll.DeleteDepartmentIssue(objIssueDto) Or IsDelete
                        End If

                    Next
                End With
                If IsDelete = True Then
                    ShowMessage("Data Removed Successfully")
                    FillMasterRepeater()
                    FillIssueNo()
                    ClearControls()
                Else
                    ShowMessage("Data Not Removed")
                End If
            End If

        Catch ex As Exception
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Every conversion or business-layer exception ends here, including in remove mode,
            ' where the user sees "Data Not Saved" rather than "Data Not Removed".
            ShowMessage("Data Not Saved")
        End Try
    End Sub

    'Validating Page
    Public Function ValidatePage() As Boolean
        ' Checks run in a fixed order and stop at the first failure. A receiving outlet must be
        ' picked, and it must differ from the session outlet (issuing to itself clears the box).
        ' At least one item row must exist, and the total must not be the exact text "0.000" that
        ' ClearControls writes.
        If hidOutletCode.Value = "" Then
            ShowMessage("Please Select Outlet")
            TxtOutlet.Focus()
            Return False
        ElseIf hidOutletCode.Value = Session("OutletCode").ToString Then
            ShowMessage("Please Select Another Outlet")
            TxtOutlet.Value = String.Empty
            TxtOutlet.Focus()
            Return False
        ElseIf RptAddItems.Items.Count = 0 Then
            ShowMessage("Please Add Any Medicines")
            ' The medicine box lives in the footer, which is the last child control of the
            ' repeater.
            CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("txtMedName"), HtmlInputText).Focus()
            Return False
        ElseIf TxtAmount.Value = "0.000" Then
            ShowMessage("Invalid Amount")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a jQuery snippet that writes the message into divMessage and shows it. An empty
    ''' message instead empties and hides the div. With bAutoHide the div fades out after a 6000 ms
    ''' delay.
    ''' </summary>
    Private Sub ShowMessage(ByVal sMessage As String, Optional bAutoHide As Boolean = True)
        Dim sScript As String
        If sMessage = "" Then
            sScript = "$('#divMessage').html('').hide();"
        Else
            sScript = "$('#divMessage').html('" & sMessage & "');$('#divMessage').show();"

            If bAutoHide Then
                sScript += "$('#divMessage').delay(6000).fadeOut('slow');"
            End If
        End If
        _genFun.RunScript(Me, sScript, False)
    End Sub

    'Fill MasterDetails
    Public Sub FillMasterRepeater()
        ' These columns are what binds only when GetMasterData throws. A successful call replaces
        ' dt with the table it returns, so the list then shows that table's columns. An empty
        ' issue number is passed here, while FillData calls the same method with a specific
        ' number.
        Dim dt As New DataTable()
        Dim objMaser As New DepartmentIssueBLL
        dt.Columns.Add("Slno")
        dt.Columns.Add("ReqNo")
        dt.Columns.Add("IssueNo")
        dt.Columns.Add("DepName")
        dt.Columns.Add("DepCode")
        dt.Columns.Add("RequestDate")
        Try
            dt = objMaser.GetMasterData(Session("OutletCode").ToString, "")
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

        ' Binding sits outside the Try, so the list is rebound on every call, and is empty after a
        ' failure.
        RptDepIssueDetails.DataSource = dt
        RptDepIssueDetails.DataBind()
    End Sub

    'Edit Function.
    Private Sub FillData(ReqNo As String, Imno As String)
        ' Loads one saved issue into the form for viewing: the header comes from GetMasterData for
        ' the given number and the lines from GetChildTableData. It reads row 0 of the header
        ' directly, so it expects the header query to return a row.
        Dim objisu As New Domain.DepartmentIssueBLL
        Dim dtMaster As DataTable
        Dim dtchildEdit As DataTable
        Dim CurrentOutlet As String = Session("OutletCode").ToString
        'Get The Master Details
        dtMaster = objisu.GetMasterData(CurrentOutlet, Imno)
        TxtIssueNo.Value = dtMaster.Rows(0)("IssueNo").ToString
        txtDate.Value = dtMaster.Rows(0)("RequestDate").ToString
        TxtOutlet.Value = dtMaster.Rows(0)("DepName").ToString
        hidOutletCode.Value = dtMaster.Rows(0)("DepCode").ToString
        TxtAmount.Value = dtMaster.Rows(0)("Amount").ToString

        'Get the Child Table Details
        dtchildEdit = objisu.GetChildTableData(Imno, CurrentOutlet, ReqNo)

        ' Child rows arrive one per batch, but the item grid needs one row per medicine. So
        ' distinct medicine values are taken and per-medicine totals are computed from the batch
        ' rows.
        Dim maindv As New DataView(dtchildEdit)
        Dim dtItems As New DataTable

        dtItems.Columns.Add("Slno")
        dtItems.Columns.Add("MedDesc")
        dtItems.Columns.Add("MedCode")
        dtItems.Columns.Add("Qty")
        dtItems.Columns.Add("Loose")
        dtItems.Columns.Add("Removed")
        dtItems.Columns.Add("Breakable")
        dtItems.Columns.Add("BreakableQty")


        Dim objDataRow As DataRow
        Dim iLoose As Object
        Dim iQty As Object
        Dim iSlno As Integer = 0

        ' ToTable(True, ...) keeps the distinct combinations of these five columns. A medicine
        ' whose batch rows differed in any of them would give one item row per combination, each
        ' with the same per-code sums.
        Dim ItemView As DataTable = maindv.ToTable(True, "MedDesc", "MedCode", "Removed", "Breakable", "BreakableQty")
        For Each dr As DataRow In ItemView.Rows
            iSlno = iSlno + 1
            objDataRow = dtItems.NewRow

            ' Compute sums Qty and Loose over all batch rows with this medicine code; for example,
            ' batches with Qty 4 and 6 give 10. With no non-null values the result is DBNull,
            ' which is stored as is.
            iQty = dtchildEdit.Compute("SUM(Qty)", "MedCode='" & dr("MedCode").ToString & "'")
            iLoose = dtchildEdit.Compute("SUM(Loose)", "MedCode='" & dr("MedCode").ToString & "'")

            ' "SlNo" reaches the "Slno" column because DataRow lookup by column name falls back to
            ' a case-insensitive match.
            objDataRow("SlNo") = iSlno
            objDataRow("MedDesc") = dr("MedDesc").ToString
            objDataRow("MedCode") = dr("MedCode").ToString
            objDataRow("Qty") = iQty
            objDataRow("Loose") = iLoose
            objDataRow("Removed") = dr("Removed").ToString
            objDataRow("Breakable") = dr("Breakable").ToString
            objDataRow("BreakableQty") = dr("BreakableQty").ToString


            dtItems.Rows.Add(objDataRow)
        Next

        RptAddItems.DataSource = dtItems
        RptAddItems.DataBind()

        ' The batch grid receives every batch row of the issue across all medicines, and the loop
        ' below shows each one as selected.
        RptBatchDet.DataSource = dtchildEdit
        RptBatchDet.DataBind()

        With RptBatchDet
            For i = 0 To RptBatchDet.Items.Count - 1
                CType(.Items(i).FindControl("chksel"), HtmlInputCheckBox).Checked = True
            Next
        End With

        ' Save stays disabled while a saved issue is displayed; btnview_Click turns it back on and
        ' clears the form.
        BtnSave.Enabled = False
    End Sub

    'Clear Data
    Public Sub ClearControls()
        ' Resets the entry area to no receiving outlet, an amount of "0.000", no edit or remove
        ' mode, empty item and batch grids and no chosen batch rows. TxtIssueNo and txtDate are
        ' kept.
        TxtOutlet.Value = ""
        TxtAmount.Value = "0.000"
        hidOutletCode.Value = ""
        hidBatchEdit.Value = ""
        HidMastAmount.Value = ""
        hdnmode.Value = ""
        ' Clearing hidRemovedMode means the next save builds an issue again instead of deleting
        ' saved entries.
        hidRemovedMode.Value = ""

        FillRepeater()

        ' Binding Nothing empties RptAllData, so no chosen batches are posted back afterwards.
        RptAllData.DataSource = Nothing
        RptAllData.DataBind()
    End Sub

#Region "PageLoad"
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Runs only on the first request. On postbacks nothing is reloaded here, and every handler
        ' below works from the posted control values.
        If IsPostBack = False Then
            FillIssueNo()
            FillRepeater()
            FillMasterRepeater()
        End If
    End Sub
#End Region

    'Button dummy Function For Populating BatchDetails
    Protected Sub btndummy_Click(sender As Object, e As EventArgs) Handles btndummy.Click
        ' Fills the batch grid for the medicine in the entry row and spreads the requested
        ' quantity over its batches. It reads the footer fields and fetches that medicine's
        ' batches at the session outlet. It builds one row per batch, and if total stock suffices
        ' it checks batches from the first one until the quantity is covered.
        Dim objdsin As New Domain.DepartmentIssueBLL
        Dim dbAVlQty As Double = 0
        Dim dr As DataRow
        Dim dtBatch As New DataTable
        Dim MedCode As String
        Dim Loose As String
        Dim Stockable As String
        Dim BatchRod As String
        Dim Qoh As String
        Dim Qty As String
        Dim Amount As String
        Dim dblbatchqty As Double = 0

        'Description Table 
        Dim DtChildtab As New DataTable
        ' This local DtChildtab uses the B-prefixed batch-grid names and is separate from the
        ' _DtChildtab field. With its rows it is also stored in ViewState("BatchTable"), whose
        ' schema BtnCalculate_Click clones.
        DtChildtab.Columns.Add("MedCode")
        DtChildtab.Columns.Add("BatchCode")
        DtChildtab.Columns.Add("BExpDate")
        DtChildtab.Columns.Add("BQty")

        DtChildtab.Columns.Add("BActQty")

        DtChildtab.Columns.Add("BLoose")
        DtChildtab.Columns.Add("BType")
        DtChildtab.Columns.Add("BMrp")
        ' BAmount is typed Decimal, so the text from FormatNumber is converted to Decimal on
        ' assignment.
        DtChildtab.Columns.Add("BAmount", System.Type.GetType("System.Decimal"))
        DtChildtab.Columns.Add("BPRate")
        DtChildtab.Columns.Add("BPurType")
        DtChildtab.Columns.Add("BMrpType")
        DtChildtab.Columns.Add("BStrip")
        DtChildtab.Columns.Add("BStockable")
        DtChildtab.Columns.Add("BBatchRod")
        DtChildtab.Columns.Add("BQoH")
        DtChildtab.Columns.Add("BSUCode")
        DtChildtab.Columns.Add("BItnPack")
        DtChildtab.Columns.Add("BTxCode")
        DtChildtab.Columns.Add("BTxSlaper")
        DtChildtab.Columns.Add("BDocDt")
        DtChildtab.Columns.Add("BDocNo")
        DtChildtab.Columns.Add("BDocType")
        DtChildtab.Columns.Add("BItcSlno")
        DtChildtab.Columns.Add("BActLoose")

        ' This empty table has the same columns and is bound when stock is short, so the grid then
        ' shows no batches.
        Dim BatchView As DataTable = DtChildtab.Clone

        ' All entry values are read from the footer item, the last child control of RptAddItems.
        MedCode = CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("hidMedCode"), HtmlInputHidden).Value
        Qty = CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("TxtQty"), HtmlInputText).Value
        Loose = CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("txtLoose"), HtmlInputText).Value
        Qoh = CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("hidQoh"), HtmlInputHidden).Value
        Amount = CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("hidAmount"), HtmlInputHidden).Value
        Stockable = CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("hidStockable"), HtmlInputHidden).Value
        BatchRod = CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("hidBatchRqd"), HtmlInputHidden).Value

        Try

            ' Batches are fetched only when both a medicine and a quantity are given; otherwise
            ' the amount box is blanked and the grid binds empty.
            If MedCode <> "" And Qty <> "" Then
                dtBatch = objdsin.GeBatchDetailsForMedicine(MedCode, Session("OutletCode").ToString)
                For Each dr1 As DataRow In dtBatch.Rows
                    dr = DtChildtab.NewRow
                    dr("MedCode") = MedCode
                    dr("BatchCode") = dr1("ITC_BATCHNO").ToString
                    dr("BExpDate") = dr1("ITD_EXPDATE").ToString
                    ' Each batch row starts with the full requested quantity; the allocation loop
                    ' below overwrites the quantity box of the rows it reaches.
                    dr("BQty") = Qty
                    dr("BPRate") = dr1("ITN_PRATE").ToString
                    dr("BPurType") = dr1("ITC_PURTYPE").ToString
                    dr("BMrpType") = dr1("ITC_MRPTYPE").ToString
                    dr("BStrip") = dr1("ITN_STRIP").ToString
                    dr("BStockable") = Stockable
                    dr("BBatchRod") = BatchRod
                    dr("BQoH") = Qoh
                    dr("BSUCode") = dr1("SU_CODE").ToString
                    dr("BItnPack") = dr1("ITN_PACK").ToString
                    dr("BTxCode") = dr1("TX_CODE").ToString
                    dr("BTxSlaper") = dr1("TXN_SALPER").ToString
                    dr("BDocDt") = dr1("ITD_DOCDT").ToString
                    dr("BDocNo") = dr1("ITC_DOCNO").ToString
                    dr("BDocType") = dr1("ITC_DOCTYPE").ToString
                    ' BActQty is the quantity held in the batch, which the allocation reads back
                    ' through hidBActQty.
                    dr("BActQty") = dr1("ITN_QTY").ToString
                    dr("BItcSlno") = dr1("ITC_SLNO").ToString
                    dr("BActLoose") = dr1("ITN_LOOSE").ToString

                    If Loose = "" Then
                        dr("BLoose") = ""
                    Else
                        dr("BLoose") = Loose
                    End If

                    ' The MRP type code is shown as a word; a code other than B, N or P leaves
                    ' BType empty.
                    Select Case dr1("ITC_MRPTYPE").ToString
                        Case "B"
                            dr("BType") = "Box"
                        Case "N"
                            dr("BType") = "No"
                        Case "P"
                            dr("BType") = "Pack"
                    End Select

                    ' dblSlapTax is the batch MRP times TXN_SALPER percent. For example, MRP 20
                    ' with 5 gives 1, so Qty 3 gives 3 × 21 = 63, shown as 63.000. The amount,
                    ' BMrp, focus and ValidateBreakable script are set only when no loose quantity
                    ' was entered. Otherwise BMrp and BAmount stay empty here, and
                    ' BtnCalculate_Click computes the amount later.
                    Dim dblSlapTax As Double = CDbl(dr1("ITN_MRP").ToString) * CDbl(dr1("TXN_SALPER").ToString) / 100
                    Dim dblAmount As Double = 0
                    If Loose = "" Then
                        dblAmount = CDbl(Qty) * (CDbl(dr1("ITN_MRP").ToString) + dblSlapTax)
                        dr("BMrp") = dr1("ITN_MRP").ToString
                        dr("BAmount") = FormatNumber(dblAmount, 3)
                        CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("txtLoose"), HtmlInputText).Focus()
                        _genFun.RunScript(Me, "ValidateBreakable();", False)
                    End If

                    DtChildtab.Rows.Add(dr)
                Next

            Else
                TxtAmount.Value = ""
                RptBatchDet.DataSource = DtChildtab
                RptBatchDet.DataBind()
            End If
            ' The grid is bound again after either branch, so it ends bound to DtChildtab in both
            ' cases.
            RptBatchDet.DataSource = DtChildtab
            RptBatchDet.DataBind()

            'Checking Batch Qty and Actual Qty
            If dtBatch.Rows.Count > 0 Then dblbatchqty = dtBatch.Compute("SUM(ITN_QTY)", "")
            ' dblbatchqty is the total stock over all fetched batches, or 0 when none came back.
            ' The batch table is kept in ViewState for BtnCalculate_Click before the stock check
            ' can rebind the grid.
            Me.ViewState("BatchTable") = DtChildtab

            If Convert.ToDouble(Qty) > dblbatchqty Then
                ShowMessage("Stock Not Available")
                CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("TxtQty"), HtmlInputText).Value = ""
                CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("TxtQty"), HtmlInputText).Focus()
                RptBatchDet.DataSource = BatchView
                RptBatchDet.DataBind()
            Else


                ' Greedy fill in grid order: quantity is the batch stock minus what is still
                ' needed. For a need of 15 with batches of 10 and 8, the first row gets 10
                ' (quantity −5) and the need drops to 5. The second row gets 5 (quantity 3), and
                ' the loop stops. Rows after the stopping point are not touched.
                Dim quantity As Double = 0
                Dim iterativeqty As Double = 0
                Dim iValue As Double = 0

                With RptBatchDet

                    For i As Integer = 0 To RptBatchDet.Items.Count - 1

                        'Calculating If Batch Quantity Available .
                        iterativeqty = Convert.ToDouble(CType(.Items(i).FindControl("hidBActQty"), HtmlInputHidden).Value)

                        If i = 0 Then
                            quantity = iterativeqty - Convert.ToDouble(Qty)
                        Else
                            quantity = iterativeqty - Convert.ToDouble(Qty)
                        End If

                        If quantity = 0 Then
                            iValue = CDbl(Qty)
                        ElseIf quantity < 0 Then
                            iValue = iterativeqty
                            ' Qty is a String: the subtraction is done numerically and the result
                            ' is stored back as text, holding the amount still to cover.
                            Qty = Qty - iterativeqty
                        Else
                            iValue = CDbl(Qty)
                        End If

                        'Assigning Value to Batch Qty and Checkbox
                        If iValue <> 0 Then
                            CType(.Items(i).FindControl("chksel"), HtmlInputCheckBox).Checked = True
                        End If
                        CType(.Items(i).FindControl("TxtBQty"), HtmlInputText).Value = iValue

                        'Calculating Amount For Batch
                        Dim dblMRP As Double = Convert.ToDouble(CType(.Items(i).FindControl("LblBMrp"), Label).Text)
                        Dim dbltxslaper As Double = Convert.ToDouble(CType(.Items(i).FindControl("hidTxSlaper"), HtmlInputHidden).Value)
                        Dim dlbSlapTax As Double = dblMRP * dbltxslaper / 100
                        Dim dblBAmnt As Double = (dblMRP + dlbSlapTax) * iValue

                        CType(.Items(i).FindControl("LblBAmount"), Label).Text = FormatNumber(dblBAmnt, 3)
                        CType(.Items(i).FindControl("TxtBAmount"), HtmlInputText).Value = dblBAmnt


                        ' Stops as soon as a batch covers the rest of the need.
                        If quantity >= 0 Then Exit For
                    Next
                End With

            End If

        Catch ex As Exception
            ' Errors such as non-numeric input are logged only; the user sees no message.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    'Respeater of Add Item Functions like Add,Edit,ClearData
    Protected Sub RptAddItems_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles RptAddItems.ItemCommand
        ' dt is rebuilt from the posted item rows on each command, because a repeater does not
        ' keep its DataSource between postbacks.
        Dim drnew As DataRow
        Dim dt As New DataTable
        dt.Columns.Add("Slno")
        dt.Columns.Add("MedDesc")
        dt.Columns.Add("MedCode")
        dt.Columns.Add("Qty")
        dt.Columns.Add("Loose")
        dt.Columns.Add("Removed")
        dt.Columns.Add("Breakable")
        dt.Columns.Add("BreakableQty")



        Dim iSlno As Integer = 0
        Dim sMedCode As String = ""

        Select Case e.CommandName

            ' AddRow commits the entry row. It adds or updates the item and replaces that
            ' medicine's batch rows in RptAllData with the batches checked in the grid. It then
            ' checks that those batches cover the requested quantity and recomputes the issue
            ' total.
            Case "AddRow"
                With RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0)
                    ' With no medicine chosen, a client warning is shown and nothing changes.
                    If CType(.FindControl("hidMedCode"), HtmlInputHidden).Value = "" Then
                        _genFun.RunScript(Me, "ShowError('Warning','Medicine Name Cannot be blank');", False)
                        CType(.FindControl("txtMedName"), HtmlInputText).Focus()
                        Exit Sub
                    End If
                End With

                With RptAddItems
                    dt.Clear()
                    ' Serial numbers are reassigned 1, 2, 3 in item order, including items hidden
                    ' as removed, since they remain in Items.
                    For i As Integer = 0 To RptAddItems.Items.Count - 1
                        drnew = dt.NewRow
                        iSlno = iSlno + 1

                        drnew("Slno") = iSlno
                        drnew("MedDesc") = CType(.Items(i).FindControl("hidMeddesc"), HtmlInputHidden).Value
                        drnew("MedCode") = CType(.Items(i).FindControl("hidMedCode"), HtmlInputHidden).Value
                        drnew("Qty") = CType(.Items(i).FindControl("hdnQty"), HtmlInputHidden).Value
                        drnew("Loose") = CType(.Items(i).FindControl("hdnLoose"), HtmlInputHidden).Value
                        drnew("Removed") = CType(.Items(i).FindControl("hdnRemoved"), HtmlInputHidden).Value
                        drnew("Breakable") = CType(.Items(i).FindControl("hidBreakable"), HtmlInputHidden).Value
                        drnew("BreakableQty") = CType(.Items(i).FindControl("hidBreakableQty"), HtmlInputHidden).Value

                        dt.Rows.Add(drnew)
                    Next
                End With

                With RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0)
                    ' In edit mode (hdnmode "E" from EditRow), the row whose Slno equals the
                    ' footer's hidFootSlno is updated in place. Otherwise a new row is created
                    ' only when the medicine code is not listed yet, and adding a listed medicine
                    ' is refused.
                    If dt.Select("Slno='" & CType(.FindControl("hidFootSlno"), HtmlInputHidden).Value & "'").Count <> 0 And hdnmode.Value = "E" Then

                        drnew = dt.Select("Slno='" & CType(.FindControl("hidFootSlno"), HtmlInputHidden).Value & "'").FirstOrDefault
                    ElseIf dt.Select("MedCode='" & CType(.FindControl("hidMedCode"), HtmlInputHidden).Value & "'").Count = 0 Then
                        drnew = dt.NewRow
                        iSlno = iSlno + 1

                        drnew("Slno") = iSlno
                        ' New rows start as not removed.
                        drnew("Removed") = 0
                    Else
                        ShowMessage("Medicine Already added")
                        CType(.FindControl("txtMedName"), HtmlInputText).Focus()
                        Exit Sub
                    End If

                    ' Footer values overwrite the chosen row; for an edited row this can also
                    ' change its medicine code.
                    drnew("MedDesc") = CType(.FindControl("txtMedName"), HtmlInputText).Value
                    drnew("MedCode") = CType(.FindControl("hidMedCode"), HtmlInputHidden).Value
                    sMedCode = drnew("MedCode").ToString
                    drnew("Qty") = CType(.FindControl("TxtQty"), HtmlInputText).Value
                    drnew("Loose") = CType(.FindControl("txtLoose"), HtmlInputText).Value
                    drnew("Breakable") = CType(.FindControl("hidbreakable"), HtmlInputHidden).Value
                    drnew("BreakableQty") = CType(.FindControl("hidbreakableQty"), HtmlInputHidden).Value

                    ' Only a new detached row is missing from the Select result, so an edited row
                    ' already in dt is never added twice. For example, editing Slno 2 to a new
                    ' code finds that row under the new code and skips the add.
                    If dt.Select("MedCode='" & CType(.FindControl("hidMedCode"), HtmlInputHidden).Value & "'").Count = 0 Then
                        dt.Rows.Add(drnew)
                    End If

                End With

                ' AcceptChanges marks the rows unchanged before the table is kept in
                ' ViewState("ItemRepeater").
                dt.AcceptChanges()
                Me.ViewState("ItemRepeater") = dt

                ' _DtChildtab gets its columns here, before the copy loops below fill it.
                FillChildRepeater()

                With RptAllData
                    _DtChildtab.Clear()
                    For i = 0 To RptAllData.Items.Count - 1
                        ' The two branches copy the same fields. Together they keep every existing
                        ' batch row whose medicine differs from sMedCode, in either mode, and drop
                        ' the rows of the medicine being added or edited, which are rebuilt from
                        ' the batch grid below.
                        If CType(.Items(i).FindControl("hidAMedCode"), HtmlInputHidden).Value <> sMedCode And hdnmode.Value <> "E" Then
                            drnew = _DtChildtab.NewRow
                            drnew("MedCode") = CType(.Items(i).FindControl("hidAMedCode"), HtmlInputHidden).Value
                            drnew("Qty") = CType(.Items(i).FindControl("hidAQty"), HtmlInputHidden).Value
                            drnew("Loose") = CType(.Items(i).FindControl("hidALoose"), HtmlInputHidden).Value
                            drnew("BatchNo") = CType(.Items(i).FindControl("hidABatchNo"), HtmlInputHidden).Value
                            drnew("PRate") = CType(.Items(i).FindControl("hidAPRate"), HtmlInputHidden).Value
                            drnew("Amount") = CType(.Items(i).FindControl("hidAAmount"), HtmlInputHidden).Value
                            drnew("ExpDate") = CType(.Items(i).FindControl("hidAExpDate"), HtmlInputHidden).Value
                            drnew("PurType") = CType(.Items(i).FindControl("hidAPurType"), HtmlInputHidden).Value
                            drnew("MrpType") = CType(.Items(i).FindControl("hidAMrpType"), HtmlInputHidden).Value
                            drnew("Mrp") = CType(.Items(i).FindControl("hidAMrp"), HtmlInputHidden).Value
                            drnew("ActMrp") = CType(.Items(i).FindControl("hidAActMrp"), HtmlInputHidden).Value
                            drnew("Strip") = CType(.Items(i).FindControl("hidAStrip"), HtmlInputHidden).Value
                            drnew("Stockable") = CType(.Items(i).FindControl("hidAStockable"), HtmlInputHidden).Value
                            drnew("BatchRod") = CType(.Items(i).FindControl("hidABatchRod"), HtmlInputHidden).Value
                            drnew("QoH") = CType(.Items(i).FindControl("hidAQoH"), HtmlInputHidden).Value
                            drnew("SUCode") = CType(.Items(i).FindControl("hidASUCode"), HtmlInputHidden).Value
                            drnew("ItnPack") = CType(.Items(i).FindControl("hidAItnPack"), HtmlInputHidden).Value
                            drnew("TxCode") = CType(.Items(i).FindControl("hidATxCode"), HtmlInputHidden).Value
                            drnew("TxSlaper") = CType(.Items(i).FindControl("hidATxSlaper"), HtmlInputHidden).Value
                            drnew("DocDt") = CType(.Items(i).FindControl("hidADocDt"), HtmlInputHidden).Value
                            drnew("DocNo") = CType(.Items(i).FindControl("hidADocNo"), HtmlInputHidden).Value
                            drnew("DocType") = CType(.Items(i).FindControl("hidADocType"), HtmlInputHidden).Value
                            drnew("DocType") = CType(.Items(i).FindControl("hidADocType"), HtmlInputHidden).Value
                            drnew("ItcSlno") = CType(.Items(i).FindControl("hidAItcSlno"), HtmlInputHidden).Value
                            drnew("ActQty") = CType(.Items(i).FindControl("hidAActQty"), HtmlInputHidden).Value
                            drnew("ActLoose") = CType(.Items(i).FindControl("hidAActLoose"), HtmlInputHidden).Value
                            _DtChildtab.Rows.Add(drnew)
                        ElseIf CType(.Items(i).FindControl("hidAMedCode"), HtmlInputHidden).Value <> sMedCode Then
                            drnew = _DtChildtab.NewRow
                            drnew("MedCode") = CType(.Items(i).FindControl("hidAMedCode"), HtmlInputHidden).Value
                            drnew("Qty") = CType(.Items(i).FindControl("hidAQty"), HtmlInputHidden).Value
                            drnew("Loose") = CType(.Items(i).FindControl("hidALoose"), HtmlInputHidden).Value
                            drnew("BatchNo") = CType(.Items(i).FindControl("hidABatchNo"), HtmlInputHidden).Value
                            drnew("PRate") = CType(.Items(i).FindControl("hidAPRate"), HtmlInputHidden).Value
                            drnew("Amount") = CType(.Items(i).FindControl("hidAAmount"), HtmlInputHidden).Value
                            drnew("ExpDate") = CType(.Items(i).FindControl("hidAExpDate"), HtmlInputHidden).Value
                            drnew("PurType") = CType(.Items(i).FindControl("hidAPurType"), HtmlInputHidden).Value
                            drnew("MrpType") = CType(.Items(i).FindControl("hidAMrpType"), HtmlInputHidden).Value
                            drnew("Mrp") = CType(.Items(i).FindControl("hidAMrp"), HtmlInputHidden).Value
                            drnew("ActMrp") = CType(.Items(i).FindControl("hidAActMrp"), HtmlInputHidden).Value
                            drnew("Strip") = CType(.Items(i).FindControl("hidAStrip"), HtmlInputHidden).Value
                            drnew("Stockable") = CType(.Items(i).FindControl("hidAStockable"), HtmlInputHidden).Value
                            drnew("BatchRod") = CType(.Items(i).FindControl("hidABatchRod"), HtmlInputHidden).Value
                            drnew("QoH") = CType(.Items(i).FindControl("hidAQoH"), HtmlInputHidden).Value
                            drnew("SUCode") = CType(.Items(i).FindControl("hidASUCode"), HtmlInputHidden).Value
                            drnew("ItnPack") = CType(.Items(i).FindControl("hidAItnPack"), HtmlInputHidden).Value
                            drnew("TxCode") = CType(.Items(i).FindControl("hidATxCode"), HtmlInputHidden).Value
                            drnew("TxSlaper") = CType(.Items(i).FindControl("hidATxSlaper"), HtmlInputHidden).Value
                            drnew("DocDt") = CType(.Items(i).FindControl("hidADocDt"), HtmlInputHidden).Value
                            drnew("DocNo") = CType(.Items(i).FindControl("hidADocNo"), HtmlInputHidden).Value
                            drnew("DocType") = CType(.Items(i).FindControl("hidADocType"), HtmlInputHidden).Value
                            drnew("DocType") = CType(.Items(i).FindControl("hidADocType"), HtmlInputHidden).Value
                            drnew("ItcSlno") = CType(.Items(i).FindControl("hidAItcSlno"), HtmlInputHidden).Value
                            drnew("ActQty") = CType(.Items(i).FindControl("hidAActQty"), HtmlInputHidden).Value
                            drnew("ActLoose") = CType(.Items(i).FindControl("hidAActLoose"), HtmlInputHidden).Value

                            _DtChildtab.Rows.Add(drnew)

                        End If
                    Next
                End With
                With RptBatchDet
                    Dim cbsel As HtmlInputCheckBox
                    ' Only checked batch rows are taken, all under the footer medicine code.
                    For i = 0 To RptBatchDet.Items.Count - 1
                        cbsel = CType(.Items(i).FindControl("chksel"), HtmlInputCheckBox)
                        If cbsel.Checked Then
                            drnew = _DtChildtab.NewRow
                            drnew("MedCode") = sMedCode
                            drnew("Qty") = CType(.Items(i).FindControl("TxtBQty"), HtmlInputText).Value
                            drnew("Loose") = CType(.Items(i).FindControl("TxtBLoose"), HtmlInputText).Value
                            drnew("BatchNo") = CType(.Items(i).FindControl("LblBBatchCode"), Label).Text
                            drnew("PRate") = CType(.Items(i).FindControl("hidPRate"), HtmlInputHidden).Value
                            ' Amount is batch quantity times purchase rate, for example 5 × 12 =
                            ' 60; the two text values are multiplied numerically through late
                            ' binding.
                            drnew("Amount") = CType(.Items(i).FindControl("TxtBQty"), HtmlInputText).Value * CType(.Items(i).FindControl("hidPRate"), HtmlInputHidden).Value
                            drnew("ExpDate") = CType(.Items(i).FindControl("LblBExpiryDate"), Label).Text
                            drnew("PurType") = CType(.Items(i).FindControl("hidPurType"), HtmlInputHidden).Value
                            drnew("MrpType") = CType(.Items(i).FindControl("hidMrpType"), HtmlInputHidden).Value
                            ' The Mrp column receives the batch amount from TxtBAmount, and ActMrp
                            ' receives the MRP label. BtnCalculate_Click maps them back to BAmount
                            ' and BMrp, and the totals below sum Mrp.
                            drnew("Mrp") = CType(.Items(i).FindControl("TxtBAmount"), HtmlInputText).Value
                            drnew("ActMrp") = CType(.Items(i).FindControl("LblBMrp"), Label).Text
                            drnew("Strip") = CType(.Items(i).FindControl("hidStrip"), HtmlInputHidden).Value
                            drnew("Stockable") = CType(.Items(i).FindControl("hidStockable"), HtmlInputHidden).Value
                            drnew("BatchRod") = CType(.Items(i).FindControl("hidBatchRod"), HtmlInputHidden).Value
                            drnew("QoH") = CType(.Items(i).FindControl("hidQoH"), HtmlInputHidden).Value
                            drnew("SUCode") = CType(.Items(i).FindControl("hidSUCode"), HtmlInputHidden).Value
                            drnew("ItnPack") = CType(.Items(i).FindControl("hidItnPack"), HtmlInputHidden).Value
                            drnew("TxCode") = CType(.Items(i).FindControl("hidTxCode"), HtmlInputHidden).Value
                            drnew("TxSlaper") = CType(.Items(i).FindControl("hidTxSlaper"), HtmlInputHidden).Value
                            drnew("DocDt") = CType(.Items(i).FindControl("hidDocDt"), HtmlInputHidden).Value
                            drnew("DocNo") = CType(.Items(i).FindControl("hidDocNo"), HtmlInputHidden).Value
                            drnew("DocType") = CType(.Items(i).FindControl("hidDocType"), HtmlInputHidden).Value
                            drnew("ItcSlno") = CType(.Items(i).FindControl("hidItecSlno"), HtmlInputHidden).Value
                            drnew("ActQty") = CType(.Items(i).FindControl("hidBActQty"), HtmlInputHidden).Value
                            drnew("ActLoose") = CType(.Items(i).FindControl("hidBActLoose"), HtmlInputHidden).Value


                            _DtChildtab.Rows.Add(drnew)
                            _DtChildtab.AcceptChanges()

                        End If
                    Next
                End With

                ' TotalQty sums Qty over this medicine's rows, each converted by CInt. For
                ' example, checked batches of 10 and 3 give 13, so a footer quantity of 15 is
                ' refused with "Quantity Mismatch".
                Dim ViewVal As New DataView(_DtChildtab, "MedCode='" & sMedCode & "'", "", DataViewRowState.CurrentRows)
                Dim arrTotQty() As DataRow = ViewVal.ToTable(False, "Qty").Select
                Dim TotalQty As Double = arrTotQty.Sum(Function(row) CInt(row.Field(Of String)("Qty")))

                With RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0)
                    ' The textbox text is compared to the Double numerically. Leaving here keeps
                    ' the item and batch grids unchanged, although ViewState("ItemRepeater") was
                    ' already written.
                    If CType(.FindControl("TxtQty"), HtmlInputText).Value > TotalQty Then
                        ShowMessage("Quantity Mismatch")
                        Exit Sub
                    End If
                End With
                Dim amtview As New DataView(_DtChildtab)

                Dim arrTotAmount() As DataRow = amtview.ToTable(False, "Mrp").Select
                ' The issue total covers the batch rows of all medicines. Each Mrp value is passed
                ' through CInt first, which rounds halves to even; for example, 210 and 48 give
                ' 258.000.
                Dim TotalAmount As Double = arrTotAmount.Sum(Function(row) CInt(row.Field(Of String)("Mrp")))

                TxtAmount.Value = FormatNumber(TotalAmount, 3)

                RptAddItems.DataSource = dt
                RptAddItems.DataBind()

                ' The child table is kept in ViewState so that DeleteRow can later remove a
                ' medicine's batches and their amount.
                Me.ViewState("RptAllData") = _DtChildtab
                RptAllData.DataSource = _DtChildtab
                RptAllData.DataBind()

                ' The batch grid is emptied and focus returns to the medicine box for the next
                ' entry.
                FillBatchRepeater()

                CType(RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0).FindControl("txtMedName"), HtmlInputText).Focus()

            Case "EditRow"
                ' hdnmode "E" lets AddRow update the row in place, and hidBatchEdit "T" makes the
                ' next BtnCalculate_Click rebuild the batch grid from the stored batch rows.
                hdnmode.Value = "E"
                hidBatchEdit.Value = "T"

                With RptAddItems
                    dt.Clear()
                    For i As Integer = 0 To RptAddItems.Items.Count - 1
                        ' The command argument is matched against each item's hidslno, and
                        ' hidFootSlno then carries that serial to AddRow.
                        If e.CommandArgument = CType(.Items(i).FindControl("hidslno"), HtmlInputHidden).Value Then
                            With RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0)
                                CType(.FindControl("txtMedName"), HtmlInputText).Value = CType(RptAddItems.Items(i).FindControl("hidMeddesc"), HtmlInputHidden).Value
                                CType(.FindControl("hidMedCode"), HtmlInputHidden).Value = CType(RptAddItems.Items(i).FindControl("hidMedCode"), HtmlInputHidden).Value
                                CType(.FindControl("TxtQty"), HtmlInputText).Value = CType(RptAddItems.Items(i).FindControl("hdnQty"), HtmlInputHidden).Value.Trim()
                                CType(.FindControl("txtLoose"), HtmlInputText).Value = CType(RptAddItems.Items(i).FindControl("hdnLoose"), HtmlInputHidden).Value
                                CType(.FindControl("hidFootSlno"), HtmlInputHidden).Value = CType(RptAddItems.Items(i).FindControl("hidslno"), HtmlInputHidden).Value
                                CType(.FindControl("hidbreakable"), HtmlInputHidden).Value = CType(RptAddItems.Items(i).FindControl("hidBreakable"), HtmlInputHidden).Value
                                CType(.FindControl("hidbreakableQty"), HtmlInputHidden).Value = CType(RptAddItems.Items(i).FindControl("hidBreakableQty"), HtmlInputHidden).Value


                            End With
                        End If
                    Next
                End With

                _genFun.RunScript(Me, "OnInputPopulate();", False)

            ' ClearRow blanks the entry fields, empties the batch grid and leaves edit mode; items
            ' and batches already added stay.
            Case "ClearRow"
                With RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0)
                    CType(.FindControl("hidMedCode"), HtmlInputHidden).Value = ""
                    CType(.FindControl("txtMedName"), HtmlInputText).Value = ""
                    CType(.FindControl("TxtQty"), HtmlInputText).Value = ""
                    CType(.FindControl("hidStockable"), HtmlInputHidden).Value = ""
                    CType(.FindControl("TxtQty"), HtmlInputText).Value = ""
                    CType(.FindControl("hidQoh"), HtmlInputHidden).Value = ""
                    CType(.FindControl("txtLoose"), HtmlInputText).Value = ""
                    CType(.FindControl("hidAmount"), HtmlInputHidden).Value = ""
                    CType(.FindControl("hidBatchRqd"), HtmlInputHidden).Value = ""
                End With

                FillBatchRepeater()

                hdnmode.Value = ""
                hidBatchEdit.Value = ""

            Case "DeleteRow"
                ' DeleteRow drops one item and every stored batch row of its medicine, then lowers
                ' the total. hdnmode stays "D" until ClearRow, AddRow's edit check or
                ' ClearControls changes it.
                hdnmode.Value = "D"

                Dim drNew1 As DataRow
                Dim dtchilddup As DataTable = dt.Clone()

                With RptAddItems
                    dt.Clear()
                    For i As Integer = 0 To RptAddItems.Items.Count - 1
                        ' Items other than the clicked one keep their original Slno, so numbers
                        ' can have gaps until the next AddRow renumbers them. The clicked item
                        ' goes to dtchilddup with Removed = 1.
                        If e.CommandArgument <> CType(.Items(i).FindControl("hidslno"), HtmlInputHidden).Value Then
                            drnew = dt.NewRow

                            drnew("Slno") = CType(.Items(i).FindControl("hidslno"), HtmlInputHidden).Value
                            drnew("MedDesc") = CType(.Items(i).FindControl("hidMeddesc"), HtmlInputHidden).Value
                            drnew("MedCode") = CType(.Items(i).FindControl("hidMedCode"), HtmlInputHidden).Value
                            drnew("Qty") = CType(.Items(i).FindControl("hdnQty"), HtmlInputHidden).Value
                            drnew("Loose") = CType(.Items(i).FindControl("hdnLoose"), HtmlInputHidden).Value
                            If e.CommandArgument = CType(.Items(i).FindControl("hidslno"), HtmlInputHidden).Value Then
                                drnew("Removed") = 1
                            Else
                                drnew("Removed") = CType(.Items(i).FindControl("hdnRemoved"), HtmlInputHidden).Value
                            End If

                            dt.Rows.Add(drnew)
                        Else
                            drNew1 = dtchilddup.NewRow
                            drNew1("Slno") = CType(.Items(i).FindControl("hidslno"), HtmlInputHidden).Value
                            drNew1("MedDesc") = CType(.Items(i).FindControl("hidMeddesc"), HtmlInputHidden).Value
                            drNew1("MedCode") = CType(.Items(i).FindControl("hidMedCode"), HtmlInputHidden).Value
                            drNew1("Qty") = CType(.Items(i).FindControl("hdnQty"), HtmlInputHidden).Value
                            drNew1("Loose") = CType(.Items(i).FindControl("hdnLoose"), HtmlInputHidden).Value
                            If e.CommandArgument = CType(.Items(i).FindControl("hidslno"), HtmlInputHidden).Value Then
                                drNew1("Removed") = 1
                            Else
                                drNew1("Removed") = CType(.Items(i).FindControl("hdnRemoved"), HtmlInputHidden).Value
                            End If

                            dtchilddup.Rows.Add(drNew1)
                        End If

                    Next
                End With
                dt.AcceptChanges()
                RptAddItems.DataSource = dt
                RptAddItems.DataBind()

                'Selected Row Removed From ChildTable
                Dim _Childtab As DataTable = Me.ViewState("RptAllData")
                ' dr2 is the removed item, and its code selects that medicine's batch rows from
                ' the table AddRow stored in ViewState("RptAllData"). A delete therefore relies on
                ' an AddRow earlier in the session.
                Dim dr2 As DataRow = dtchilddup.Select("Removed=1", "").FirstOrDefault

                Dim ViewVal As DataRow() = _Childtab.Select("MedCode='" & dr2("MedCode").ToString & "'", "")

                ' The removed amount is summed the same way AddRow builds the total (CInt of each
                ' Mrp) and then subtracted; for example, 258.000 − 210 gives 48.000.
                Dim TotalAmount As Double = ViewVal.Sum(Function(row) CInt(row.Field(Of String)("Mrp")))
                For Each dr3 As DataRow In ViewVal
                    _Childtab.Rows.Remove(dr3)
                Next

                TxtAmount.Value = FormatNumber(Convert.ToDouble(TxtAmount.Value) - TotalAmount, 3)
                ' HidMastAmount mirrors the new total.
                HidMastAmount.Value = TxtAmount.Value
                RptAllData.DataSource = _Childtab
                RptAllData.DataBind()

        End Select
    End Sub

    'Button Save Functoin 
    Protected Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        ' The button only forwards; SaveDepartmentIssue chooses between save and remove from
        ' hidRemovedMode.
        SaveDepartmentIssue()
    End Sub

    'ItemDataBound funtion For Removing the rows from Grid
    Protected Sub RptAddItems_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles RptAddItems.ItemDataBound
        ' Hides item rows flagged as removed. They stay in Items, so loops over Items still read
        ' them. The hdnRemoved text is compared numerically with 1.
        If (e.Item.ItemType = ListItemType.Item _
                Or e.Item.ItemType = ListItemType.AlternatingItem) _
                AndAlso CType(e.Item.FindControl("hdnRemoved"), HtmlInputHidden).Value = 1 Then
            e.Item.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Handles the saved-entries list. DeleteEntry only marks and hides the row and switches the
    ''' page into remove mode; nothing is deleted until Save is pressed. ViewEntry loads the saved
    ''' issue into the form.
    ''' </summary>
    Protected Sub RptDepIssueDetails_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles RptDepIssueDetails.ItemCommand
        Dim sIMNo As String
        Dim Reqno As String

        Select Case e.CommandName
            Case "DeleteEntry"
                ' The row is marked only when the command argument equals its HidItSlno.
                If e.CommandArgument = CType(e.Item.FindControl("HidItSlno"), HtmlInputHidden).Value Then
                    DirectCast(e.Item.FindControl("hiditemremoved"), HtmlInputHidden).Value = 1
                    e.Item.Visible = False
                    hidRemovedMode.Value = "R"
                End If

            Case "ViewEntry"
                ' data-req and data-imno are read from the clicked control through late binding,
                ' so the command source must expose Attributes.
                Reqno = e.CommandSource.Attributes("data-req").ToString()
                sIMNo = e.CommandSource.Attributes("data-imno").ToString()
                FillData(Reqno, sIMNo)
        End Select
    End Sub

    Protected Sub btnview_Click(sender As Object, e As EventArgs) Handles btnview.Click
        ' Starts a new issue: it shows the list, re-enables Save after FillData disabled it,
        ' fetches a fresh number and clears the form.
        RptDepIssueDetails.Visible = True
        BtnSave.Enabled = True
        FillIssueNo()
        ClearControls()
    End Sub

    Protected Sub BtnCalculate_Click(sender As Object, e As EventArgs) Handles BtnCalculate.Click
        Try
            ' Right after EditRow (hidBatchEdit "T"), the batch grid is first rebuilt from the
            ' batch rows posted in RptAllData for the medicine in the entry row; the amount pass
            ' below runs in every case.
            If hidBatchEdit.Value = "T" Then
                Dim dr1 As DataRow
                ' This needs ViewState("BatchTable"), left by btndummy_Click in an earlier
                ' request, for its schema; without it Clone fails and the catch only logs the
                ' error.
                Dim dtBatchView As DataTable = ViewState("BatchTable")
                'Rebinding of the  DtChildtab Table.
                FillChildRepeater()
                Dim dtRpt As DataTable = _DtChildtab.Clone
                Dim dtbatch As DataTable = dtBatchView.Clone

                With RptAllData
                    dtRpt.Clear()
                    For i As Integer = 0 To RptAllData.Items.Count - 1
                        dr1 = dtRpt.NewRow
                        dr1("MedCode") = CType(.Items(i).FindControl("hidAMedCode"), HtmlInputHidden).Value
                        dr1("Qty") = CType(.Items(i).FindControl("hidAQty"), HtmlInputHidden).Value
                        dr1("Loose") = CType(.Items(i).FindControl("hidALoose"), HtmlInputHidden).Value
                        dr1("BatchNo") = CType(.Items(i).FindControl("hidABatchNo"), HtmlInputHidden).Value
                        dr1("PRate") = CType(.Items(i).FindControl("hidAPRate"), HtmlInputHidden).Value
                        dr1("Amount") = CType(.Items(i).FindControl("hidAAmount"), HtmlInputHidden).Value
                        dr1("ExpDate") = CType(.Items(i).FindControl("hidAExpDate"), HtmlInputHidden).Value
                        dr1("PurType") = CType(.Items(i).FindControl("hidAPurType"), HtmlInputHidden).Value
                        dr1("MrpType") = CType(.Items(i).FindControl("hidAMrpType"), HtmlInputHidden).Value
                        dr1("Mrp") = CType(.Items(i).FindControl("hidAMrp"), HtmlInputHidden).Value
                        dr1("ActMrp") = CType(.Items(i).FindControl("hidAActMrp"), HtmlInputHidden).Value
                        dr1("Strip") = CType(.Items(i).FindControl("hidAStrip"), HtmlInputHidden).Value
                        dr1("Stockable") = CType(.Items(i).FindControl("hidAStockable"), HtmlInputHidden).Value
                        dr1("BatchRod") = CType(.Items(i).FindControl("hidABatchRod"), HtmlInputHidden).Value
                        dr1("QoH") = CType(.Items(i).FindControl("hidAQoH"), HtmlInputHidden).Value
                        dr1("SUCode") = CType(.Items(i).FindControl("hidASUCode"), HtmlInputHidden).Value
                        dr1("ItnPack") = CType(.Items(i).FindControl("hidAItnPack"), HtmlInputHidden).Value
                        dr1("TxCode") = CType(.Items(i).FindControl("hidATxCode"), HtmlInputHidden).Value
                        dr1("TxSlaper") = CType(.Items(i).FindControl("hidATxSlaper"), HtmlInputHidden).Value
                        dr1("DocDt") = CType(.Items(i).FindControl("hidADocDt"), HtmlInputHidden).Value
                        dr1("DocNo") = CType(.Items(i).FindControl("hidADocNo"), HtmlInputHidden).Value
                        dr1("DocType") = CType(.Items(i).FindControl("hidADocType"), HtmlInputHidden).Value
                        dr1("DocType") = CType(.Items(i).FindControl("hidADocType"), HtmlInputHidden).Value
                        dr1("ItcSlno") = CType(.Items(i).FindControl("hidAItcSlno"), HtmlInputHidden).Value
                        dr1("ActQty") = CType(.Items(i).FindControl("hidAActQty"), HtmlInputHidden).Value
                        dr1("ActLoose") = CType(.Items(i).FindControl("hidAActLoose"), HtmlInputHidden).Value


                        dtRpt.Rows.Add(dr1)
                    Next
                End With

                ' Maps child columns to batch-grid names. ActMrp goes back to BMrp and Mrp to
                ' BAmount, reversing the storage AddRow used.
                For Each dr As DataRow In dtRpt.Rows
                    dr1 = dtbatch.NewRow
                    dr1("MedCode") = dr("MedCode")
                    dr1("BatchCode") = dr("BatchNo")
                    dr1("BExpDate") = dr("ExpDate")
                    dr1("BQty") = dr("Qty")
                    dr1("BPRate") = dr("PRate")
                    dr1("BPurType") = dr("PurType")
                    dr1("BMrpType") = dr("MrpType")

                    ' Uses the same MRP type to word mapping as btndummy_Click.
                    Select Case (dr("MrpType"))
                        Case "N"
                            dr1("BType") = "No"
                        Case "P"
                            dr1("BType") = "Pack"
                        Case "B"
                            dr1("BType") = "Box"
                    End Select

                    dr1("BStrip") = dr("Strip")
                    dr1("BStockable") = dr("Stockable")
                    dr1("BBatchRod") = dr("BatchRod")
                    dr1("BQoH") = dr("QoH")
                    dr1("BSUCode") = dr("SUCode")
                    dr1("BItnPack") = dr("ItnPack")
                    dr1("BTxCode") = dr("TxCode")
                    dr1("BTxSlaper") = dr("TxSlaper")
                    dr1("BDocDt") = dr("DocDt")
                    dr1("BDocNo") = dr("DocNo")
                    dr1("BDocType") = dr("DocType")
                    dr1("BActQty") = dr("ActQty")
                    dr1("BItcSlno") = dr("ItcSlno")
                    dr1("BMrp") = dr("ActMrp")
                    dr1("BAmount") = dr("Mrp")
                    dr1("BActLoose") = dr("ActLoose")

                    dtbatch.Rows.Add(dr1)
                Next

                Dim sMedCode As String = ""

                With RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0)
                    sMedCode = CType(.FindControl("hidMedCode"), HtmlInputHidden).Value
                End With

                ' Only the footer medicine's stored rows are bound, so only batches picked for it
                ' before appear, not every batch of the medicine.
                Dim rowsbatch As DataRow() = dtbatch.Select("MedCode='" & sMedCode & "'", "")
                RptBatchDet.DataSource = rowsbatch
                RptBatchDet.DataBind()
                Dim rows As DataRow() = dtRpt.Select("MedCode='" & sMedCode & "'", "")
                ' For each stored row, the grid row with the same batch code is checked and given
                ' its stored quantity and loose value.
                For Each Row As DataRow In rows
                    With RptBatchDet
                        For j As Integer = 0 To RptBatchDet.Items.Count - 1
                            If CType(.Items(j).FindControl("LblBBatchCode"), Label).Text = Row("BatchNo").ToString Then
                                CType(.Items(j).FindControl("chksel"), HtmlInputCheckBox).Checked = True
                                CType(.Items(j).FindControl("TxtBQty"), HtmlInputText).Value = Row("Qty").ToString
                                CType(.Items(j).FindControl("TxtBLoose"), HtmlInputText).Value = Row("Loose").ToString
                            End If


                        Next
                    End With

                Next

            End If

            ' iBrkDefQty, the divisor for loose pricing, comes from the footer's hidbreakableQty
            ' and is read only when the footer loose box is filled.
            Dim IBrkQty As Double = 0
            Dim iBrkDefQty As Double = 0

            With RptAddItems.Controls(RptAddItems.Controls.Count - 1).Controls(0)
                If CType(.FindControl("txtLoose"), HtmlInputText).Value <> "" Then
                    IBrkQty = CType(.FindControl("txtLoose"), HtmlInputText).Value
                    iBrkDefQty = CType(.FindControl("hidbreakableQty"), HtmlInputHidden).Value
                Else
                    IBrkQty = 0
                End If
            End With

            ' For each checked row the amount is (MRP + MRP × TxSlaper / 100) × quantity, plus
            ' loose × unit price / iBrkDefQty. For example, MRP 20, TxSlaper 5, quantity 2, loose
            ' 3 and iBrkDefQty 10 give 42 + 21 / 10 × 3 = 48.3. The label then shows 48.300 and
            ' TxtBAmount holds 48.
            With RptBatchDet
                Dim dbAmount As Double
                For j As Integer = 0 To RptBatchDet.Items.Count - 1
                    If CType(.Items(j).FindControl("chksel"), HtmlInputCheckBox).Checked Then
                        Dim dblMrp As Double = Convert.ToDouble(CType(.Items(j).FindControl("LblBMrp"), Label).Text)
                        Dim dbTxSlaper As Double = Convert.ToDouble(CType(.Items(j).FindControl("hidTxSlaper"), HtmlInputHidden).Value)
                        Dim dbQty As Double = Convert.ToDouble(CType(.Items(j).FindControl("TxtBQty"), HtmlInputText).Value)
                        Dim dlbSlapTax As Double = dblMrp * dbTxSlaper / 100
                        dbAmount = (dblMrp + dlbSlapTax) * dbQty
                        Dim sloose As String = CType(.Items(j).FindControl("TxtBLoose"), HtmlInputText).Value
                        If sloose <> "" Then
                            If dbAmount <> 0 Then
                                Dim LooseAmount As Double = ((dblMrp + dlbSlapTax) / iBrkDefQty) * sloose
                                dbAmount = dbAmount + LooseAmount
                            Else
                                ' With a zero quantity amount, the loose part uses MRP without tax
                                ' and is rounded to a whole number (halves to even); for example,
                                ' 20 / 10 × 3 = 6.
                                Dim LooseAmount As Double = (dblMrp / iBrkDefQty) * sloose
                                dbAmount = dbAmount + Math.Round(LooseAmount, 0)
                            End If
                        End If
                        CType(.Items(j).FindControl("LblBAmount"), Label).Text = FormatNumber(dbAmount, 3)
                        CType(.Items(j).FindControl("TxtBAmount"), HtmlInputText).Value = Math.Round(dbAmount, 0)
                    Else
                        ' Unchecked rows show zero in both boxes; AddRow does not collect them.
                        CType(.Items(j).FindControl("LblBAmount"), Label).Text = "0.000"
                        CType(.Items(j).FindControl("TxtBAmount"), HtmlInputText).Value = "0.000"
                    End If
                Next
            End With

            ' Clearing the flag means later calculations for the same entry keep the grid as it is
            ' and only recompute amounts.
            hidBatchEdit.Value = ""

        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    'Page methods for the lookups of the page's script: rows as name/value pairs
    Private Shared Function ToLookup(ByVal dt As DataTable) As List(Of Dictionary(Of String, Object))
        ' Turns each row into a column-name to value dictionary, so the page-method serializer
        ' sends one object per row, in row order.
        Return dt.AsEnumerable().Select(Function(dr) dt.Columns.Cast(Of DataColumn)().ToDictionary(Function(dc) dc.ColumnName, Function(dc) dr(dc))).ToList()
    End Function

    ''' <summary>
    ''' Page method that client script can call; being Shared, it has no page instance or controls
    ''' and only passes the search text to the business layer.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function GetOutlets(ByVal term As String) As List(Of Dictionary(Of String, Object))
        Return ToLookup(New DepartmentIssueBLL().GetOutlets(term))
    End Function

    ''' <summary>
    ''' Same lookup shape for medicines, filtered by the given outlet and search text.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function GetMedicines(ByVal outlet As String, ByVal term As String) As List(Of Dictionary(Of String, Object))
        Return ToLookup(New DepartmentIssueBLL().GetMedicines(outlet, term))
    End Function

End Class
