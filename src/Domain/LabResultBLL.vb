Imports System.Globalization

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The lab results that the verification page reads and changes.</summary>
    Public Class LabResultBLL

        ''' <summary>A result with its bill (b), main procedure (m) and test (s); the page's own SQL names the table testresult.</summary>
        Private Const ResultFrom As String = " FROM testresult INNER JOIN BILLMAST b ON b.BMC_SLNO = testresult.BMC_SLNO INNER JOIN PROCEDURES m ON m.PD_CODE = testresult.PD_CODE INNER JOIN PROCEDURES s ON s.PD_CODE = testresult.TSC_PDCODESUB"

        ''' <summary>The results that a verification list shows: awaiting their second check, provisional, or not yet checked.</summary>
        Private Shared Function StatusFilter(ByVal dblVeri As Boolean, ByVal provisional As Boolean) As String
            If dblVeri Then Return " AND m.PDC_DOUBLEVERIFICATION = 'Y' AND testresult.TSC_CHECKED = 'F'"
            If provisional Then Return " AND testresult.TSC_CHECKED = 'P'"
            Return " AND testresult.TSC_CHECKED IN ('N', 'F', 'P')"
        End Function

        ''' <summary>The page's quoted list of codes, 'A','B', as one value for FIND_IN_SET: A,B.</summary>
        Private Shared Function CodeSet(ByVal quotedCodes As String) As String
            Return quotedCodes.Substring(1, quotedCodes.Length - 2).Replace("','", ",")
        End Function

        Public Function GetLabBackdaysParameter(ByVal hoCode As String) As Integer
            Dim value As Object = GetValue("SELECT LPN_BACKDAYS FROM LABPARAMETER WHERE HO_CODE = @ho ORDER BY LB_CODE LIMIT 1", "@ho", hoCode)
            If value Is Nothing OrElse IsDBNull(value) Then Return 0
            Return CInt(value)
        End Function

        Public Function GetLabOutLet(ByVal hoCode As String) As String
            Return Convert.ToString(GetValue("SELECT LB_CODE FROM LABPARAMETER WHERE HO_CODE = @ho ORDER BY LB_CODE LIMIT 1", "@ho", hoCode))
        End Function

        Public Function GetLabParameter(ByVal hoCode As String, ByVal lbCode As String) As LABParameterSettingDTO
            Dim setting As New LABParameterSettingDTO
            Dim table As DataTable = GetTable("SELECT LPC_DBLVERICAPTION, LPC_SENDSMSRESULTREADY, LPC_SHOWCANCELREASON, LPC_ENABLESRVCENOSEARCH FROM LABPARAMETER WHERE HO_CODE = @ho AND LB_CODE = @lb", "@ho", hoCode, "@lb", lbCode)
            If table.Rows.Count > 0 Then
                setting.DblVerfiTestCaption = table.Rows(0)("LPC_DBLVERICAPTION").ToString
                setting.SendSMSResultReady = table.Rows(0)("LPC_SENDSMSRESULTREADY").ToString
                setting.ShowCancelReason = table.Rows(0)("LPC_SHOWCANCELREASON").ToString
                setting.EnableSrvceNosearch = table.Rows(0)("LPC_ENABLESRVCENOSEARCH").ToString
            End If
            Return setting
        End Function

        Public Function GetMultiHospitals(ByVal filter As String) As DataTable
            Return GetTable("SELECT MH_CODE, MHC_DESC FROM MULTIHOSPITAL WHERE MHC_DESC LIKE CONCAT('%', @filter, '%') ORDER BY MHC_DESC", "@filter", filter)
        End Function

        Public Function GetLabCancelReasonMaster() As DataTable
            Return GetTable("SELECT RS_CODE, RSC_DESC FROM LABCANCELREASON ORDER BY RSC_DESC")
        End Function

        ''' <summary>The procedure groups of a module that the user works in.</summary>
        Public Function GetProcedureGroups(ByVal moduleCode As String, ByVal userCode As String) As DataTable
            Return GetTable("SELECT g.PG_CODE, g.PGC_DESC FROM PROCEDUREGROUP g INNER JOIN USERPROCEDUREGROUP u ON u.PG_CODE = g.PG_CODE WHERE g.PGC_MODULE = @module AND u.US_CODE = @user", "@module", moduleCode, "@user", userCode)
        End Function

        ''' <summary>
        ''' The results of the chosen procedure groups (comma-separated) that await verification, by bill
        ''' and patient number when given; sampleWhere and extraWhere are the page's own SQL on testresult.
        ''' </summary>
        Public Function GetResultVerification(ByVal pgCodes As String, ByVal lbCode As String, ByVal sampleWhere As String, ByVal extraWhere As String, ByVal billNo As String, ByVal ptNo As String, ByVal dblVeri As Boolean, ByVal provisional As Boolean) As DataTable
            Return GetTable("SELECT testresult.BMC_SLNO, testresult.BMC_CNT, testresult.PD_CODE, testresult.TSC_PDCODESUB, testresult.TSC_MAIN_PDCODESUB, testresult.SMC_SLNO, testresult.TGN_NO," &
                " b.BM_NO, b.BMD_DATE, b.PT_NO, p.PTC_PTNAME AS PTC_NAME, m.PDC_DESC AS MainProcedure, m.PDC_DESC, m.PDC_GROUP, m.PDC_REPTYPE, m.PG_CODE, m.PDC_DOUBLEVERIFICATION," &
                " s.PDC_DESC AS testDesc, COALESCE(sub.PDC_DESC, '') AS Subprocedure, s.PDC_NORMTYPE, s.PDC_FORMULA, s.PDC_VIEWINCHECKING, s.PDC_RESULTROUND, s.PDN_RESULTROUND, s.PDN_PANIC_FROM AS PANIC_FROM, s.PDN_PANIC_TO AS PANIC_TO," &
                " COALESCE(d.BDN_REFUNDAMT, 0) AS BDN_REFUNDAMT, testresult.TSC_RESULT, testresult.TSN_RESULT, testresult.TSC_RESULTSYMBOL, testresult.TSC_UNITS, testresult.TSC_NORMAL, testresult.TSN_FROM_NORM, testresult.TSN_TO_NORM," &
                " testresult.TSC_ENTERED, testresult.TSC_CHECKED, testresult.TSC_PANIC, testresult.TSC_ABNORMAL, testresult.TSC_TESTOUTSIDE, testresult.TSC_TESTOUTSIDEREMARKS AS TESTOUTSIDEREMARKS, testresult.TSC_MACHINERESULT," &
                " testresult.TSC_ADVICE, testresult.LT_CODE, l.LTC_DESC, testresult.TSC_RESULTHIDE, testresult.TSC_PRINTED, testresult.BMD_COLL" & ResultFrom &
                " LEFT JOIN PROCEDURES sub ON sub.PD_CODE = testresult.TSC_MAIN_PDCODESUB LEFT JOIN PATIENT p ON p.PT_NO = b.PT_NO LEFT JOIN LABTECHNICIAN l ON l.LT_CODE = testresult.LT_CODE" &
                " LEFT JOIN BILLDETL d ON d.BMC_SLNO = testresult.BMC_SLNO AND d.BMC_CNT = testresult.BMC_CNT" &
                " WHERE FIND_IN_SET(m.PG_CODE, @pg) > 0 AND testresult.LB_CODE = @lb AND (@bill = '' OR b.BM_NO = @bill) AND (@pt = '' OR b.PT_NO = @pt)" &
                StatusFilter(dblVeri, provisional) & sampleWhere & extraWhere & " ORDER BY testresult.BMC_SLNO, testresult.TGN_NO",
                "@pg", pgCodes, "@lb", lbCode, "@bill", billNo, "@pt", ptNo)
        End Function

        ''' <summary>The listed tests of a bill for the check-all list; pdCodes arrives from the page as A','B.</summary>
        Public Function GetResultVerificationCheck(ByVal pdCodes As String, ByVal lbCode As String, ByVal bmcSlno As String, ByVal dblVeri As Boolean, ByVal provisional As Boolean) As DataTable
            Return GetTable("SELECT testresult.PD_CODE, m.PDC_DESC, testresult.TSC_ENTERED, s.PDC_DESC AS testDesc, testresult.TSC_PDCODESUB" & ResultFrom &
                " WHERE testresult.BMC_SLNO = @bmc AND testresult.LB_CODE = @lb AND FIND_IN_SET(testresult.TSC_PDCODESUB, @pd) > 0" &
                StatusFilter(dblVeri, provisional) & " ORDER BY testresult.TGN_NO", "@bmc", bmcSlno, "@lb", lbCode, "@pd", pdCodes.Replace("','", ","))
        End Function

        Public Function GetProcedureremarks(ByVal bmcSlno As String, ByVal ptNo As String, ByVal pdCode As String) As DataTable
            Return GetTable("SELECT REMARKS FROM PROCEDUREREMARKS WHERE BMC_SLNO = @bmc AND PT_NO = @pt AND PD_CODE = @pd", "@bmc", bmcSlno, "@pt", ptNo, "@pd", pdCode)
        End Function

        Public Function GetPrintBlockDetails(ByVal bmcSlno As String, ByVal bmcCnt As String, ByVal pdCode As String, ByVal testPdCode As String) As DataTable
            Return GetTable("SELECT k.RBC_REASON, COALESCE(u.USC_NAME, k.US_CODE) AS BlkUsName FROM RESULTPRINTBLOCK k LEFT JOIN USERS u ON u.US_CODE = k.US_CODE" &
                " WHERE k.BMC_SLNO = @bmc AND k.BMC_CNT = @cnt AND k.PD_CODE = @pd AND k.TSC_PDCODESUB = @test ORDER BY k.RBD_DATE DESC",
                "@bmc", bmcSlno, "@cnt", bmcCnt, "@pd", pdCode, "@test", testPdCode)
        End Function

        ''' <summary>
        ''' Blocks (mode B) or unblocks the printing of one result, or with chkAll Y of every result of
        ''' the bill; a block keeps its reason and user.
        ''' </summary>
        Public Function SaveUpdateBlockPrint(ByVal pdCode As String, ByVal bmcSlno As String, ByVal bmcCnt As String, ByVal testPdCode As String, ByVal ptNo As String, ByVal chkAll As String, ByVal userCode As String, ByVal reason As String, ByVal mode As String, ByVal dblVeri As String, ByVal fromVerification As String) As Boolean
            Dim scope As String = " WHERE BMC_SLNO = @bmc"
            If chkAll <> "Y" Then scope &= " AND BMC_CNT = @cnt AND PD_CODE = @pd AND TSC_PDCODESUB = @test"
            Dim parameters() As Object = {"@bmc", bmcSlno, "@cnt", bmcCnt, "@pd", pdCode, "@test", testPdCode, "@reason", reason, "@user", userCode}
            Execute("DELETE FROM RESULTPRINTBLOCK" & scope, parameters)
            If mode = "B" Then
                Execute("INSERT INTO RESULTPRINTBLOCK (BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB, RBC_REASON, US_CODE, RBD_DATE) SELECT BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB, @reason, @user, NOW() FROM testresult" & scope, parameters)
                Return Execute("UPDATE testresult SET TSC_PRINTED = 'B'" & scope, parameters) > 0
            End If
            Return Execute("UPDATE testresult SET TSC_PRINTED = 'N'" & scope & " AND TSC_PRINTED = 'B'", parameters) > 0
        End Function

        Public Function GetMachineInterfaceData(ByVal bmcSlno As String, ByVal pdCode As String, ByVal testPdCode As String) As DataTable
            Return GetTable("SELECT INS_DATE AS ins_date, NORMTYPE AS normtype, RESULT AS result FROM MACHINERESULT WHERE BMC_SLNO = @bmc AND PD_CODE = @pd AND MAPCODE = @test ORDER BY INS_DATE",
                "@bmc", bmcSlno, "@pd", pdCode, "@test", testPdCode)
        End Function

        Public Function GetMachineInterfaceDataForGroupTest(ByVal bmcSlno As String, ByVal pdCode As String) As DataTable
            Return GetTable("SELECT r.MAPCODE AS mapcode, p.PDC_DESC AS pdc_desc, r.INS_DATE AS ins_date, r.NORMTYPE AS normtype, r.RESULT AS result FROM MACHINERESULT r INNER JOIN PROCEDURES p ON p.PD_CODE = r.MAPCODE" &
                " WHERE r.BMC_SLNO = @bmc AND r.PD_CODE = @pd ORDER BY r.MAPCODE, r.INS_DATE", "@bmc", bmcSlno, "@pd", pdCode)
        End Function

        ''' <summary>The picked machine value becomes the test's result: numeric (NormType N) or text.</summary>
        Public Function UpdateMechineResultChanges(ByVal bmcSlno As String, ByVal pdCode As String, ByVal testPdCode As String, ByVal result As String, ByVal normType As String) As String
            Dim numeric As Object = Nothing
            If normType = "N" Then
                Dim value As Double
                If Not Double.TryParse(result, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return "F"
                numeric = value
            End If
            Dim changed As Integer = Execute("UPDATE testresult SET TSC_RESULT = @result, TSN_RESULT = @numeric, TSC_NORMTYPE = @normtype, TSC_ENTERED = 'Y' WHERE BMC_SLNO = @bmc AND PD_CODE = @pd AND TSC_PDCODESUB = @test",
                "@result", result, "@numeric", numeric, "@normtype", normType, "@bmc", bmcSlno, "@pd", pdCode, "@test", testPdCode)
            Return If(changed > 0, "T", "F")
        End Function

        ''' <summary>Each dictionary holds one picked row of DrawMachineGroupResult: BmcSlno, PdCode, TestCode, NormType, Result.</summary>
        Public Function UpdateMechineGroupResultChanges(ByVal rows As List(Of Dictionary(Of String, String))) As String
            If rows Is Nothing OrElse rows.Count = 0 Then Return "F"
            For Each row As Dictionary(Of String, String) In rows
                If UpdateMechineResultChanges(row("BmcSlno"), row("PdCode"), row("TestCode"), row("Result"), row("NormType")) <> "T" Then Return "F"
            Next
            Return "T"
        End Function

        ''' <summary>Doctors of the hospital; where is the page's own SQL on DOCTOR.</summary>
        Public Function GetDoctorMulti(ByVal where As String, ByVal hoCode As String) As DataTable
            Return GetTable("SELECT DOCTOR.DOC_NAME, DOCTOR.DO_CODE FROM DOCTOR WHERE DOCTOR.HO_CODE = @ho" & If(where.Trim.Length > 0, " AND " & where, "") & " ORDER BY DOCTOR.DOC_NAME", "@ho", hoCode)
        End Function

        ''' <summary>Lab tests; where is the page's own SQL on VW_PRODESCRIPTION, which holds no hospital.</summary>
        Public Function GetLabTest(ByVal where As String, ByVal hoCode As String) As DataTable
            Return GetTable("SELECT VW_PRODESCRIPTION.PDC_DESC, VW_PRODESCRIPTION.PD_CODE FROM VW_PRODESCRIPTION" & If(where.Trim.Length > 0, " WHERE " & where, "") & " ORDER BY VW_PRODESCRIPTION.PDC_DESC")
        End Function

        ''' <summary>Customers of the hospital; where is the page's own SQL on CUSTOMER.</summary>
        Public Function GetCustomerMulti(ByVal where As String, ByVal hoCode As String) As DataTable
            Return GetTable("SELECT CUSTOMER.CUC_NAME, CUSTOMER.CU_CODE FROM CUSTOMER WHERE CUSTOMER.HO_CODE = @ho" & If(where.Trim.Length > 0, " AND " & where, "") & " ORDER BY CUSTOMER.CUC_NAME", "@ho", hoCode)
        End Function

        ''' <summary>Lab technicians whose name holds the filter, or the one with ltCode when given.</summary>
        Public Function GetLabTechnician(ByVal filter As String, ByVal ltCode As String) As DataTable
            Return GetTable("SELECT LTC_DESC, LT_CODE FROM LABTECHNICIAN WHERE UPPER(LTC_DESC) LIKE CONCAT('%', UPPER(@filter), '%') AND (@code = '' OR LT_CODE = @code) ORDER BY LTC_DESC", "@filter", filter, "@code", ltCode)
        End Function

        ''' <summary>
        ''' Gives every awaiting result in scope the status type; Y needs the first check (F) where the
        ''' procedure asks for double verification, F is only for such procedures. "" when done, else why not.
        ''' </summary>
        Private Function UpdateStatus(ByVal bmcSlno As String, ByVal type As String, ByVal dblVeri As String, ByVal provResult As String, ByVal pgCode As String, ByVal scope As String, ByVal pdCode As String) As String
            Dim rule As String = ""
            If type = "Y" Then rule = " AND ((m.PDC_DOUBLEVERIFICATION = 'Y' AND testresult.TSC_CHECKED = 'F') OR (m.PDC_DOUBLEVERIFICATION <> 'Y' AND testresult.TSC_CHECKED IN ('N', 'P')))"
            If type = "F" Then rule = " AND m.PDC_DOUBLEVERIFICATION = 'Y' AND testresult.TSC_CHECKED = 'N'"
            Dim changed As Integer = Execute("UPDATE testresult INNER JOIN PROCEDURES m ON m.PD_CODE = testresult.PD_CODE SET testresult.TSC_CHECKED = @type, testresult.TSD_CHECKED = NOW()" &
                " WHERE testresult.BMC_SLNO = @bmc AND testresult.TSC_ENTERED <> 'N' AND (@pg = '' OR FIND_IN_SET(m.PG_CODE, @pg) > 0)" & scope &
                StatusFilter(dblVeri = "Y", provResult = "Y") & rule, "@type", type, "@bmc", bmcSlno, "@pg", pgCode, "@pd", pdCode)
            Return If(changed > 0, "", "No Result Found To Update !")
        End Function

        ''' <summary>Every listed test of the bill; quotedPdCodes arrives from the page as 'A','B'.</summary>
        Public Function UpdateALLResultChecking(ByVal bmcSlno As String, ByVal type As String, ByVal dblVeri As String, ByVal provResult As String, ByVal pgCode As String, ByVal quotedPdCodes As String) As String
            Return UpdateStatus(bmcSlno, type, dblVeri, provResult, pgCode, " AND FIND_IN_SET(testresult.TSC_PDCODESUB, @pd) > 0", CodeSet(quotedPdCodes))
        End Function

        ''' <summary>Every test of the bill under the group procedure pdCode.</summary>
        Public Function UpdateAllTestGroupResultSatus(ByVal bmcSlno As String, ByVal type As String, ByVal dblVeri As String, ByVal provResult As String, ByVal pgCode As String, ByVal pdCode As String) As String
            Return UpdateStatus(bmcSlno, type, dblVeri, provResult, pgCode, " AND testresult.PD_CODE = @pd", pdCode)
        End Function

        ''' <summary>The tests of a sample of the patient's bill.</summary>
        Public Function Selecttestresult(ByVal smcSlno As String, ByVal bmcSlno As String, ByVal ptNo As String) As DataTable
            Return GetTable("SELECT testresult.PD_CODE, testresult.TSC_PDCODESUB, testresult.BMC_CNT FROM testresult INNER JOIN BILLMAST b ON b.BMC_SLNO = testresult.BMC_SLNO" &
                " WHERE testresult.SMC_SLNO = @smc AND testresult.BMC_SLNO = @bmc AND b.PT_NO = @pt ORDER BY testresult.TGN_NO", "@smc", smcSlno, "@bmc", bmcSlno, "@pt", ptNo)
        End Function

        ''' <summary>Sets the status of one result, or of every item of itemlist, with its technician, hide flag, cancel reason and checker.</summary>
        Public Function UpdateResultChecking(ByVal dto As LabResultVerifyDTO) As Boolean
            Const sql As String = "UPDATE testresult SET TSC_CHECKED = @checked, LT_CODE = NULLIF(@lt, ''), TSC_RESULTHIDE = @hide, TSC_CANCELREASON = @reason, TSC_CHECKEDBY = @user, TSD_CHECKED = NOW()" &
                " WHERE BMC_SLNO = @bmc AND BMC_CNT = @cnt AND PD_CODE = @pd AND TSC_PDCODESUB = @sub"
            Dim items As New List(Of LabResultVerifyDTOList)
            If dto.itemlist IsNot Nothing Then items.AddRange(dto.itemlist)
            If items.Count = 0 Then items.Add(New LabResultVerifyDTOList With {.PdCode = dto.PdCode, .PdCodeSub = dto.PdCodeSub, .bmc_cnt = dto.BmcCnt})
            Dim changed As Integer = 0
            For Each item As LabResultVerifyDTOList In items
                changed += Execute(sql, "@checked", dto.Checked, "@lt", dto.LtCode, "@hide", dto.ResultHide, "@reason", dto.CancelReason, "@user", dto.UserCode,
                                   "@bmc", dto.BmcSlno, "@cnt", item.bmc_cnt, "@pd", item.PdCode, "@sub", item.PdCodeSub)
            Next
            Return changed > 0
        End Function

        ''' <summary>The sample is cancelled: every test of it gets X with the reason.</summary>
        Public Function CancelResultChecking(ByVal dto As LabResultVerifyDTO) As Boolean
            Return Execute("UPDATE testresult SET TSC_CHECKED = 'X', TSC_CANCELREASON = @reason, TSC_CHECKEDBY = @user, TSD_CHECKED = NOW() WHERE BMC_SLNO = @bmc AND SMC_SLNO = @smc",
                "@reason", dto.CancelReason, "@user", dto.UserCode, "@bmc", dto.BmcSlno, "@smc", dto.SmcSlno) > 0
        End Function

        ''' <summary>
        ''' Once every result of the bill is verified (cancelled ones aside), queues the result-ready
        ''' message for the patient in SMSOUTBOX, from which the SMS gateway sends it; False before.
        ''' </summary>
        Public Function SendSMSWhenLastLabResultVerified(ByVal bmcSlno As String) As Boolean
            Dim bill As DataTable = GetTable("SELECT b.BM_NO, p.PTC_PTNAME, p.PTC_MOBILE, SUM(t.TSC_CHECKED NOT IN ('Y', 'W', 'X')) AS PENDING, SUM(t.TSC_CHECKED = 'Y') AS VERIFIED" &
                " FROM BILLMAST b INNER JOIN PATIENT p ON p.PT_NO = b.PT_NO INNER JOIN testresult t ON t.BMC_SLNO = b.BMC_SLNO WHERE b.BMC_SLNO = @bmc GROUP BY b.BM_NO, p.PTC_PTNAME, p.PTC_MOBILE", "@bmc", bmcSlno)
            If bill.Rows.Count = 0 OrElse CInt(bill.Rows(0)("PENDING")) > 0 OrElse CInt(bill.Rows(0)("VERIFIED")) = 0 Then Return False
            Dim message As String = "Dear " & bill.Rows(0)("PTC_PTNAME").ToString & ", your lab results of bill " & bill.Rows(0)("BM_NO").ToString & " are ready."
            Execute("INSERT INTO SMSOUTBOX (BMC_SLNO, SMC_MOBILE, SMC_MESSAGE, SMD_DATE) SELECT @bmc, @mobile, @message, NOW() FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM SMSOUTBOX WHERE BMC_SLNO = @bmc)",
                "@bmc", bmcSlno, "@mobile", bill.Rows(0)("PTC_MOBILE"), "@message", message)
            Return True
        End Function

        Public Function getProcedureFormula(ByVal pdCode As String) As DataTable
            Return GetTable("SELECT PDC_FORMULA, PDC_DESC FROM PROCEDURES WHERE PD_CODE = @pd", "@pd", pdCode)
        End Function

        ''' <summary>A test's result in the bill for a formula; no result reads as 0.</summary>
        Public Function GetResultForFormulaCalculation(ByVal pdCode As String, ByVal bmcSlno As String) As DataTable
            Return GetTable("SELECT testresult.TSC_NORMTYPE, s.PDC_DESC, COALESCE(testresult.TSN_RESULT, 0) AS TSN_RESULT FROM testresult INNER JOIN PROCEDURES s ON s.PD_CODE = testresult.TSC_PDCODESUB" &
                " WHERE testresult.TSC_PDCODESUB = @pd AND testresult.BMC_SLNO = @bmc", "@pd", pdCode, "@bmc", bmcSlno)
        End Function

        ''' <summary>
        ''' Evaluates the arithmetic left of a formula, rounds it as the procedure says and stores it as
        ''' that test's result in the bill; "E" when it cannot be evaluated.
        ''' </summary>
        Public Function GetResultFromFormula(ByVal formula As String, ByVal pdCode As String, ByVal bmcSlno As String, ByVal bmcCnt As String) As String
            Dim value As Double
            Try
                value = Convert.ToDouble(New DataTable().Compute(formula, ""), CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return "E"
            End Try
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return "E"
            Dim procedure As DataTable = GetTable("SELECT PDC_RESULTROUND, PDN_RESULTROUND FROM PROCEDURES WHERE PD_CODE = @pd", "@pd", pdCode)
            If procedure.Rows.Count > 0 AndAlso procedure.Rows(0)("PDC_RESULTROUND").ToString = "Y" Then value = Math.Round(CDec(value), CInt(procedure.Rows(0)("PDN_RESULTROUND")), MidpointRounding.AwayFromZero)
            Dim text As String = value.ToString(CultureInfo.InvariantCulture)
            Execute("UPDATE testresult SET TSN_RESULT = @value, TSC_RESULT = @text, TSC_ENTERED = 'Y' WHERE BMC_SLNO = @bmc AND BMC_CNT = @cnt AND TSC_PDCODESUB = @pd",
                "@value", value, "@text", text, "@bmc", bmcSlno, "@cnt", bmcCnt, "@pd", pdCode)
            Return text
        End Function

        Private Const SelectedResult As String = "SELECT testresult.TSC_PRINTED, testresult.TSC_RESULTHIDE AS TSC_RESULTHIDEPARAM, testresult.BMC_SLNO, testresult.BMC_CNT, b.BM_NO, testresult.PD_CODE, testresult.TSC_PDCODESUB, m.PDC_TESTREPTYPE, m.PG_CODE" & ResultFrom &
            " WHERE testresult.BMC_SLNO = @bmc AND testresult.TSC_CHECKED = 'Y'"

        ''' <summary>The bill's verified results among the listed tests; quotedPdCodes arrives from the page as 'A','B'.</summary>
        Public Function GetSelectedResultFromVerification(ByVal bmcSlno As String, ByVal quotedPdCodes As String) As DataTable
            Return GetTable(SelectedResult & " AND FIND_IN_SET(testresult.TSC_PDCODESUB, @pd) > 0 ORDER BY testresult.TGN_NO", "@bmc", bmcSlno, "@pd", CodeSet(quotedPdCodes))
        End Function

        ''' <summary>The bill's verified results.</summary>
        Public Function GetSelectedResultForMail(ByVal bmcSlno As String) As DataTable
            Return GetTable(SelectedResult & " ORDER BY testresult.TGN_NO", "@bmc", bmcSlno)
        End Function
    End Class
End Namespace
