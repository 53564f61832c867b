''' <summary>
''' Checks the HTML that Browser.Grid returns for a bill, a patient or a sample, for different users
''' and with double verification. It also covers the DrawCheckAllTbl list and the postback that asks
''' for it. Assertions match exact fragments, so spacing, quote style and attribute order in the
''' drawn markup all matter.
''' </summary>
<Collection("Lab")>
Public Class ResultGridTests

    <Fact>
    Public Sub DrawResultDrawsTheBillsResultsUnderTheirMainProcedure()
        Dim grid As String = Browser.SignedIn().Grid("B1")
        Assert.Contains("Main Procedure : </span>Complete Blood Count", grid)
        ' The main procedure row joins its tests' codes, comma-separated, into one data-pdCode.
        Assert.Contains("data-pdCode='HB01,WBC1,GLU1,CUL1'", grid)
        Assert.Contains("<td>10.5</td>", grid)
        Assert.Contains("<td>No growth</td>", grid)
        ' Apostrophes in the remarks, advice and remark texts come out as &#39;, so they cannot
        ' end the single-quoted attributes.
        Assert.Contains("data-remarks='Repeat If Patient&#39;s Result Abnormal'", grid)
        Assert.Contains("data-advice='Fast from 8 o&#39;clock'", grid)
        Assert.Contains("data-remark='Smith&#39;s lab'", grid)
        Assert.Contains("PartialRefund.png", grid)
        Assert.Contains("<option value='Y'>Checked Ok</option>", grid)
    End Sub

    <Fact>
    Public Sub DrawResultFindsByPatientAndBySample()
        Dim browser As Browser = Browser.SignedIn()
        ' An empty bill number with ptNo P1 draws B1 but not B3.
        Dim byPatient As String = browser.Grid("", ptNo:="P1")
        Assert.Contains("data-Bmno='B1'", byPatient)
        Assert.DoesNotContain("data-Bmno='B3'", byPatient)
        ' Sample SM2 draws Glucose but not Haemoglobin.
        Dim bySample As String = browser.Grid("", sampNo:="SM2")
        Assert.Contains("title='Glucose'", bySample)
        Assert.DoesNotContain("title='Haemoglobin'", bySample)
    End Sub

    <Fact>
    Public Sub DrawResultMarksAbnormalDoubleVerifiedMachineAndBlockedResults()
        Dim grid As String = Browser.SignedIn().Grid("B1")
        ' Abnormal results get the Abnormal legend and double-verified ones a D legend. A result
        ' at status F shows Preliminary Check selected.
        Assert.Contains("class=' Abnormal Legend LGShadow'", grid)
        Assert.Contains("class='DblVeri Legend LGShadow'>D</div>", grid)
        Assert.Contains("<option selected value='F'>Preliminary Check</option>", grid)
        Assert.Contains("MechineResult", grid)
        Assert.Contains("data-BlockReason='Awaiting patient&#39;s payment' data-BlockUser='Anna Smith'", grid)
    End Sub

    <Fact>
    Public Sub DrawResultOffersOnlyWhatTheUserMayDo()
        ' U2 sees the grid without the three status options. The unblock-print button is still
        ' drawn but is hidden with display: none.
        Dim grid As String = Browser.SignedIn("U2").Grid("B1")
        Assert.Contains("Main Procedure", grid)
        Assert.DoesNotContain("Checked Ok", grid)
        Assert.DoesNotContain("Result Canceled", grid)
        Assert.DoesNotContain("Sample Canceled", grid)
        Assert.Contains("class='btnUnBlockprint imgPrint'", grid)
        Assert.Contains("src='../img/UnBlockPrint.png' style='top: 4px;display: none;'", grid)
    End Sub

    <Fact>
    Public Sub DrawResultForDoubleVerificationListsOnlyResultsAwaitingTheSecondCheck()
        Dim grid As String = Browser.SignedIn().Grid("B1", dblVeri:="Y")
        Assert.Contains("title='Glucose'", grid)
        Assert.DoesNotContain("title='Haemoglobin'", grid)
    End Sub

    <Fact>
    Public Sub DrawResultWithoutSessionSaysSo()
        ' A Browser with no sign-in gets this exact fragment from the grid call, whereas opening
        ' the page gets a redirect.
        Assert.Equal("<div>Session Expires</div>", New Browser().Grid("B1"))
    End Sub

    <Fact>
    Public Sub CheckAllListsTheBillsTestsWithNotEnteredOnesUnchecked()
        Dim browser As Browser = Browser.SignedIn()
        ' An empty mainpdCode lists every code passed. Haemoglobin comes pre-checked, while White
        ' Cell Count has no checked attribute.
        Dim list As String = browser.Send("DrawCheckAllTbl", "pdCode=HB01,WBC1,GLU1,CUL1", "BmcSlno=S1", "DblVeri=N", "ProResult=N", "mainpdCode=")
        Assert.Contains("checked='checked' /></td><td style='font-size: 11px;'>Haemoglobin", list)
        Assert.Contains("class='chkAcc' runat='server'   /></td><td style='font-size: 11px;'>White Cell Count", list)
        Assert.Contains("Urine Culture", list)
        ' CBC1 as mainpdCode narrows the list to that procedure's tests, so Urine Culture drops
        ' out.
        Dim group As String = browser.Send("DrawCheckAllTbl", "pdCode=HB01,WBC1,GLU1,CUL1", "BmcSlno=S1", "DblVeri=N", "ProResult=N", "mainpdCode=CBC1")
        Assert.Contains("White Cell Count", group)
        Assert.DoesNotContain("Urine Culture", group)
        ' A code with a quote mark placed beside HB01 still lets Haemoglobin be listed.
        Assert.Contains("Haemoglobin", browser.Send("DrawCheckAllTbl", "pdCode=HB01,X'1", "BmcSlno=S1", "DblVeri=N", "ProResult=N", "mainpdCode="))
    End Sub

    <Fact>
    Public Sub CheckAllPostbackAsksForTheList()
        Dim browser As Browser = Browser.SignedIn()
        ' The hidden fields carry the codes, the bill number and the hdndblver and hdnproresult
        ' flags; posting btndummy answers with the showcheckalltbl script call.
        Dim fields As New Dictionary(Of String, String) From {{"hdnpdcode", "HB01,GLU1"}, {"hdnbillno", "S1"}, {"hdndblver", "N"}, {"hdnproresult", "N"}}
        Assert.Contains("showcheckalltbl();", browser.PostBack(browser.OpenHtml(), "btndummy", fields))
    End Sub
End Class
