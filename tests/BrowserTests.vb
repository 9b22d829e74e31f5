Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Support.UI
Imports Xunit

' The page's client script in Debian's Chromium: the lookups, the batch grid and a save
Public Class BrowserTests
    <Fact>
    Public Sub LookupsFillTheEntryAndTheIssueIsSaved()
        ' Two medicines: the first has batches of 40 and 60 packs, the second has one batch of 30.
        Dim sMed1 As String = NewMedicine(40, 60), sMed2 As String = NewMedicine(30)
        Dim options As New ChromeOptions With {.BinaryLocation = "/usr/bin/chromium"}
        ' Headless Chromium and its chromedriver are taken from /usr/bin.
        options.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--disable-background-networking", "--window-size=1280,900")
        Using driver As New ChromeDriver(ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver"), options)
            Dim wait As New WebDriverWait(driver, TimeSpan.FromSeconds(15))
            ' Postbacks redraw parts of the page, so an element found before a redraw can go
            ' stale; the wait then retries instead of failing.
            wait.IgnoreExceptionTypes(GetType(StaleElementReferenceException))
            driver.Navigate().GoToUrl(PageClient.SiteUrl & "/DepartmentIssue.aspx")
            Dim sIssueNo As String = driver.FindElement(By.Id("TxtIssueNo")).GetAttribute("value")
            ' Found afresh on each call because a postback replaces the entry row: first the table
            ' row holding txtMedName, then its control whose name ends in $sId.
            Dim footer = Function(sId As String) driver.FindElement(By.CssSelector("input[name$='$txtMedName']")).FindElement(By.XPath("ancestor::tr")).FindElement(By.CssSelector("input[name$='$" & sId & "']"))
            Dim pick = Sub(input As IWebElement, sTyped As String, sItem As String)
                           input.SendKeys(sTyped)
                           ' Waits for the visible autocomplete menu entry whose text is exactly
                           ' sItem and clicks it.
                           wait.Until(Function(d) d.FindElements(By.XPath("//li[contains(@class,'ui-menu-item')]/a[text()='" & sItem & "']")).Where(Function(a) a.Displayed).FirstOrDefault()).Click()
                       End Sub
            Dim batchesShown = Function(sMed As String) wait.Until(Function(d) d.FindElements(By.CssSelector("span[id*='LblBBatchCode']")).Any(Function(s) s.Text.StartsWith(sMed)))

            pick(driver.FindElement(By.Id("TxtOutlet")), "casu", "Casualty")
            Assert.Equal("CAS", driver.FindElement(By.Id("hidOutletCode")).GetAttribute("value"))

            pick(footer("txtMedName"), sMed1.ToLower(), "Test " & sMed1)
            Assert.Equal(sMed1, footer("hidMedCode").GetAttribute("value"))
            Assert.Equal("100", footer("hidQoh").GetAttribute("value"))
            Assert.Equal("10", footer("hidbreakableQty").GetAttribute("value"))
            ' The amounts below are those of 50 packs, so only the digits of "5x0" are kept.
            footer("TxtQty").SendKeys("5x0" & Keys.Tab)
            batchesShown(sMed1)
            Dim amounts = Function() driver.FindElements(By.CssSelector("input[name$='$TxtBAmount']")).Select(Function(a) a.GetAttribute("value")).ToList()
            ' 40 packs x 11.2 and 10 packs x 12.32, each the MRP with 12% tax.
            Assert.Equal({"448", "123.2"}, amounts())

            driver.FindElements(By.CssSelector("input[name$='$chksel']"))(1).Click()
            ' Unticking the second batch zeroes its amount; ticking it again brings back 123, now
            ' rounded to a whole number.
            wait.Until(Function(d) amounts()(1) = "0.000")
            driver.FindElements(By.CssSelector("input[name$='$chksel']"))(1).Click()
            wait.Until(Function(d) amounts()(1) = "123")
            ' 5 loose units add half of an 11.2 pack: 448 + 5.6 = 453.6, shown as 454.
            footer("txtLoose").SendKeys("5" & Keys.Tab)
            wait.Until(Function(d) amounts()(0) = "454")

            footer("imgAdd").Click()
            wait.Until(Function(d) d.FindElement(By.Id("TxtAmount")).GetAttribute("value") <> "0.000")
            pick(footer("txtMedName"), sMed2, "Test " & sMed2)
            footer("TxtQty").SendKeys("5" & Keys.Tab)
            batchesShown(sMed2)
            footer("imgAdd").Click()
            wait.Until(Function(d) d.FindElements(By.CssSelector("input[name$='$hdnQty']")).Count = 2)
            driver.FindElement(By.Id("BtnSave")).Click()
            wait.Until(Function(d) d.FindElement(By.Id("divMessage")).Text = "Entry Saved Successfully")
            Assert.NotEqual(sIssueNo, driver.FindElement(By.Id("TxtIssueNo")).GetAttribute("value"))
            ' The first medicine's 50 came as 40 from its first batch and 10 from its second; the
            ' other medicine gave 5 of its 30.
            Assert.Equal({0, 50}, Stock(sMed1))
            Assert.Equal({25}, Stock(sMed2))

            ' Close closes the window (one that a script opened, as browsers allow)
            driver.ExecuteScript("window.open(arguments[0])", PageClient.SiteUrl & "/DepartmentIssue.aspx")
            driver.SwitchTo().Window(driver.WindowHandles(1))
            ' Once the button has closed the second window, only the first window's handle is
            ' left.
            wait.Until(Function(d) d.FindElement(By.Id("CloseButton"))).Click()
            wait.Until(Function(d) d.WindowHandles.Count = 1)
        End Using
    End Sub
End Class
