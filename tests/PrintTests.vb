''' <summary>
''' Drives the print calls through Browser.Send. SavePrintBlock blocks or unblocks printing, and
''' ResultPrint answers T or N for a bill's listed tests and the signed-in user. ResultMail returns
''' the patient's mail panel or a warning that begins with W. The effects of a block are read back
''' from the redrawn grid or from testresult directly.
''' </summary>
<Collection("Lab")>
Public Class PrintTests

    ''' <summary>
    ''' Procedure CBC1, test HB01 and patient P1 are fixed for every call. chkAll Y widens the block
    ''' to the whole bill, Mode B blocks and Mode U unblocks.
    ''' </summary>
    Private Shared Function Block(browser As Browser, bmcSlno As String, chkAll As String, reason As String, mode As String) As String
        Return browser.Send("SavePrintBlock", "Pd_CODE=CBC1", "BmcSlno=" & bmcSlno, "BmcCnt=1", "testPD_CODE=HB01", "PtNo=P1", "chkAll=" & chkAll,
                            "Reason=" & reason, "Mode=" & mode, "Dblveri=N", "FromVerification=Y")
    End Function

    <Fact>
    Public Sub BlockingAResultsPrintShowsItsReasonAndUnblockingClearsIt()
        Dim browser As Browser = Browser.SignedIn()
        Assert.Equal("T", Block(browser, "S14", "N", "Not paid yet", "B"))
        Assert.Contains("data-BlockReason='Not paid yet' data-BlockUser='Anna Smith' data-test='HB01'", browser.Grid("B14"))
        ' With chkAll N only HB01 is blocked, so WBC1 of S14 keeps N.
        Assert.Equal("N", LabData.Value("SELECT TSC_PRINTED FROM testresult WHERE BMC_SLNO = 'S14' AND TSC_PDCODESUB = 'WBC1'"))
        Assert.Equal("T", Block(browser, "S14", "N", "", "U"))
        ' After unblocking with an empty reason, the grid no longer offers the unblock button.
        Assert.DoesNotContain("btnUnBlockprint", browser.Grid("B14"))
    End Sub

    <Fact>
    Public Sub BlockingWithAllBlocksEveryResultOfTheBill()
        Assert.Equal("T", Block(Browser.SignedIn(), "S12", "Y", "Whole bill", "B"))
        Assert.Equal("3", LabData.Value("SELECT COUNT(*) FROM testresult WHERE BMC_SLNO = 'S12' AND TSC_PRINTED = 'B'"))
    End Sub

    <Fact>
    Public Sub PrintingGathersTheVerifiedResultsLeavingBlockedAndHiddenOnesOut()
        Dim browser As Browser = Browser.SignedIn()
        Assert.Equal("T", browser.Send("ResultPrint", "BmcSlno=S7", "pdCode=HB01,WBC1,GLU1"))
        ' The full list answers T although WBC1 alone answers N, while GLU1 alone answers T.
        Assert.Equal("N", browser.Send("ResultPrint", "BmcSlno=S7", "pdCode=WBC1"))
        Assert.Equal("T", browser.Send("ResultPrint", "BmcSlno=S7", "pdCode=GLU1"))
        ' A code with a quote mark placed beside GLU1 still answers T.
        Assert.Equal("T", browser.Send("ResultPrint", "BmcSlno=S7", "pdCode=GLU1,X'1"))
        ' U2 gets N for the same GLU1 that the default sign-in may print.
        Assert.Equal("N", Browser.SignedIn("U2").Send("ResultPrint", "BmcSlno=S7", "pdCode=GLU1"))
    End Sub

    <Fact>
    Public Sub MailShowsThePatientsPanel()
        Dim panel As String = Browser.SignedIn().Send("ResultMail", "ptNo=P1", "BmcSlno=S7", "bmNo=B7")
        Assert.Contains("Mary Major", panel)
        Assert.Contains("mary@example.org", panel)
        Assert.Contains(">B7</b>", panel)
    End Sub

    <Fact>
    Public Sub MailWarnsWhenItCannotBeSent()
        Dim browser As Browser = Browser.SignedIn()
        Dim mail = Function(ptNo As String, bmcSlno As String) browser.Send("ResultMail", "ptNo=" & ptNo, "BmcSlno=" & bmcSlno, "bmNo=B")
        ' Each warning is compared exactly, trailing space included. S8 has no verified result, P2
        ' has no address, P3 has an invalid one, and P9 is not on the bill.
        Assert.Equal("W No verified result found ! ", mail("P1", "S8"))
        Assert.Equal("W No Email Address is Given Against Patient ! ", mail("P2", "S13"))
        Assert.Equal("W Not A Valid  Email Address is Given Against Patient !", mail("P3", "S6"))
        Assert.Equal("W Patient Number Not Fount In the Bill! ", mail("P9", "S6"))
    End Sub
End Class
