Imports System.Globalization
Imports System.Net

<Collection("Lab")>
Public Class OpenPageTests

    <Fact>
    Public Sub OpeningThePageFillsItFromTheDatabase()
        ' One signed-in opening is matched in turn against each database-driven part of the page.
        Dim html As String = Browser.SignedIn().OpenHtml()
        ' The value is three days before today, written day-first with the invariant culture so
        ' the expected text does not depend on the test machine's locale.
        Assert.Contains("id=""txtFdate"" type=""text"" value=""" & Date.Today.AddDays(-3).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & """", html)
        Assert.Contains("<option value=""H2"">North Clinic</option>", html)
        Assert.Contains("<label id=""lblDblVeri"">Double Verification</label>", html)
        ' The label, the checked box and the hidden SMS value Y all belong to the default sign-in;
        ' the U2 test below expects each of them gone or N.
        Assert.Contains("id=""chkDoubleVeri"" type=""checkbox"" checked=""checked""", html)
        Assert.Contains("id=""hdnSMSParam"" type=""hidden"" value=""Y""", html)
        Assert.Contains("<option value=""R1"">Sample haemolysed</option>", html)
        Assert.Contains("<option value=""SR"">Service# Wise</option>", html)
        Assert.Contains("<li data-Nscode=PG1><a href='#'  class='Active' ><input type='checkbox'  checked='checked' ", html)
        Assert.Contains("id=""hdnsampleCancel"" type=""hidden"" value=""Y""", html)
        ' The sample collection selector is not drawn at all for this sign-in.
        Assert.DoesNotContain("DivSampleColSelection", html)
    End Sub

    <Fact>
    Public Sub WithoutSignInThePageSendsToTheSignIn()
        Dim answer = New Browser().Open()
        ' A Browser with no sign-in gets 302 Found, not the page.
        Assert.Equal(HttpStatusCode.Found, answer.StatusCode)
        ' OriginalString keeps the Location as it was sent, and only its start is compared, so
        ' anything after the path is ignored.
        Assert.StartsWith("/stubs/Login.aspx", answer.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub WithoutTheRightAndSettingsTheirPartsStayOff()
        ' U2 at H2 loses the double verification parts, the cancel reason and Service# Wise, yet
        ' still gets Sample# Wise.
        Dim html As String = Browser.SignedIn("U2", "H2").OpenHtml()
        Assert.DoesNotContain("chkDoubleVeri", html)
        Assert.DoesNotContain("lblDblVeri", html)
        Assert.DoesNotContain("Sample haemolysed", html)
        Assert.DoesNotContain("Service# Wise", html)
        Assert.Contains("<option value=""SW"">Sample# Wise</option>", html)
        Assert.Contains("id=""hdnSMSParam"" type=""hidden"" value=""N""", html)
    End Sub

    <Fact>
    Public Sub ChangingProcedureGroupsRedrawsTheChooserAndReloads()
        Dim browser As Browser = Browser.SignedIn()
        ' Posting BtntempLoadHome with hdnNSCode PG1 redraws PG1 active and checked and PG2
        ' unchecked, and adds the LoadDocHome and setcmbsel calls.
        Dim html As String = browser.PostBack(browser.OpenHtml(), "BtntempLoadHome", New Dictionary(Of String, String) From {{"hdnNSCode", "PG1"}})
        Assert.Contains("<li data-Nscode=PG1><a href='#'  class='Active' ><input type='checkbox'  checked='checked' ", html)
        Assert.Contains("<li data-Nscode=PG2><a href='#' ><input type='checkbox'  id=", html)
        Assert.Contains("LoadDocHome();", html)
        Assert.Contains("setcmbsel();", html)
        ' The session keeps the choice: the next opening draws the chooser with it.
        Assert.Contains("<li data-Nscode=PG2><a href='#' ><input type='checkbox'  id=", browser.OpenHtml())
        ' A chosen code that holds another's leaves that other one unchecked.
        html = browser.PostBack(browser.OpenHtml(), "BtntempLoadHome", New Dictionary(Of String, String) From {{"hdnNSCode", "PG10"}})
        ' PG10 contains the text PG1, yet PG1's entry is expected without checked='checked'.
        Assert.Contains("<li data-Nscode=PG1><a href='#' ><input type='checkbox'  id=", html)
    End Sub
End Class
