''' <summary>
''' Sets result statuses through the UpdateTestResultSatus, UpdateAllTestResultSatus and
''' UpdateAllTestGroupResultSatus calls, then reads testresult directly to see which rows changed.
''' The last test ties these to SendSMSWhenLastLabResultVerified. That call answers F until GLU1 is
''' set Y through the group call with DblVeri Y, and then writes one SMSOUTBOX row. A successful
''' update answers T, and refusals answer F or a message.
''' </summary>
<Collection("Lab")>
Public Class VerificationTests

    ''' <summary>
    ''' Reads TSC_CHECKED for one test of one bill, joining the two strings straight into the query.
    ''' </summary>
    Private Shared Function Status(bmcSlno As String, test As String) As String
        Return LabData.Value("SELECT TSC_CHECKED FROM testresult WHERE BMC_SLNO = '" & bmcSlno & "' AND TSC_PDCODESUB = '" & test & "'")
    End Function

    ''' <summary>UpdateTestResultSatus as the grid's status box sends it.</summary>
    Private Shared Function Verify(browser As Browser, bmcSlno As String, pdCode As String, test As String, sample As String, checked As String,
                                   Optional grouptype As String = "", Optional reason As String = "", Optional bmDate As String = "01/12/2026 10:00:00 AM") As String
        ' Apart from the arguments, every field is fixed, among them bill number B, technician
        ' LT1, patient P1 and DblVeri N. bmDate defaults to the day/month/year form with a time.
        Return browser.Send("UpdateTestResultSatus", "grouptype=" & grouptype, "pdcodemain=", "PdCode=" & pdCode, "PdCodeSub=" & test, "BmcCnt=1", "BmcSlno=" & bmcSlno,
                            "_BmDate=" & bmDate, "BmNo=B", "Checked=" & checked, "Enterd=Y", "LtCode=LT1", "ProDescription=", "PtNo=P1", "smcslno=" & sample,
                            "ResultHide=N", "ResultType=R", "TestDate=01/12/2026 10:15:00 AM", "DblVeri=N", "CancelReason=" & reason)
    End Function

    <Fact>
    Public Sub SettingOneResultsStatusStoresItWithTheCheckerAndTechnician()
        Dim browser As Browser = Browser.SignedIn()
        Assert.Equal("T", Verify(browser, "S2", "CBC1", "HB01", "SM4", "Y"))
        Assert.Equal("Y", Status("S2", "HB01"))
        ' The signed-in user U1 is stored as checker and the passed LT1 as technician.
        Assert.Equal("U1 LT1", LabData.Value("SELECT CONCAT(TSC_CHECKEDBY, ' ', LT_CODE) FROM testresult WHERE BMC_SLNO = 'S2' AND TSC_PDCODESUB = 'HB01'"))
    End Sub

    <Fact>
    Public Sub CancellingAResultKeepsItsReason()
        Assert.Equal("T", Verify(Browser.SignedIn(), "S2", "CBC1", "WBC1", "SM4", "W", reason:="R1"))
        ' Status W keeps the reason code R1 beside it on the row.
        Assert.Equal("W R1", LabData.Value("SELECT CONCAT(TSC_CHECKED, ' ', TSC_CANCELREASON) FROM testresult WHERE BMC_SLNO = 'S2' AND TSC_PDCODESUB = 'WBC1'"))
    End Sub

    <Fact>
    Public Sub AGroupSetsEveryTestOfTheSampleAndXCancelsTheSample()
        Dim browser As Browser = Browser.SignedIn()
        ' As a group, WBC1 of S9 changes along with HB01 while GLU1 stays N.
        Assert.Equal("T", Verify(browser, "S9", "CBC1", "HB01", "SM16", "Y", "group"))
        Assert.Equal("Y", Status("S9", "HB01"))
        Assert.Equal("Y", Status("S9", "WBC1"))
        Assert.Equal("N", Status("S9", "GLU1"))
        Assert.Equal("T", Verify(browser, "S10", "CBC1", "HB01", "SM17", "X", "group", "R1"))
        ' X on S10 marks two rows with R1 as their reason.
        Assert.Equal("2", LabData.Value("SELECT COUNT(*) FROM testresult WHERE BMC_SLNO = 'S10' AND TSC_CHECKED = 'X' AND TSC_CANCELREASON = 'R1'"))
    End Sub

    <Fact>
    Public Sub ABillDateInAnotherFormatChangesNothing()
        ' A year-first bill date answers F and leaves GLU1 at N.
        Assert.Equal("F", Verify(Browser.SignedIn(), "S2", "GLU1", "GLU1", "SM5", "Y", bmDate:="2026-12-01 10:00"))
        Assert.Equal("N", Status("S2", "GLU1"))
    End Sub

    <Fact>
    Public Sub SettingEveryListedResultLeavesDoubleVerificationToItsFirstCheck()
        Dim browser As Browser = Browser.SignedIn()
        ' Both lists end with a comma, and the first call still answers T.
        Dim all = Function() browser.Send("UpdateAllTestResultSatus", "BmcSlno=S11", "type=Y", "DblVeri=N", "ProvResult=N", "PgCode=PG1,PG2,", "pdCode=HB01,WBC1,GLU1,")
        Assert.Equal("T", all())
        Assert.Equal("Y", Status("S11", "HB01"))
        Assert.Equal("Y", Status("S11", "WBC1"))
        ' GLU1 is listed yet stays N.
        Assert.Equal("N", Status("S11", "GLU1"))
        ' A second identical call finds nothing to change and answers with this message.
        Assert.Equal("No Result Found To Update !", all())
        ' An empty PgCode with a code with a quote mark placed beside HB01 gives the same message.
        Assert.Equal("No Result Found To Update !", browser.Send("UpdateAllTestResultSatus", "BmcSlno=S11", "type=Y", "DblVeri=N", "ProvResult=N", "PgCode=", "pdCode=HB01,X'1"))
    End Sub

    <Fact>
    Public Sub SettingAGroupSetsItsEnteredTestsOnly()
        ' Type P on CBC1 sets only HB01; WBC1 and GLU1 stay N.
        Dim answer As String = Browser.SignedIn().Send("UpdateAllTestGroupResultSatus", "BmcSlno=S12", "type=P", "DblVeri=N", "ProvResult=N", "PgCode=PG1,PG2,", "pdCode=CBC1")
        Assert.Equal("T", answer)
        Assert.Equal("P", Status("S12", "HB01"))
        Assert.Equal("N", Status("S12", "WBC1"))
        Assert.Equal("N", Status("S12", "GLU1"))
    End Sub

    <Fact>
    Public Sub TheResultReadySmsIsQueuedOnceTheLastResultIsVerified()
        Dim browser As Browser = Browser.SignedIn()
        Dim sms = Function() browser.Send("SendSMSWhenLastLabResultVerified", "BmcSlno=S3")
        Dim group = Function(type As String, dblVeri As String) browser.Send("UpdateAllTestGroupResultSatus", "BmcSlno=S3", "type=" & type, "DblVeri=" & dblVeri, "ProvResult=N", "PgCode=", "pdCode=GLU1")
        Assert.Equal("T", browser.Send("UpdateAllTestResultSatus", "BmcSlno=S3", "type=Y", "DblVeri=N", "ProvResult=N", "PgCode=", "pdCode=HB01,WBC1,GLU1"))
        ' The SMS call answers F after the first call, and again after GLU1 is set to F.
        Assert.Equal("F", sms())
        Assert.Equal("T", group("F", "N"))
        Assert.Equal("F", sms())
        Assert.Equal("T", group("Y", "Y"))
        ' Only the group call at Y with DblVeri Y lets the SMS call answer T. The queued row holds
        ' the mobile number and a message naming bill B3.
        Assert.Equal("T", sms())
        Assert.Equal("5550102 Dear John Minor, your lab results of bill B3 are ready.", LabData.Value("SELECT CONCAT(SMC_MOBILE, ' ', SMC_MESSAGE) FROM SMSOUTBOX WHERE BMC_SLNO = 'S3'"))
    End Sub
End Class
