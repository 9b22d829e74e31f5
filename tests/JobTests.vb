Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The page's server-side jobs, driven over HTTP as a browser does
Public Class JobTests

    ''' <summary>
    ''' PageClient keeps a checkbox in Form only while it is checked, so these are the names of the
    ''' ticked batch rows.
    ''' </summary>
    Private Shared Function Checked(page As PageClient) As List(Of String)
        Return page.Form.Keys.Where(Function(k) k.StartsWith("RptBatchDet$") AndAlso k.EndsWith("$chksel")).ToList()
    End Function

    ''' <summary>
    ''' One batch-grid field's values, one per row, in the order the page lists the rows.
    ''' </summary>
    Private Shared Function BatchValues(page As PageClient, sId As String) As List(Of String)
        Return page.Form.Where(Function(f) f.Key.StartsWith("RptBatchDet$") AndAlso f.Key.EndsWith("$" & sId)).Select(Function(f) f.Value).ToList()
    End Function

    ' A page with two lines added: 50 of a medicine with batches of 40 and 60, and 5 of one with a batch of 30
    Private Shared Function PageWithTwoLines() As (Page As PageClient, Med1 As String, Med2 As String)
        Dim sMed1 As String = NewMedicine(40, 60), sMed2 As String = NewMedicine(30)
        ' Each PageClient keeps its own cookie session, so each Open starts a page of its own.
        Dim page As PageClient = PageClient.Open()
        AddLine(page, sMed1, 50)
        AddLine(page, sMed2, 5)
        Return (page, sMed1, sMed2)
    End Function

    <Fact>
    Public Sub BatchDetailsSpreadTheQuantityOverTheBatchesEarliestExpiryFirst()
        Dim sMed As String = NewMedicine(40, 60)
        Dim page As PageClient = PageClient.Open()
        Choose(page, sMed, 50)
        ' Earliest expiry first: B1 gives all its 40 and B2 the remaining 10, with both rows
        ' ticked.
        Assert.Equal({sMed & "-B1", sMed & "-B2"}, page.Texts("LblBBatchCode"))
        Assert.Equal(2, Checked(page).Count)
        Assert.Equal({"40", "10"}, BatchValues(page, "TxtBQty"))
        ' (MRP + 12% tax) x quantity: (10 + 1.2) x 40 and (11 + 1.32) x 10
        Assert.Equal({"448", "123.2"}, BatchValues(page, "TxtBAmount"))
    End Sub

    <Fact>
    Public Sub AQuantityPastTheStockIsRefused()
        Dim sMed As String = NewMedicine(40, 60)
        Dim page As PageClient = PageClient.Open()
        ' 101 is one more than the 100 held over both batches.
        Choose(page, sMed, 101)
        Assert.Contains("Stock Not Available", page.Messages())
        Assert.Equal("", page.Form(page.Footer("TxtQty")))
        Assert.Empty(page.Texts("LblBBatchCode"))
    End Sub

    <Fact>
    Public Sub CalculateRecalculatesTickedUntickedAndLooseAmounts()
        Dim sMed As String = NewMedicine(40, 60)
        Dim page As PageClient = PageClient.Open()
        Choose(page, sMed, 50)
        ' Dropping the second row's chksel posts it unticked, as a browser does with a cleared
        ' box.
        page.Form.Remove("RptBatchDet$ctl02$chksel")
        page.Press("BtnCalculate")
        Assert.Equal({"448", "0.000"}, BatchValues(page, "TxtBAmount"))

        ' 5 loose units of a 10-unit pack add half a pack's price to the 40 packs: 448 + 11.2 / 10 x 5, whole
        page.Form(page.Footer("txtLoose")) = "5"
        ' The loose units go both in the entry row and on the first batch row.
        page.Form("RptBatchDet$ctl01$TxtBLoose") = "5"
        page.Press("BtnCalculate")
        Assert.Equal({"454", "0.000"}, BatchValues(page, "TxtBAmount"))
    End Sub

    <Fact>
    Public Sub AddingLinesAddsTheirAmountsToTheTotal()
        Dim lines = PageWithTwoLines(), page As PageClient = lines.Page
        ' 448 + 123 (the batch amounts, whole) + 56
        Assert.Equal("627.000", page.Form("TxtAmount"))
        Assert.Equal("50", page.Form(page.RowName("hdnQty", "hidMedCode", lines.Med1)))
        Assert.Equal("5", page.Form(page.RowName("hdnQty", "hidMedCode", lines.Med2)))
        ' After each add, the entry row and the batch grid are empty for the next medicine.
        Assert.Equal("", page.Form(page.Footer("hidMedCode")))
        Assert.Empty(page.Texts("LblBBatchCode"))
    End Sub

    <Fact>
    Public Sub ABlankRepeatedOrShortLineIsNotAdded()
        Dim sMed As String = NewMedicine(30), sMed2 As String = NewMedicine(40, 60)
        Dim page As PageClient = PageClient.Open()
        ' Add is pressed with no medicine chosen.
        page.Press(page.Footer("imgAdd"), True)
        Assert.Contains("Medicine Name Cannot be blank", page.Messages())

        AddLine(page, sMed, 10)
        ' The same medicine again is refused, so the first line keeps its 10 and the total stays
        ' 112, that line's 10 x 11.2.
        AddLine(page, sMed, 6)
        Assert.Contains("Medicine Already added", page.Messages())
        Assert.Equal("10", page.Form(page.RowName("hdnQty", "hidMedCode", sMed)))
        Assert.Equal("112.000", page.Form("TxtAmount"))

        ' 50 asked, the ticked batch holds 40: the other line's 10 does not make up the difference
        Choose(page, sMed2, 50)
        page.Form.Remove("RptBatchDet$ctl02$chksel")
        page.Press(page.Footer("imgAdd"), True)
        Assert.Contains("Quantity Mismatch", page.Messages())
        ' The refused line leaves the total at the first line's 112.
        Assert.Equal("112.000", page.Form("TxtAmount"))
    End Sub

    <Fact>
    Public Sub EditingALineBringsBackItsTickedBatchesAndAddsItAgain()
        Dim lines = PageWithTwoLines(), page As PageClient = lines.Page
        ' Editing moves the line into the entry row, and the answer includes the OnInputPopulate()
        ' call for the browser script.
        page.Press(page.RowName("imgEdit", "hidMedCode", lines.Med1), True)
        Assert.Equal(lines.Med1, page.Form(page.Footer("hidMedCode")))
        Assert.Equal("50", page.Form(page.Footer("TxtQty")))
        Assert.Contains("OnInputPopulate();", page.Html)

        ' Calculate ticks the batches again with the same 40 and 10 split.
        page.Press("BtnCalculate")
        Assert.Equal(2, Checked(page).Count)
        Assert.Equal({"40", "10"}, BatchValues(page, "TxtBQty"))

        ' Adding the edited line replaces it, so there are still two lines and the same 627 total.
        page.Press(page.Footer("imgAdd"), True)
        Assert.Empty(page.Messages())
        Assert.Equal(2, page.Form.Keys.Where(Function(k) k.EndsWith("$hdnQty")).Count())
        Assert.Equal("627.000", page.Form("TxtAmount"))
    End Sub

    <Fact>
    Public Sub DeletingALineTakesItsAmountOffTheTotal()
        Dim lines = PageWithTwoLines(), page As PageClient = lines.Page
        ' Only the second line's 56 is left in the total, and no field holds the first medicine's
        ' code.
        page.Press(page.RowName("ImgDelete", "hidMedCode", lines.Med1), True)
        Assert.Equal("56.000", page.Form("TxtAmount"))
        Assert.DoesNotContain(lines.Med1, page.Form.Values)
    End Sub

    <Fact>
    Public Sub ClearingTheEntryRowEmptiesItAndTheBatches()
        Dim sMed As String = NewMedicine(40, 60)
        Dim page As PageClient = PageClient.Open()
        ' Pressed once on an empty entry row first, where it must not fail either.
        page.Press(page.Footer("ImgClear"), True)
        Choose(page, sMed, 50)
        page.Press(page.Footer("ImgClear"), True)
        Assert.Equal("", page.Form(page.Footer("hidMedCode")))
        Assert.Equal("", page.Form(page.Footer("txtMedName")))
        Assert.Equal("", page.Form(page.Footer("TxtQty")))
        Assert.Empty(page.Texts("LblBBatchCode"))
    End Sub

    <Fact>
    Public Sub SavingTakesTheStockOffAndStartsANewIssue()
        Dim sMed1 As String = NewMedicine(40, 60), sMed2 As String = NewMedicine(30)
        ' 50 of the first medicine empties the 40 batch and takes 10 of the 60; 5 of the second
        ' medicine leaves 25 of its 30.
        Dim saved = SaveIssue("CAS", sMed1, 50, sMed2, 5)
        Assert.Equal({0, 50}, Stock(sMed1))
        Assert.Equal({25}, Stock(sMed2))
        Assert.Equal(1, IssueCount(saved.IssueNo))
        ' The page then shows the next number, a zero total and an empty entry row.
        Assert.NotEqual(saved.IssueNo, saved.Page.Form("TxtIssueNo"))
        Assert.Equal("0.000", saved.Page.Form("TxtAmount"))
        Assert.Equal("", saved.Page.Form(saved.Page.Footer("hidMedCode")))
    End Sub

    <Fact>
    Public Sub SaveRefusesNoOutletTheOwnOutletAndNoLines()
        Dim page As PageClient = PageClient.Open()
        ' The checks come in turn: no outlet, the page's own outlet, then no lines; none of them
        ' stores an issue under the number shown.
        page.Press("BtnSave")
        Assert.Contains("Please Select Outlet", page.Messages())
        page.Form("hidOutletCode") = Store
        page.Press("BtnSave")
        Assert.Contains("Please Select Another Outlet", page.Messages())
        page.Form("hidOutletCode") = "ICU"
        page.Press("BtnSave")
        Assert.Contains("Please Add Any Medicines", page.Messages())
        Assert.Equal(0, IssueCount(page.Form("TxtIssueNo")))
    End Sub

    <Fact>
    Public Sub ASaveOfMoreThanIsLeftChangesNoStock()
        Dim sMed1 As String = NewMedicine(100), sMed2 As String = NewMedicine(30)
        ' This page is filled while 100 packs are in stock; the other medicine is added first, so
        ' its stock is taken before the failing line.
        Dim late As PageClient = PageClient.Open()
        AddLine(late, sMed2, 5)
        AddLine(late, sMed1, 80)
        ' Another issue takes 80, leaving 20, so the late save of 80 is refused and rolled back,
        ' and the other medicine keeps its 30.
        SaveIssue("ICU", sMed1, 80)
        late.Form("hidOutletCode") = "ICU"
        late.Press("BtnSave")
        Assert.Contains("In sufficient Quantity on Batch", late.Messages())
        Assert.Equal({20}, Stock(sMed1))
        Assert.Equal({30}, Stock(sMed2))
    End Sub

    <Fact>
    Public Sub ViewPreviousListsTheSavedIssues()
        Dim saved = SaveIssue("OT", NewMedicine(30), 5)
        Dim page As PageClient = PageClient.Open()
        ' The list row shows the saved number, OT's department name and today's date as
        ' dd/MM/yyyy.
        page.Press("btnview")
        Assert.Contains(saved.IssueNo, page.Texts("lblIssueNo"))
        Assert.Equal("Operation Theatre", page.Texts("lblDepName")(page.Texts("lblIssueNo").IndexOf(saved.IssueNo)))
        Assert.Contains(Date.Today.ToString("dd/MM/yyyy"), page.Texts("lblReqDate"))
    End Sub

    <Fact>
    Public Sub ViewingAnIssueShowsItsHeaderLinesAndTickedBatchesWithSaveOff()
        Dim sMed1 As String = NewMedicine(40, 60), sMed2 As String = NewMedicine(30)
        Dim saved = SaveIssue("CAS", sMed1, 50, sMed2, 5)
        Dim page As PageClient = saved.Page
        page.Press("btnview")
        ' Viewing loads the saved issue back into the page.
        page.Press(page.IssueRow(saved.IssueNo, "ImgView"), True)
        Assert.Equal(saved.IssueNo, page.Form("TxtIssueNo"))
        Assert.Equal("Casualty", page.Form("TxtOutlet"))
        Assert.Equal("CAS", page.Form("hidOutletCode"))
        Assert.Equal("627.000", page.Form("TxtAmount"))
        Assert.Equal("50", page.Form(page.RowName("hdnQty", "hidMedCode", sMed1)))
        Assert.Equal("5", page.Form(page.RowName("hdnQty", "hidMedCode", sMed2)))
        ' Three batch rows are ticked: 40 and 10 of the first medicine and 5 of the second.
        Assert.Equal(3, Checked(page).Count)
        Assert.Equal({"10", "40", "5"}, BatchValues(page, "TxtBQty").Order())
        ' Save is rendered disabled while a saved issue is shown.
        Assert.Matches("name=""BtnSave""[^>]*disabled=""disabled""", page.Html)

        ' back to the list: Save is on again, for a new issue under a new number
        page.Press("btnview")
        Assert.DoesNotMatch("name=""BtnSave""[^>]*disabled=""disabled""", page.Html)
        Assert.NotEqual(saved.IssueNo, page.Form("TxtIssueNo"))
    End Sub

    <Fact>
    Public Sub RemovingIssuesPutsTheStockBackAndDropsThemFromTheList()
        Dim sMed As String = NewMedicine(40, 60)
        Dim first = SaveIssue("ICU", sMed, 50)
        ' The first issue took 40 from B1 and 10 from B2, leaving 0 and 50; B1 is then empty, so
        ' this one takes its 10 from B2, leaving 40.
        Dim saved = SaveIssue("OT", sMed, 10)
        Dim page As PageClient = saved.Page
        page.Press("btnview")
        ' Both issues are only marked in the list; Save removes them.
        page.Press(page.IssueRow(first.IssueNo, "imgDelete"), True)
        page.Press(page.IssueRow(saved.IssueNo, "imgDelete"), True)
        page.Press("BtnSave")
        Assert.Contains("Data Removed Successfully", page.Messages())
        ' Putting back 50 and 10 restores 40 and 60.
        Assert.Equal({40, 60}, Stock(sMed))
        Assert.Equal(0, IssueCount(first.IssueNo))
        Assert.Equal(0, IssueCount(saved.IssueNo))
        Assert.DoesNotContain(first.IssueNo, page.Texts("lblIssueNo"))
        Assert.DoesNotContain(saved.IssueNo, page.Texts("lblIssueNo"))
        ' a removed issue's number is not given again
        Assert.NotEqual(saved.IssueNo, page.Form("TxtIssueNo"))
    End Sub
End Class
