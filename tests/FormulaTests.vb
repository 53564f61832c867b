''' <summary>
''' Calls the formula page method on the shared lab data and checks both a computed value and the
''' reason given when a formula cannot be computed: a non-numeric input, a zero result, and an input
''' that is missing from the bill.
''' </summary>
<Collection("Lab")>
Public Class FormulaTests

    Private Shared Function Calculate(browser As Browser, bmcSlno As String, bmcCnt As String, test As String) As String
        Return browser.Send("FormulaCalculation", "BmcCnt=" & bmcCnt, "BmcSlno=" & bmcSlno, "TestPdCode=" & test)
    End Function

    <Fact>
    Public Sub AFormulaIsCalculatedFromTheBillsResultsAndStored()
        Assert.Equal("6.13", Calculate(Browser.SignedIn(), "S4", "2", "RAT1"))
        ' The value must also be stored against the bill's row for RAT1, with the entered flag set
        ' to Y.
        Assert.Equal("6.13 Y", LabData.Value("SELECT CONCAT(TSN_RESULT, ' ', TSC_ENTERED) FROM testresult WHERE BMC_SLNO = 'S4' AND TSC_PDCODESUB = 'RAT1'"))
    End Sub

    <Fact>
    Public Sub AFormulaThatCannotBeCalculatedSaysWhy()
        Dim browser As Browser = Browser.SignedIn()
        Assert.Equal("C Urine Culture Is Not Numeric Type !", Calculate(browser, "S4", "1", "RAT2"))
        Assert.Equal("C Albumin Result Not Found !", Calculate(browser, "S4", "1", "RAT3"))
        Assert.Equal("C Albumin Procedure Not Found in the Bill !", Calculate(browser, "S1", "1", "RAT3"))
    End Sub
End Class
