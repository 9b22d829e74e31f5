Imports Xunit

Public Class PageTests
    <Fact>
    Public Sub OpeningThePageShowsANewIssueNumberAndTodaysDate()
        Dim page As PageClient = PageClient.Open()
        ' A new issue number must be "DI" followed by exactly six digits.
        Assert.Matches("^DI\d{6}$", page.Form("TxtIssueNo"))
        ' The date is today's, in day/month/year order.
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy"), page.Form("txtDate"))
        ' The amount starts at zero, shown with three decimals.
        Assert.Equal("0.000", page.Form("TxtAmount"))
    End Sub
End Class
