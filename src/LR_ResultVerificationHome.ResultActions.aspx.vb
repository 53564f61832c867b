Imports System.Web
Imports System.Web.Script.Serialization
Imports Cylaza.Mediware.CAS.Domain
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Core
Imports System.Reflection

Partial Public Class LR_ResultVerificationHome
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page method that marks every selected test of one bill sample at once. paramData must hold
    ''' pdCode, BmcSlno, type, DblVeri, ProvResult and PgCode, because Dictionary.Item throws on a
    ''' missing key and the catch then answers "F". The answer is "F" when the business layer
    ''' returns Nothing, "T" when it returns blank text, and otherwise that text itself, so the
    ''' caller must treat any other string as a message.
    ''' </summary>
    <Services.WebMethod()>
    Public Shared Function UpdateAllTestResultSatus(ByVal paramData As Dictionary(Of String, String)) As String
        Dim ObjLabResultBLL As LabResultBLL = New LabResultBLL
        Dim strStatus As String
        Dim fn As GenFunction = New GenFunction
        Dim StrPdCode As String
        strStatus = ""

        Try
            fn.CheckSession()

            ' Trailing commas are dropped before quoting. For example, " A1,B2, " becomes "A1,B2"
            ' and then "'A1','B2'" in the call below. PgCode only loses its trailing commas and is
            ' not quoted.
            StrPdCode = paramData.Item("pdCode").Trim().TrimEnd(",")
            strStatus = ObjLabResultBLL.UpdateALLResultChecking(paramData.Item("BmcSlno"), paramData.Item("type"), paramData.Item("DblVeri"), paramData.Item("ProvResult"), paramData.Item("PgCode").Trim().TrimEnd(","), "'" & StrPdCode.Trim().Replace(",", "','") & "'")
            If IsNothing(strStatus) = True Then
                Return "F"
            Else
                If strStatus.Trim.Length = 0 Then
                    Return "T"
                Else
                    Return strStatus
                End If
            End If

        Catch ex As Exception
            ' The method name, message and source go to AddToLogFile, and the caller only ever
            ' sees "F".
            fn.AddToLogFile("Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception Name: " + ex.Message + "Exception Source : " + ex.Source, "", "")
            Return "F"
        End Try
    End Function

    ''' <summary>
    ''' Page method that sets the check status of one test, or of every test in a group when
    ''' grouptype is "group". It fills a LabResultVerifyDTO from paramData and the session and hands
    ''' it to the business layer. "T" means that call returned True; "F" covers a False answer, a
    ''' bad date or any exception.
    ''' </summary>
    <Services.WebMethod()>
    Public Shared Function UpdateTestResultSatus(ByVal paramData As Dictionary(Of String, String)) As String
        Dim fn As GenFunction = New GenFunction
        Dim obj As LabResultVerifyDTO = New LabResultVerifyDTO
        Dim blnstatus As Object
        Dim ObjLabResultBLL As LabResultBLL = New LabResultBLL
        Dim objlist As List(Of LabResultVerifyDTOList)
        Dim objreslut As LabResultVerifyDTOList

        Dim pdCodeList As New List(Of String)
        objlist = New List(Of LabResultVerifyDTOList)
        Try
            fn.CheckSession()
            With obj
                ' grouptype must be present as a key even for single tests, since Item throws on a
                ' missing key. In the group path the codes come from the stored results found by
                ' sample, bill serial and patient, not from the browser.
                If Not IsNothing(paramData.Item("grouptype")) And paramData.Item("grouptype") = "group" Then
                    Dim listofpdcode As String = ""
                    Dim listofsubpdcode As String = ""
                    Dim selectmcode As String = ""
                    Dim dtpdcode As DataTable
                    dtpdcode = ObjLabResultBLL.Selecttestresult(paramData.Item("smcslno").Trim(), paramData.Item("BmcSlno").Trim, paramData.Item("PtNo").Trim)
                    ' When no rows match, pdcodes, PdCodeSubs and itemlist stay unset, while the
                    ' rest of the DTO is still filled and sent.
                    If dtpdcode.Rows.Count > 0 Then
                        For Each row As DataRow In dtpdcode.Rows

                            pdCodeList.Add(row("pd_code"))

                            listofsubpdcode = listofsubpdcode & row("TSC_PDCODESUB") & ","
                        Next
                        ' Procedure codes are de-duplicated but sub-codes are not. For example,
                        ' rows with pd_code P1, P1, P2 and sub-codes S1, S2, S3 give pdcodes
                        ' P1','P2 and PdCodeSubs S1','S2','S3. The outer quotes are not added
                        ' here.
                        Dim distinctPdCodes As List(Of String) = pdCodeList.Distinct().ToList()
                        Dim countvalue As Integer = distinctPdCodes.Count
                        For Each pdcode As String In distinctPdCodes
                            listofpdcode = listofpdcode & "" & pdcode & ","
                        Next

                        ' One item is added per result row, duplicates included, and each carries
                        ' the browser's pdcodemain alongside the row's codes and BMC_CNT.
                        For row As Integer = 0 To dtpdcode.Rows.Count - 1
                            objreslut = New LabResultVerifyDTOList
                            objreslut.PdCode = dtpdcode.Rows(row).Item("pd_code")
                            objreslut.pdcodemain = paramData.Item("pdcodemain")
                            objreslut.PdCodeSub = dtpdcode.Rows(row).Item("TSC_PDCODESUB")
                            objreslut.bmc_cnt = dtpdcode.Rows(row).Item("BMC_CNT")
                            objlist.Add(objreslut)
                        Next
                        obj.itemlist = objlist
                        listofpdcode = listofpdcode.TrimEnd(",")

                        ' A single distinct code is left bare, so P1 stays P1.
                        If countvalue > 1 Then
                            listofpdcode = listofpdcode.Replace(",", "','")
                        End If

                        .pdcodes = listofpdcode

                        listofsubpdcode = listofsubpdcode.TrimEnd(",")
                        listofsubpdcode = listofsubpdcode.Replace(",", "','")

                        .PdCodeSubs = listofsubpdcode

                    End If
                Else
                    .PdCode = paramData.Item("PdCode")
                    .PdCodeSub = paramData.Item("PdCodeSub")
                End If
                .BmcCnt = paramData.Item("BmcCnt")
                .BmcSlno = paramData.Item("BmcSlno")
                Dim _BmDate As DateTime
                ' Both dates must match dd/MM/yyyy hh:mm:ss tt exactly, a 12-hour clock with an
                ' AM/PM designator. A failed parse throws, and the catch turns that into "F".
                If fn.ConvertToDate(paramData.Item("_BmDate"), _BmDate, "dd/MM/yyyy hh:mm:ss tt") = False Then
                    Throw New Exception("Invalid Bill  Date Format ")
                End If
                .BmDate = _BmDate

                .BmNo = paramData.Item("BmNo")
                .Checked = paramData.Item("Checked")
                .Enterd = paramData.Item("Enterd")
                .LtCode = paramData.Item("LtCode")
                ' Hospital and user come from the session, not from paramData, so the record
                ' carries the signed-in user.
                .MultiHospitalCode = HttpContext.Current.Session("HoCode")
                .ProDescription = paramData.Item("ProDescription")
                .PtNo = paramData.Item("PtNo")
                .SmcSlno = paramData.Item("smcslno")
                .ResultHide = paramData.Item("ResultHide")
                .ResultType = paramData.Item("ResultType")
                Dim TestDate1 As DateTime
                If fn.ConvertToDate(paramData.Item("TestDate"), TestDate1, "dd/MM/yyyy hh:mm:ss tt") = False Then
                    Throw New Exception("Invalid Test Date Format")
                End If
                .TSD_DATE = TestDate1
                .UserCode = HttpContext.Current.Session("UserCode")
                .DblVeri = paramData.Item("DblVeri")
                ' A cancel reason is kept only for status W or X. Any other status sends an empty
                ' reason even if one was typed.
                If paramData.Item("Checked") = "W" Or paramData.Item("Checked") = "X" Then
                    .CancelReason = paramData.Item("CancelReason")
                Else
                    .CancelReason = ""
                End If
            End With
            ' Only a group cancel (X with grouptype group) takes the cancel path. A single-test X
            ' goes through UpdateResultChecking, carrying its reason.
            If paramData.Item("Checked") = "X" And paramData.Item("grouptype") = "group" Then
                blnstatus = ObjLabResultBLL.CancelResultChecking(obj)
            Else
                blnstatus = ObjLabResultBLL.UpdateResultChecking(obj)
            End If

            ' blnstatus is an Object, so this comparison is late-bound, and anything not equal to
            ' True yields "F".
            If blnstatus = True Then
                Return "T"
            Else
                Return "F"
            End If
        Catch ex As Exception
            fn.AddToLogFile("Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception Name: " + ex.Message + " Exception Source : " + ex.Source, "", "")
            Return "F"
        End Try
    End Function

    ''' <summary>
    ''' Page method that works out a calculated test from the bill's other results. The formula
    ''' stored for TestPdCode names its inputs as # plus a four-character code plus #, and each one
    ''' is replaced by that test's numeric result before the business layer evaluates the text. A
    ''' reply starting "C " is a message saying why the value can't be calculated; "E" means there
    ''' is no formula or something failed; anything else is the calculated value.
    ''' </summary>
    <Services.WebMethod()>
    Public Shared Function FormulaCalculation(ByVal paramData As Dictionary(Of String, String)) As String
        Dim ObjLabResultBLL As LabResultBLL = New LabResultBLL
        Dim fn As GenFunction = New GenFunction
        Try
            fn.CheckSession()
            Dim bmcCnt As String = ""
            Dim bmcSlno As String = ""
            Dim pdCode As String = ""
            bmcCnt = paramData.Item("BmcCnt")
            bmcSlno = paramData.Item("BmcSlno")
            pdCode = paramData.Item("TestPdCode")

            Dim proFormula As String = ""
            Dim dtProcFormula As DataTable = ObjLabResultBLL.getProcedureFormula(pdCode)
            ' The code reads the first row returned for the test's code. A DBNull formula leaves
            ' proFormula empty, and the method then answers "E".
            If Not IsDBNull(dtProcFormula.Rows(0).Item("PDC_FORMULA")) Then
                proFormula = dtProcFormula.Rows(0).Item("PDC_FORMULA")
            End If

            If (proFormula.Trim.Length > 0) Then
                Dim pos As Integer = 0
                Dim rProcCode As String = ""
                ' The loop walks the formula one character at a time. At a #, IndexOf finds the
                ' first # still in the text; since each resolved token is replaced by its value,
                ' that is the next unresolved token, and pos then jumps by 6, the length of a
                ' token.
                While pos <= proFormula.Trim.Length - 1
                    Dim searchChar As Char = proFormula(pos)
                    Select Case searchChar
                        Case "#"c
                            Dim pos2 As Integer = proFormula.IndexOf("#")
                            ' The four characters after the # are the code. If trimming leaves
                            ' fewer than four, the formula is rejected as not a valid procedure. A
                            ' # too near the end makes Substring throw, which answers "E".
                            Dim pdCodeForFormula As String = proFormula.Substring(pos2 + 1, 4)
                            If pdCodeForFormula.Trim.Length = 4 Then
                                Dim dtProcResult As DataTable = New DataTable
                                dtProcResult = ObjLabResultBLL.GetResultForFormulaCalculation(pdCodeForFormula.Trim, bmcSlno.Trim)
                                If dtProcResult.Rows.Count > 0 Then
                                    ' A character-type (C) input, or a stored result of 0, stops
                                    ' the calculation with a message naming that test, so a result
                                    ' of 0 is treated as not found.
                                    If dtProcResult.Rows(0).Item("TSC_NORMTYPE") = "C" Then
                                        Return "C " & dtProcResult.Rows(0).Item("pdc_desc") & " Is Not Numeric Type !"
                                    Else
                                        If dtProcResult.Rows(0).Item("TSN_RESULT") = 0 Then
                                            Return "C " & dtProcResult.Rows(0).Item("pdc_desc") & " Result Not Found !"
                                        Else
                                            rProcCode = dtProcResult.Rows(0).Item("TSN_RESULT")
                                        End If

                                        ' For example, with formula "#AAAA#*2" and a result of 3
                                        ' for AAAA, the text becomes "3*2".
                                        proFormula = proFormula.Replace("#" + pdCodeForFormula + "#", rProcCode)
                                    End If
                                Else
                                    ' The input test has no result in this bill, so its
                                    ' description is looked up only to name it in the message.
                                    Dim dtProcData As DataTable = New DataTable
                                    dtProcData = ObjLabResultBLL.getProcedureFormula(pdCodeForFormula.Trim)
                                    Return "C " & dtProcData.Rows(0).Item("PDC_DESC") & " Procedure Not Found in the Bill !"
                                End If
                            Else
                                Return "C Not A Valid Procedure !"
                            End If
                            pos = pos + 6
                        Case Else
                            pos = pos + 1
                    End Select
                End While

                ' Every ! is removed before evaluation, so none reaches GetResultFromFormula.
                proFormula = proFormula.Replace("!", "")

                ' Evaluation happens in the business layer with the bill serial and count, and the
                ' value comes back as text; an "E" from it is passed on unchanged.
                Dim formulaResult As String = ObjLabResultBLL.GetResultFromFormula(proFormula.Trim, pdCode, bmcSlno, bmcCnt)
                If formulaResult.Trim = "E" Then
                    Return "E"
                Else
                    Return formulaResult
                End If

            End If
            ' This line is reached only when the formula is blank after trimming.
            Return "E"
        Catch ex As Exception
            fn.AddToLogFile("Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception Name: " + ex.Message + " Exception Source : " + ex.Source, "", "")
            Return "E"
        End Try
    End Function

    ''' <summary>
    ''' Page method that passes BmcSlno to the business layer's SendSMSWhenLastLabResultVerified and
    ''' maps its answer. Nothing gives "E", True gives "T" and any other value gives "F"; an
    ''' exception is logged and also answers "E".
    ''' </summary>
    <Services.WebMethod()>
    Public Shared Function SendSMSWhenLastLabResultVerified(ByVal paramData As Dictionary(Of String, String)) As String
        Dim ObjLabResultBLL As LabResultBLL = New LabResultBLL
        Dim fn As GenFunction = New GenFunction

        Try
            fn.CheckSession()

            Dim outPutFlag As Object = ObjLabResultBLL.SendSMSWhenLastLabResultVerified(paramData.Item("BmcSlno"))
            If IsNothing(outPutFlag) = True Then
                Return "E"
            Else
                If outPutFlag = True Then
                    Return "T"
                Else
                    Return "F"
                End If
            End If
        Catch ex As Exception
            fn.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception Name: " + ex.Message & " Exception Source : " + ex.Source, "", "")
            Return "E"
        End Try
    End Function

    ''' <summary>
    ''' Group counterpart of UpdateAllTestResultSatus with the same answer mapping: Nothing gives
    ''' "F", blank gives "T", and other text is returned as is. Here pdCode is only trimmed and
    ''' passed on without quoting. outPutFlag is untyped, so Trim and Length are late-bound calls.
    ''' </summary>
    <Services.WebMethod()>
    Public Shared Function UpdateAllTestGroupResultSatus(ByVal paramData As Dictionary(Of String, String)) As String
        Dim ObjLabResultBLL As LabResultBLL = New LabResultBLL
        Dim fn As GenFunction = New GenFunction
        Dim outPutFlag
        Try
            fn.CheckSession()

            outPutFlag = ObjLabResultBLL.UpdateAllTestGroupResultSatus(paramData.Item("BmcSlno"), paramData.Item("type"), paramData.Item("DblVeri"), paramData.Item("ProvResult"), paramData.Item("PgCode").Trim().TrimEnd(","), paramData.Item("pdCode").Trim())
            If IsNothing(outPutFlag) = True Then
                Return "F"
            Else
                If outPutFlag.Trim().Length = 0 Then
                    Return "T"
                Else
                    Return outPutFlag
                End If
            End If
        Catch ex As Exception
            fn.AddToLogFile("Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception Name: " + ex.Message + "Exception Source : " + ex.Source, "", "")
            Return "F"
        End Try
    End Function

    ''' <summary>
    ''' The value of hdnNSCode goes into Session("PgCode") before the procedures are filled with
    ''' "R". The three scripts are registered in this order, LoadDocHome first, then setcmbsel, then
    ''' the margin change.
    ''' </summary>
    Protected Sub BtntempLoadHome_ServerClick(sender As Object, e As EventArgs) Handles BtntempLoadHome.ServerClick
        Session("PgCode") = hdnNSCode.Value.Trim
        _genFn.RunScript(Me, "LoadDocHome();", True)
        FillProcedures("R"c)
        _genFn.RunScript(Me, "setcmbsel();", True)
        _genFn.RunScript(Me, "$('#DivContent').css('margin-top', '3%');", True)
    End Sub

    ''' <summary>
    ''' Page method that builds the print list for the chosen results of one bill and leaves it in
    ''' Session("PrintData"). It answers "T" when there are rows and "N" when there are none; an
    ''' empty table is still stored. Any exception answers "F" and is not logged.
    ''' </summary>
    <Services.WebMethod()>
    Public Shared Function ResultPrint(ByVal paramData As Dictionary(Of String, String)) As String
        Try
            Dim AccessDt As DataTable
            AccessDt = New MenuBLL().GetUserMenuData(HttpContext.Current.Session("HoCode"), HttpContext.Current.Session("UserCode"), HttpContext.Current.Session("UserName"), "LR", "S", "")
            Dim accessHidRes As Integer = 0

            ' The user may see hidden results only when their menu rights for module LR include
            ' the ALLOW_TO_VIEW_HIDDEN_RESU entry; the count is used only as yes or no.
            accessHidRes = AccessDt.Select("CMENU_UNIQUEID='ALLOW_TO_VIEW_HIDDEN_RESU'").Count()

            Dim samplingdt As DataTable = New DataTable()
            Dim objLabResultBLL As LabResultBLL = New LabResultBLL
            samplingdt.Columns.Add("BmcSlno")
            samplingdt.Columns.Add("BmcCnt")
            samplingdt.Columns.Add("BmNo")
            samplingdt.Columns.Add("PdCode")
            samplingdt.Columns.Add("PdSubCode")
            samplingdt.Columns.Add("REPTYPE")
            samplingdt.Columns.Add("PGCODE")

            Dim testdata As DataTable
            Dim newrow As DataRow
            ' pdCode is turned into a quoted list as in UpdateAllTestResultSatus, but trailing
            ' commas are not removed first.
            testdata = objLabResultBLL.GetSelectedResultFromVerification(paramData.Item("BmcSlno"), "'" & paramData.Item("pdCode").Trim().Replace(",", "','") & "'")
            For Each row1 As DataRow In testdata.Rows

                newrow = samplingdt.NewRow

                ' Rows whose tsc_printed is B are left out. Rows with result-hide Y are kept only
                ' for users with the hidden-result right, and all others are copied. NewRow does
                ' not attach the row, so a skipped row leaves nothing in the table.
                If Not row1("tsc_printed") = "B" Then
                    If row1("tsc_resulthideParam") = "Y" Then
                        If accessHidRes > 0 Then

                            newrow("BmcSlno") = row1("BMC_SLNO")
                            newrow("BmcCnt") = row1("BMC_CNT")
                            newrow("BmNo") = row1("BM_NO")
                            newrow("PdCode") = row1("pd_code")
                            newrow("PdSubCode") = row1("TSC_PDCODESUB")
                            newrow("REPTYPE") = row1("PDC_TESTREPTYPE")
                            newrow("PGCODE") = row1("PG_CODE")
                            samplingdt.Rows.Add(newrow)

                        End If
                    Else
                        newrow("BmcSlno") = row1("BMC_SLNO")
                        newrow("BmcCnt") = row1("BMC_CNT")
                        newrow("BmNo") = row1("BM_NO")
                        newrow("PdCode") = row1("pd_code")
                        newrow("PdSubCode") = row1("TSC_PDCODESUB")
                        newrow("REPTYPE") = row1("PDC_TESTREPTYPE")
                        newrow("PGCODE") = row1("PG_CODE")
                        samplingdt.Rows.Add(newrow)
                    End If
                End If
            Next
            HttpContext.Current.Session("PrintData") = samplingdt
            If samplingdt.Rows.Count > 0 Then
                Return "T"
            Else
                Return "N"
            End If
        Catch ex As Exception
            Return "F"
        End Try
    End Function

End Class
