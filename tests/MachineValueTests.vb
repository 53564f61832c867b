''' <summary>
''' Exercises the machine-value calls against the lab database. A list of machine readings is drawn
''' for one test or for a whole group, and a picked reading is then saved. The save is checked
''' through the redrawn grid or by reading testresult directly. NormType decides how a value is
''' stored: C stores it as text and N as a number.
''' </summary>
<Collection("Lab")>
Public Class MachineValueTests

    <Fact>
    Public Sub APickedMachineValueBecomesTheTestsResult()
        Dim browser As Browser = Browser.SignedIn()
        Dim values As String = browser.Method("DrawMachineValues", New With {.BmcSlno = "S5", .TestPdCode = "HB01", .PdCode = "CBC1"})
        ' Both readings of HB01 on S5 are listed, each as a bold time cell beside a bold value
        ' cell.
        Assert.Contains("<td><b>02/12/2026 09:20:00 AM</b></td><td><b>13.4</b></td>", values)
        Assert.Contains("<td><b>02/12/2026 09:25:00 AM</b></td><td><b>13.9</b></td>", values)
        ' Saving the later 13.9 answers T, and bill B5's grid then shows 13.9.
        Assert.Equal("T", browser.Method("UpdateMechineResultChanges", New With {.BmcSlno = "S5", .TestPdCode = "HB01", .PdCode = "CBC1", .Result = "13.9", .NormType = "N"}))
        Assert.Contains("<td>13.9</td>", browser.Grid("B5"))
    End Sub

    <Fact>
    Public Sub PickedValuesOfAGroupTestBecomeItsTestsResults()
        Dim browser As Browser = Browser.SignedIn()
        Dim values As String = browser.Method("DrawMachineGroupResult", New With {.BmcSlno = "S5", .PdCode = "CBC1"})
        Assert.Contains("Test: <b style='color: #0097FF;'>White Cell Count</b></td></tr><tr class='ItemTR' data-PdCode='CBC1' data-BmcSlno='S5' data-TestCode='WBC1'  data-NormType='N' data-Result='6.1'>", values)
        Dim picked As New Dictionary(Of String, String) From {{"BmcSlno", "S5"}, {"PdCode", "CBC1"}, {"TestCode", "WBC1"}, {"NormType", "N"}, {"Result", "6.1"}}
        Assert.Equal("T", browser.Method("UpdateMechineGroupResultChanges", New With {.DataArray = {picked}}))
        ' TSC_ENTERED turning Y shows that the save marks WBC1 as entered, not only that it stores
        ' 6.1.
        Assert.Equal("6.1 Y", LabData.Value("SELECT CONCAT(TSN_RESULT, ' ', TSC_ENTERED) FROM testresult WHERE BMC_SLNO = 'S5' AND TSC_PDCODESUB = 'WBC1'"))
    End Sub

    <Fact>
    Public Sub ATextValueIsStoredAsTextAndANumericOneMustBeANumber()
        Dim browser As Browser = Browser.SignedIn()
        Assert.Equal("T", browser.Method("UpdateMechineResultChanges", New With {.BmcSlno = "S5", .TestPdCode = "CUL1", .PdCode = "CUL1", .Result = "Growth of E. coli", .NormType = "C"}))
        ' The text lands in TSC_RESULT while TSN_RESULT stays empty, so COALESCE leaves just the
        ' bar after it.
        Assert.Equal("Growth of E. coli|", LabData.Value("SELECT CONCAT(TSC_RESULT, '|', COALESCE(TSN_RESULT, '')) FROM testresult WHERE BMC_SLNO = 'S5' AND TSC_PDCODESUB = 'CUL1'"))
        ' The same test with NormType N and a non-numeric value answers F.
        Assert.Equal("F", browser.Method("UpdateMechineResultChanges", New With {.BmcSlno = "S5", .TestPdCode = "CUL1", .PdCode = "CUL1", .Result = "Growth", .NormType = "N"}))
    End Sub
End Class
