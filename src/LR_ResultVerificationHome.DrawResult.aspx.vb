Imports System.Web.Services
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

Partial Class LR_ResultVerificationHome
    Inherits System.Web.UI.Page
#Region "Method"

    ''' <summary>
    ''' Page method called from client script. It builds the whole result-verification grid as one
    ''' HTML string and returns it for insertion into the page. It reads user rights from the
    ''' session's menu data, fetches result rows through LabResultBLL, and emits one tbody per
    ''' distinct main-procedure row of the data. Each test row gets its result, normal and panic
    ''' ranges, remark and advice icons, technician box, status dropdown, legends and edit and
    ''' print-block buttons. paramData must hold pg_Code, SampNo, DblVeri, BillNo and Pt_No, plus
    ''' ProResult when DblVeri is not "Y" and HeadID when a machine-result row is drawn; a missing
    ''' key throws and ends in the catch below.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function DrawResult(ByVal paramData As Dictionary(Of String, String)) As String
        Dim objResultBLL As New LabResultBLL()
        Dim dt As New DataTable()
        ' Accumulates every fragment in order. Nothing else is written to the response, so the
        ' returned string is the only output.
        Dim sbdiv As New StringBuilder()
        Dim clsFunction As New GenFunction()
        Try

            Dim objMenuBLL As New MenuBLL
            Dim dtMenus As New DataTable
            ' Only HoCode is tested. A missing value returns this fixed div, which the caller has
            ' to recognise as distinct from an empty grid.
            If IsNothing(System.Web.HttpContext.Current.Session("HoCode")) Then
                sbdiv.Append("<div>Session Expires</div>")
                Return sbdiv.ToString
            End If
            ' The "LR" and "S" arguments select the menu rows for this module. Every right below
            ' is decided by whether a CMENU_UNIQUEID appears in this table.
            dtMenus = objMenuBLL.GetUserMenuData(System.Web.HttpContext.Current.Session("HoCode"), System.Web.HttpContext.Current.Session("UserCode"), System.Web.HttpContext.Current.Session("UserName"), "LR", "S", "")
            Dim rightCount As Integer = 0
            Dim stredit As String = "display: none;"
            Dim strblocorunblock As String = "display: none;"
            Dim strcancel As String = ""
            Dim Samplecancel As String = ""
            Dim PrelimCol As Char = "N"c
            Dim EnabAllTech As String = ""
            ' Each right is the count of matching menu rows, treated as granted when above zero.
            ' The style strings are placed straight into inline style attributes to hide or show
            ' buttons. The Y/N and P/N flags go into data attributes or option lists.
            rightCount = dtMenus.Select("CMENU_UNIQUEID='EDITRESULT_INRESULTCHECK'").Count
            If rightCount > 0 Then stredit = "" Else stredit = "display: none;"

            rightCount = dtMenus.Select("CMENU_UNIQUEID='PROVI_RESULTMARK_INENTRY'").Count
            ' PrelimCol becomes "P" when the user may mark provisional results. It is written into
            ' every status dropdown as data-proResult for client use.
            If rightCount > 0 Then PrelimCol = "P" Else PrelimCol = "N"
            rightCount = dtMenus.Select("CMENU_UNIQUEID='RESULTPRNT_BLOCKORUNBLOCK'").Count
            If rightCount > 0 Then strblocorunblock = "" Else strblocorunblock = "display: none;"
            rightCount = dtMenus.Select("CMENU_UNIQUEID='RESULT_ENTRY_CANCELLATION'").Count
            If rightCount > 0 Then strcancel = "Y" Else strcancel = "N"
            rightCount = dtMenus.Select("CMENU_UNIQUEID='SAMPLE_CANCELLATION'").Count
            If rightCount > 0 Then Samplecancel = "Y" Else Samplecancel = "N"
            rightCount = dtMenus.Select("CMENU_UNIQUEID='ALOW_LABTECHN_EDIT_VERIFICATION'").Count
            If rightCount > 0 Then EnabAllTech = "Y" Else EnabAllTech = "N"
            ' Called only after the menu rights are loaded; its effect on the rest of the method
            ' is not visible here.
            clsFunction.CheckSession()
            ' Strips trailing commas from the procedure-group list, for example "01,02," becomes
            ' "01,02", before it is passed to the query.
            paramData("pg_Code") = paramData("pg_Code").ToString.TrimEnd(",")
            Dim strqueryForSampno As String = ""
            ' Builds an extra SQL condition only when a sample number is given. Single quotes are
            ' doubled, so O'B becomes O''B, to keep the literal intact inside the string.
            If paramData("SampNo").Trim.Length > 0 Then strqueryForSampno = " and testresult.SMC_SLNO='" & paramData("SampNo").Trim.Replace("'", "''") & "'"
            ' DblVeri is checked before ProResult, so when both are "Y" the double-verification
            ' query wins. The last two boolean arguments choose between double-verification,
            ' provisional or plain lists.
            If paramData("DblVeri") = "Y" Then
                dt = objResultBLL.GetResultVerification(paramData("pg_Code").Trim, System.Web.HttpContext.Current.Session("lbCode"), strqueryForSampno, "", paramData("BillNo").Trim, paramData("Pt_No").Trim, True, False)
            ElseIf paramData("ProResult") = "Y" Then
                dt = objResultBLL.GetResultVerification(paramData("pg_Code").Trim, System.Web.HttpContext.Current.Session("lbCode"), strqueryForSampno, "", paramData("BillNo").Trim, paramData("Pt_No").Trim, False, True)
            Else
                dt = objResultBLL.GetResultVerification(paramData("pg_Code").Trim, System.Web.HttpContext.Current.Session("lbCode"), strqueryForSampno, "", paramData("BillNo").Trim, paramData("Pt_No").Trim, False, False)

            End If
            ' With no rows the method returns an empty string, because nothing was appended after
            ' the session check.
            If dt.Rows.Count > 0 Then
                Dim dtMainProcedure As DataTable
                Dim DvsMainPro As New DataView(dt)
                ' ToTable with True keeps distinct combinations of these columns. Each combination
                ' becomes one main-procedure section, while the test rows inside it are filtered
                ' later by pd_code alone.
                dtMainProcedure = DvsMainPro.ToTable(True, "pd_code", "PDC_GROUP", "bmc_slno", "MainProcedure", "bm_no", "BDN_REFUNDAMT", "pt_no")

                Dim dtbmcslno As DataTable
                Dim Dvsbmc As New DataView(dt)
                ' Distinct bill/sample rows. Only the first is used, to give the header's check,
                ' print and mail buttons their bill and patient numbers.
                dtbmcslno = Dvsbmc.ToTable(True, "bmc_slno", "bm_no", "pt_no")
                sbdiv.Append("<table id='tblVerification' cellpading='0' cellspacing='0' style='width: 100%;margin: 0px;padding: 0px;border: 1px solid rgb(192, 232, 247);' class='CommonTable'>")

                sbdiv.Append("<thead style='background-color:  rgb(189, 189, 189);'>")
                sbdiv.Append("<tr>")
                sbdiv.Append("<td>Sample#</td>")
                sbdiv.Append("<td>Sub Procedure</td>")
                sbdiv.Append("<td>Test</td>")
                sbdiv.Append("<td>Result</td>")
                sbdiv.Append("<td>Unit</td>")
                sbdiv.Append("<td>Normal Values</td>")
                ' The Panic Range header appears only if at least one row has a machine result.
                ' The same test is repeated per row further down so that every row has the same
                ' number of cells as the header.
                If dt.Select("TSC_MACHINERESULT='Y'").Count > 0 Then sbdiv.Append("<td>Panic Range</td>")
                sbdiv.Append("<td></td>")
                sbdiv.Append("<td></td>")
                sbdiv.Append("<td>Lab Technician</td>")
                Dim pdcode As String = ""
                ' Collects every test code, duplicates included, into a comma list for the Status
                ' header. For example, rows A1 and B2 give "A1,B2" after the trailing comma is
                ' removed.
                For Each row In dt.Rows
                    pdcode = pdcode & row("TSC_PDCODESUB") & ","
                Next
                sbdiv.Append("<td data-pdCode='" & pdcode.Trim.TrimEnd(",") & "' >Status&nbsp;<img src='../img/PrintSelected.png'  alt='Check All procedure' style='height: 13px;top: 4px;' class='BtnCheckALL NewButton' data-Bmcslno='" & dtbmcslno.Rows(0)("bmc_slno") & "' title='Check all procedure under this bill'>&nbsp;<img src='../img/PrintUnSelected.jpg'  alt='UnCheck All procedure' style='height: 13px;top: 4px;display:none;' class='BtnUnCheckALL NewButton' data-Bmcslno='" & dtbmcslno.Rows(0)("bmc_slno") & "' title='UnCheck all procedure under this bill'>&nbsp;<img src='../img/print.png' data-Bmcslno='" & dtbmcslno.Rows(0)("bmc_slno") & "'  alt='UnCheck All procedure' style='height: 13px;top: 4px;' class='BtnPrintALL NewButton' title='Print all selected procedure under this bill'>")
                sbdiv.Append("&nbsp;&nbsp;<img src='../LabResult/img/Mail.png'  alt='Mail Result' style='height: 13px;top: 4px;' class='BtnSendMail NewButton' data-Ptno='" & dtbmcslno.Rows(0)("pt_no") & "' data-BmNo='" & dtbmcslno.Rows(0)("bm_no") & "'  data-Bmcslno='" & dtbmcslno.Rows(0)("bmc_slno") & "' title='Mail all procedure to patient' /></td>")
                sbdiv.Append("<td>&nbsp;</td>")
                sbdiv.Append("<td>Hide Result</td>")
                sbdiv.Append("<td>&nbsp;</td>")
                sbdiv.Append("<td>&nbsp;</td>")
                sbdiv.Append("</tr>")
                sbdiv.Append("</thead>")
                For Each rowmain As DataRow In dtMainProcedure.Rows
                    sbdiv.Append("<tbody>")
                    Dim groupEdit As String = ""
                    Dim PartialRefund As String = ""
                    ' CDbl on a DBNull refund amount throws, which sends the whole call to the
                    ' catch block. A positive amount adds the partial-refund icon next to the
                    ' procedure name.
                    If CDbl(rowmain("BDN_REFUNDAMT")) > 0 Then
                        PartialRefund = "<img src='../LabResult/img/PartialRefund.png' style='float:right;'  title='Partial Refund Indication' />"
                    End If
                    ' The group-edit cell is added only for grouped procedures that have at least
                    ' one test with TSC_ENTERED = 'J'. Otherwise the header row simply has one
                    ' cell fewer.
                    If rowmain("PDC_GROUP") = "Y" And dt.Select("pd_code='" & rowmain("PD_CODE") & "' and TSC_ENTERED='J'").Count > 0 Then
                        groupEdit = "<td style='background-color: white;'><span style='color: #39257b;vertical-align: -webkit-baseline-middle;'>Edit Group Result</span><img title='Edit Group Result' data-GroupProcedure='" & rowmain("MainProcedure") & "' data-bmcSlno='" & rowmain("bmc_slno") & "'  data-PdCode='" & rowmain("PD_CODE") & "' data-bm_no='" & rowmain("bm_no") & "' style='margin-top: 1px;height: 11px;float: right;' src='../img/Tool-Edit.png' class='NewButton imgMechineGroupEdit' /></td>"
                    End If
                    Dim Checkgroup As String = ""
                    ' The Select cannot be empty here, because rowmain came from the same dt, so
                    ' CopyToDataTable and Rows(0) always find a row. The group's first row decides
                    ' whether the approve/unapprove pair is shown.
                    If dt.Select("pd_code='" & rowmain("PD_CODE") & "'").CopyToDataTable().Rows(0)("PDC_GROUP") = "Y" Then
                        ' Two blocks are emitted and the unchecked one starts hidden. Client
                        ' script is expected to swap them when the group approve button is used.
                        Checkgroup = "<div class='DivCheck'><span class='Spncheck' style='color: #39257b;'>Approve All procedure Under This Group</span><img src='../img/Approved.png' data-bmcSlno='" & rowmain("bmc_slno") & "'  data-PdCode='" & rowmain("PD_CODE") & "' data-bm_no='" & rowmain("bm_no") & "' alt='Check All Procedures In This Group' style='height: 9px;top: 4px;margin-left: 6px;' class='BtnCheckGroup NewButton' data-bmcslno='' title='Check all procedure under this group' /></div>"
                        Checkgroup = Checkgroup & "<div style='display:none;' class='DivUnCheck'><span  class='SpnUncheck' style='color: #39257b;'>Uncheck All Procedure Under This Group</span><img src='../img/cross_close.png' data-bmcSlno='" & rowmain("bmc_slno") & "'  data-PdCode='" & rowmain("PD_CODE") & "' data-bm_no='" & rowmain("bm_no") & "' alt='UnCheck All Procedures In This Group' style='    height: 16px;top: 4px;margin-left: 6px;padding: 1px;' class='BtnUnCheckGrop NewButton'   title='UnCheck all procedure under this group' /></div>"
                    End If
                    ' colspan 9 spans the first columns of the grid so the name sits above the
                    ' test rows. The group check controls land in the next cell, under the Status
                    ' header.
                    sbdiv.Append("<tr><td style='background-color: white ! important;' colspan='9'><span class='SpanStyle'><span style='color: #A97D00;'>Main Procedure : </span>" & dt.Select("pd_code='" & rowmain("PD_CODE") & "'").CopyToDataTable().Rows(0)("MainProcedure") & PartialRefund & "</span></td><td style='background-color: white ! important;'>" & Checkgroup & "</td><td style='background-color: white ! important;' ></td ><td style='background-color: white;'></td>" & groupEdit & "</tr>")
                    Dim rowno As Integer = 0
                    ' Tests of this procedure are ordered by tgn_no. rowno restarts at zero for
                    ' each section, so the txtLbDesc ids are unique only within one procedure.
                    For Each row As DataRow In dt.Select("pd_code='" & rowmain("PD_CODE") & "'", "tgn_no asc")
                        rowno = rowno + 1
                        Dim mechineresult As String = ""
                        ' check stays "C" for character results. When pdc_normtype is "N" it is
                        ' assigned the text of a Boolean comparison, which is never "C", so the
                        ' numeric branches below are taken.
                        Dim check As String = "C"
                        If IsDBNull(row("pdc_normtype")) = False AndAlso row("pdc_normtype") = "N" Then
                            check = row("pdc_normtype") = "N"
                        End If
                        ' If a test is both panic and done outside, the outside-test markup
                        ' replaces the panic marker, because the second assignment overwrites the
                        ' first.
                        If row("TSC_PANIC") = "Y" Then
                            mechineresult = "<div id='DivPanic' title='Result Is Panic' class=' Panic Legend LGShadow' style='    float: left;    position: relative;' >P</div>"
                        End If
                        If row("TSC_TESTOUTSIDE") = "Y" Then
                            mechineresult = "<img src='../LabResult/Img/OutSideTest.png' id='outSideTest' style='float:right;' /> <div id='Dialogdiv'  style='position: absolute; z-index: 1; padding: 0.3em; left: 851px; float: right; height: 86px; width: 11%; border: 2px solid rgb(255, 170, 127); display: none; background: rgb(255, 255, 255);'><label id='lblRemarkText'></label></div>"
                        End If

                        Dim TestDateTime As String = ""
                        ' Collection time is written with invariant culture so the client always
                        ' gets the same pattern, for example "05/03/2021 02:07:09 PM". It stays
                        ' empty when the column is null.
                        If IsDBNull(row("BMD_COLL")) = False Then TestDateTime = CDate(row("BMD_COLL")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
                        'normaltext view
                        Dim RowClass As String = ""
                        ' Fcalc marks numeric tests that are shown during checking and have a
                        ' formula. The same condition adds the formula-calculation icon to the
                        ' Normal Values cell.
                        If row("pdc_viewinchecking") = "Y" AndAlso IsDBNull(row("PDC_FORMULA")) = False And row("PDC_NORMTYPE") = "N" Then RowClass = "Fcalc"
                        'normaltext view end
                        Dim Disentry As String = ""
                        ' Tests not yet entered get a tinted row. The same TSC_ENTERED = "N" test
                        ' disables the status dropdown and technician box further down.
                        If row("TSC_ENTERED") = "N" Then
                            Disentry = "Style = 'background-color: rgba(136, 63, 181, 0.57);'"
                        End If
                        ' The row carries the bill, patient, procedure, test, date and sample keys
                        ' as data attributes. Client handlers for saving status, editing and
                        ' formula calculation read them from here instead of calling back to the
                        ' server.
                        sbdiv.Append("<tr class='ContentClass " & RowClass & "'  " & Disentry & " data-entered='" & row("TSC_ENTERED") & "'  data-DblVeri='" & row("PDC_DOUBLEVERIFICATION") & "'  data-Bmno='" & row("bm_no") & "' data-ptno='" & row("Pt_no") & "' data-TestDate='" & TestDateTime & "'  data-BmdDate='" & CDate(row("BMD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "' data-pdcode='" & row("Pd_Code") & "' data-test='" & row("TSC_PDCODESUB") & "' data-type='" & row("PDC_REPTYPE") & "' data-bmccnt='" & row("BMC_CNT") & "' data-namemainproc='" & row("pdc_desc") & "' data-bmcslno='" & row("bmc_slno") & "' data-nametest='" & row("testDesc") & "'  data-remark='" & HttpUtility.HtmlAttributeEncode(Convert.ToString(row("TESTOUTSIDEREMARKS"))) & "' data-smcslno='" & (If(Not IsDBNull(row("SMC_SLNO")), row("SMC_SLNO").ToString, "")) & "' data-pdcgroup='" & row("PDC_GROUP") & "' data-pdcodemain='" & (If(Not IsDBNull(row("TSC_MAIN_PDCODESUB")), row("TSC_MAIN_PDCODESUB").ToString, "")) & "' >")
                        Dim objSPro = row("Subprocedure")
                        Dim objSPro2 = row("Subprocedure")
                        ' Sub-procedure names longer than 15 characters are cut to 15 and given
                        ' "..." while the full text stays in the title. For example, a
                        ' 22-character name shows 15 characters plus the ellipsis.
                        If objSPro.Trim.Length > 15 Then
                            objSPro = Left(objSPro, 15).Trim() & "..."
                        End If

                        sbdiv.Append("<td class='EnableSelection' >" & (If(Not IsDBNull(row("SMC_SLNO")), row("SMC_SLNO").ToString, "")) & "</td>")

                        sbdiv.Append("<td title='" & objSPro2 & "'>" & objSPro & "</td>")
                        Dim objTest = row("testDesc")
                        Dim objTest2 = row("testDesc")
                        If objTest.Trim.Length > 15 Then
                            objTest = Left(objTest, 15).Trim() & "..."
                        End If
                        sbdiv.Append("<td class='EnableSelection'  title='" & objTest2 & "'>" & objTest & "</td>")
                        ' Character results come from TSC_RESULT with an optional symbol appended,
                        ' and a null result is shown as "--".
                        If check = "C" Then
                            If IsDBNull(row("TSC_RESULT")) = True Then
                                sbdiv.Append("<td>--</td>")
                            Else
                                sbdiv.Append("<td>")
                                If IsDBNull(row("TSC_RESULTSYMBOL")) = False Then
                                    sbdiv.Append(row("TSC_RESULT") & " " & row("TSC_RESULTSYMBOL"))
                                Else
                                    sbdiv.Append(row("TSC_RESULT"))
                                End If
                                sbdiv.Append("</td>")
                            End If
                        Else
                            Dim FormatNumberresult As Double = 0
                            Dim ResRound As String = "N"
                            ' Numeric results are rounded to PDN_RESULTROUND places only when
                            ' PDC_RESULTROUND is "Y", and to 3 places otherwise.
                            If IsDBNull(row("PDC_RESULTROUND")) = False Then ResRound = row("PDC_RESULTROUND")
                            If ResRound = "Y" Then
                                ' FormatNumber returns a string that is converted back to Double,
                                ' so trailing zeros vanish. For example, 5.6789 at 2 places gives
                                ' "5.68" and is shown as 5.68, and 5.6 at 3 places gives "5.600"
                                ' but is shown as 5.6. A null TSN_RESULT leaves the value at 0,
                                ' and 0 is displayed.
                                If IsDBNull(row("TSN_RESULT")) = False Then FormatNumberresult = FormatNumber(CDec(Val(row("TSN_RESULT"))), Val(row("PDN_RESULTROUND")), TriState.UseDefault, TriState.UseDefault, TriState.False)
                            Else
                                If IsDBNull(row("TSN_RESULT")) = False Then FormatNumberresult = FormatNumber(CDec(Val(row("TSN_RESULT"))), 3, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            End If
                            If IsDBNull(row("TSC_RESULTSYMBOL")) = False Then
                                sbdiv.Append("<td>")
                                sbdiv.Append(FormatNumberresult.ToString & " " & row("TSC_RESULTSYMBOL"))
                                sbdiv.Append("</td>")
                            Else
                                sbdiv.Append("<td>")
                                sbdiv.Append(FormatNumberresult)
                                sbdiv.Append("</td>")
                            End If
                        End If
                        If IsDBNull(row("TSC_UNITS")) = False Then
                            sbdiv.Append("<td>")
                            sbdiv.Append(row("TSC_UNITS"))
                            sbdiv.Append("</td>")
                        Else
                            sbdiv.Append("<td>")
                            sbdiv.Append(" </td>")
                        End If
                        ' The formula icon copies the row's keys and the formula text. The
                        ' btnFormulaCalculation handler can then work from the icon alone.
                        Dim Normtextview As String = "" ' For New normal text view
                        If row("pdc_viewinchecking") = "Y" AndAlso IsDBNull(row("PDC_FORMULA")) = False And row("PDC_NORMTYPE") = "N" Then
                            Normtextview = "<img  src='../img/Formula.png' style='top: 4px;float:right;'  data-Formula='" & row("PDC_FORMULA") & "'   data-entered='" & row("TSC_ENTERED") & "'   data-Bmno='" & row("bm_no") & "' data-ptno='" & row("Pt_no") & "' data-TestDate='" & TestDateTime & "'  data-BmdDate='" & CDate(row("BMD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "' data-pdcode='" & row("Pd_Code") & "' data-test='" & row("TSC_PDCODESUB") & "' data-type='" & row("PDC_REPTYPE") & "' data-bmccnt='" & row("BMC_CNT") & "' data-namemainproc='" & row("pdc_desc") & "' data-bmcslno='" & row("bmc_slno") & "' data-nametest='" & row("testDesc") & "' alt='Calculate Formula ' class='btnFormulaCalculation NewButton' title='Calculate Formula-" & row("PDC_FORMULA") & "'>"
                        End If
                        Dim FromNormaltocount As Double = 0
                        Dim ToNormaltocount As Double = 0
                        Dim PanicAbnormal As Double = 0
                        Dim PanicAbnormalto As Double = 0
                        ' Panic bounds default to 0 when null and are rounded with the same digit
                        ' rule as the result. The numeric normal range is computed only for
                        ' numeric tests. For example, a PANIC_FROM of 2.456 with 2 places becomes
                        ' 2.46.
                        If IsDBNull(row("PDC_RESULTROUND")) = False AndAlso row("PDC_RESULTROUND") = "Y" Then
                            FromNormaltocount = FormatNumber(CDec(Val(IIf(IsDBNull(row("PANIC_FROM")), 0, row("PANIC_FROM")))), Val(row("PDN_RESULTROUND")), TriState.UseDefault, TriState.UseDefault, TriState.False)
                            ToNormaltocount = FormatNumber(CDec(Val(IIf(IsDBNull(row("PANIC_TO")), 0, row("PANIC_TO")))), Val(row("PDN_RESULTROUND")), TriState.UseDefault, TriState.UseDefault, TriState.False)
                            If check <> "C" Then
                                Dim FromNormal As Double = 0
                                Dim ToNormal As Double = 0
                                If Not IsDBNull(row("TSN_FROM_NORM")) Then FromNormal = CDbl(row("TSN_FROM_NORM"))
                                If Not IsDBNull(row("TSN_TO_NORM")) Then ToNormal = CDbl(row("TSN_TO_NORM"))
                                PanicAbnormal = FormatNumber(CDec(Val(FromNormal)), Val(row("PDN_RESULTROUND")), TriState.UseDefault, TriState.UseDefault, TriState.False)
                                PanicAbnormalto = FormatNumber(CDec(Val(ToNormal)), Val(row("PDN_RESULTROUND")), TriState.UseDefault, TriState.UseDefault, TriState.False)
                            End If
                        Else
                            FromNormaltocount = FormatNumber(CDec(Val(IIf(IsDBNull(row("PANIC_FROM")), 0, row("PANIC_FROM")))), 3, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            ToNormaltocount = FormatNumber(CDec(Val(IIf(IsDBNull(row("PANIC_TO")), 0, row("PANIC_TO")))), 3, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            If check <> "C" Then
                                Dim FromNormal As Double = 0
                                Dim ToNormal As Double = 0
                                If Not IsDBNull(row("TSN_FROM_NORM")) Then FromNormal = CDbl(row("TSN_FROM_NORM"))
                                If Not IsDBNull(row("TSN_TO_NORM")) Then ToNormal = CDbl(row("TSN_TO_NORM"))
                                PanicAbnormal = FormatNumber(CDec(Val(FromNormal)), 3, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                PanicAbnormalto = FormatNumber(CDec(Val(ToNormal)), 3, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            End If
                        End If
                        ' The title always shows the panic range. The cell text is TSC_NORMAL (or
                        ' "--") for character tests, and "from to to" built from the rounded TSN
                        ' bounds for numeric tests.
                        If check = "C" Then
                            sbdiv.Append("<td  title='Panic Range:&nbsp;" & FromNormaltocount & "&nbsp;to&nbsp;" & ToNormaltocount & "'>" & IIf(IsDBNull(row("TSC_NORMAL")), "--", row("TSC_NORMAL")) & "" & Normtextview & "</td>")
                        Else
                            sbdiv.Append("<td title='Panic Range:&nbsp;" & FromNormaltocount & "&nbsp;to&nbsp;" & ToNormaltocount & "'>" & PanicAbnormal & "&nbsp;to&nbsp;" & PanicAbnormalto & "" & Normtextview & "</td>")
                        End If
                        ' This cell exists only when the header added Panic Range. Only
                        ' machine-result rows fill it, and the others get a blank cell.
                        If dt.Select("TSC_MACHINERESULT='Y'").Count > 0 Then
                            If row("TSC_MACHINERESULT") = "Y" Then
                                sbdiv.Append("<td>" & FromNormaltocount & "&nbsp;to&nbsp;" & ToNormaltocount & "</td>")
                            Else
                                sbdiv.Append("<td>&nbsp;</td>")
                            End If
                        End If

                        If IsDBNull(row("Pt_no")) = False Then
                            ' Makes one remarks lookup per test row, each on a new LabResultBLL,
                            ' keyed by bill sample, patient and procedure. A null patient number
                            ' skips the lookup and leaves an empty cell.
                            Dim dtRemarks As DataTable = New LabResultBLL().GetProcedureremarks(row("bmc_slno"), row("Pt_no"), row("Pd_Code"))
                            If dtRemarks.Rows.Count > 0 Then
                                If IsDBNull(dtRemarks.Rows(0)("REMARKS")) = False Then
                                    ' The remark is converted to proper case, for example "repeat
                                    ' sample" becomes "Repeat Sample", and then attribute-encoded
                                    ' before it goes into data-remarks.
                                    Dim lblremarks = StrConv(dtRemarks.Rows(0)("REMARKS").ToString, VbStrConv.ProperCase)
                                    sbdiv.Append("<td  title='Procedure Remarks'><img  src='../img/Procedure.png' id='btnproremarks' class='btnproremarks' style='top: 4px;float:right;'    data-nametest='" & row("testDesc") & "' data-remarks='" & HttpUtility.HtmlAttributeEncode(lblremarks) & "'  title='Procedure Remarks'></td>")
                                Else
                                    sbdiv.Append("<td ></td>")
                                End If
                            Else
                                sbdiv.Append("<td ></td>")
                            End If
                        Else
                            sbdiv.Append("<td ></td>")
                        End If
                        ' The advice icon appears only when TSC_ADVICE has a value. The advice
                        ' text is attribute-encoded into data-advice for the client popup.
                        If IsDBNull(row("TSC_ADVICE")) = False Then
                            sbdiv.Append("<td  title='Advice'><img  src='../Radiology/img/remarksIcon.png' id='btnadvice' class='btnadvice' style='top: 4px;float:right;'    data-Bmno='" & row("bm_no") & "' data-pdcode='" & row("Pd_Code") & "' data-test='" & row("TSC_PDCODESUB") & "' data-bmcslno='" & row("bmc_slno") & "'  data-nametest='" & row("testDesc") & "' data-advice='" & HttpUtility.HtmlAttributeEncode(row("TSC_ADVICE").ToString) & "'  title='Advice'></td>")
                        Else
                            sbdiv.Append("<td ></td>")
                        End If
                        ' Technician code and name default to empty strings when null. The code
                        ' rides in data-ltCode and the name fills the text box.
                        Dim Ltcode As String = ""
                        If IsDBNull(row("lt_code")) = False Then
                            Ltcode = row("lt_code").ToString
                        End If
                        Dim LtcName As String = ""
                        If IsDBNull(row("LTC_DESC")) = False Then
                            LtcName = row("LTC_DESC").ToString
                        End If
                        Dim DisableEntry As String = ""
                        If row("TSC_ENTERED") = "N" Then
                            DisableEntry = "disabled='disabled'"
                        End If
                        Dim AllowTech As String = ""
                        ' The technician box is editable only if the user has the
                        ' ALOW_LABTECHN_EDIT_VERIFICATION right and the test has been entered.
                        ' Either condition alone disables it.
                        If EnabAllTech = "N" Then AllowTech = "disabled='disabled'"
                        If DisableEntry.Trim.Length > 0 Then
                            AllowTech = "disabled='disabled'"
                        End If
                        sbdiv.Append("<td><input type='text'  " & AllowTech & "  class='txtLbDesc' id='txtLbDesc" + rowno.ToString + "' style='width: 91%;'  data-ltCode='" & Ltcode.Trim & "' value='" & LtcName & "' /></td>")
                        ' data-old keeps the stored status so client script can tell whether the
                        ' user changed it. Status codes used here are N, F, Y, P, W and X.
                        sbdiv.Append("<td><select style='width:110px;' id='SelectStatus' " & DisableEntry & " data-proResult='" & PrelimCol & "' data-old='" & row("TSC_CHECKED").ToString.Trim() & "'  class='Select'>")
                        If row("TSC_CHECKED").ToString.Trim() = "N" Then
                            sbdiv.Append("<option selected value='N'>Not Checked</option>")
                        Else
                            sbdiv.Append("<option  value='N'>Not Checked</option>")
                        End If
                        ' The Preliminary Check option (F) exists only for tests that need double
                        ' verification.
                        If row("PDC_DOUBLEVERIFICATION") = "Y" Then
                            If row("TSC_CHECKED").ToString.Trim() = "F" Then
                                sbdiv.Append("<option selected value='F'>Preliminary Check</option>")
                            Else
                                sbdiv.Append("<option  value='F'>Preliminary Check</option>")
                            End If
                        End If
                        ' The RESULT_CHECKING right is re-evaluated for every row although it does
                        ' not depend on the row. Without it, Checked Ok is never offered.
                        rightCount = dtMenus.Select("CMENU_UNIQUEID='RESULT_CHECKING'").Count

                        If rightCount > 0 Then
                            ' Tests without double verification may go to Checked Ok from N or P.
                            ' Double-verified tests may only go there from F, so they must pass
                            ' Preliminary Check first. When the stored status is Y, W or X, no
                            ' option carries selected, and the browser shows the first option.
                            If Not row("PDC_DOUBLEVERIFICATION") = "Y" Then
                                If row("TSC_CHECKED").ToString.Trim() = "N" Or row("TSC_CHECKED").ToString.Trim() = "P" Then
                                    sbdiv.Append("<option value='Y'>Checked Ok</option>")
                                End If
                            ElseIf row("PDC_DOUBLEVERIFICATION") = "Y" Then
                                If row("TSC_CHECKED").ToString.Trim() = "F" Then
                                    sbdiv.Append("<option value='Y'>Checked Ok</option>")
                                End If
                            End If
                        End If
                        If row("TSC_CHECKED").ToString.Trim() = "P" Then
                            sbdiv.Append("<option selected value='P' >Provisional Result</option>")
                        Else
                            sbdiv.Append("<option value='P'>Provisional Result</option>")
                        End If
                        If strcancel = "Y" Then
                            sbdiv.Append("<option value='W'>Result Canceled</option>")
                        End If
                        ' Sample cancellation is offered only with the right and only for rows
                        ' that actually have a sample number.
                        If Samplecancel.Trim = "Y" AndAlso IsDBNull(row("SMC_SLNO")) = False Then
                            sbdiv.Append("<option value='X'>Sample Canceled</option>")
                        End If
                        sbdiv.Append("</select></td>")
                        sbdiv.Append("<td style='width:5%;'>")
                        ' This cell collects the legends: D for double verification, then the
                        ' panic or outside-test marker, the machine icon, and the A marker.
                        If row("PDC_DOUBLEVERIFICATION") = "Y" Then
                            sbdiv.Append("<div  title='Double Verification Required' class='DblVeri Legend LGShadow'>D</div>")
                        End If
                        sbdiv.Append(mechineresult)
                        'Machine Result
                        If row("TSC_MACHINERESULT") = "Y" Then
                            ' HeadID comes from the caller's dictionary, and the indexer throws if
                            ' the key is absent. The div's data attributes give the client the
                            ' keys it needs to fetch machine results.
                            sbdiv.Append("<div  data-HeadId='" + paramData("HeadID") + "'  data-TestName='" & row("testDesc") & "'  data-PdCode='" & row("PD_CODE") & "'    data-TestPdCode='" & row("TSC_PDCODESUB") & "' data-BmcSlno='" & row("BMC_SLNO") & "'  title='Machine Result indication' class='Legend LGShadow MechineResult' style='background-color: rgb(255, 255, 255);    width: 15px;    padding-right: 4px;    border-radius: 3px;    border: 1px solid gray;    height: 10px;    /* padding-top: 2px; */    float: left;    margin-left: -1px;    margin-top: 0px;'><img src='Img/Mechine.png' style='height: 12px;/*float: right;margin-top: 3px;width: 23px;*/'  title='Machine Result indication' /></div>")

                        End If
                        If row("PDC_NORMTYPE") = "N" Then
                            ' Numeric abnormality is judged only when a result exists and at least
                            ' one bound is non-zero. For example, with bounds 10 to 20, a result
                            ' of 8 or 25 shows "A" and 15 shows nothing; with both bounds 0 or
                            ' null no marker is drawn.
                            If IsDBNull(row("TSN_RESULT")) = False AndAlso (IIf(IsDBNull(row("TSN_FROM_NORM")), 0, row("TSN_FROM_NORM")) <> 0 Or IIf(IsDBNull(row("TSN_TO_NORM")), 0, row("TSN_TO_NORM")) <> 0) Then
                                If Not IsDBNull(row("TSN_FROM_NORM")) AndAlso row("TSN_RESULT") < row("TSN_FROM_NORM") Then
                                    sbdiv.Append("<div id='DivAbnormal' title='Result Is Abnormal' class=' Abnormal Legend LGShadow' style='float: right;/*position: relative;*/padding:2px;margin-right: -1px;' >A</div>")
                                End If
                                If Not IsDBNull(row("TSN_TO_NORM")) AndAlso row("TSN_RESULT") > row("TSN_TO_NORM") Then
                                    sbdiv.Append("<div id='DivAbnormal' title='Result Is Abnormal' class=' Abnormal Legend LGShadow' style='float: right;/*position: relative;*/padding:2px;margin-right: -1px;' >A</div>")
                                End If
                            End If
                        Else
                            ' Non-numeric tests use the stored TSC_ABNORMAL flag instead of
                            ' comparing values.
                            If row("TSC_ABNORMAL") = "Y" Then
                                sbdiv.Append("<div id='DivAbnormal' title='Result Is Abnormal' class=' Abnormal Legend LGShadow' style='float: right;position: relative;' >A</div>")
                            End If
                        End If
                        sbdiv.Append("</td>")
                        Dim checkedHide As String = ""
                        ' The hide checkbox starts ticked when TSC_RESULTHIDE is "Y"; its changes
                        ' are left to client script.
                        If row("TSC_RESULTHIDE") = "Y" Then
                            checkedHide = "checked"
                        End If
                        sbdiv.Append("<td><input style='margin-left: 31px;' " & checkedHide & " type='checkbox' class='chkHide' /></td>")
                        ' The edit button is always emitted but hidden by stredit unless the user
                        ' has EDITRESULT_INRESULTCHECK. It carries the same keys as the row for
                        ' the result-entry handler.
                        sbdiv.Append("<td><img  src='../img/Edit.png' style='top: 4px;" & stredit & "' data-test='" & row("TSC_PDCODESUB") & "'  data-pgcode='" & row("pg_code") & "'  data-entered='" & row("TSC_ENTERED") & "'   data-Bmno='" & row("bm_no") & "' data-ptno='" & row("Pt_no") & "' data-TestDate='" & TestDateTime & "'  data-BmdDate='" & CDate(row("BMD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "' data-pdcode='" & row("Pd_Code") & "' data-test='" & row("TSC_PDCODESUB") & "' data-type='" & row("PDC_REPTYPE") & "' data-bmccnt='" & row("BMC_CNT") & "' data-namemainproc='" & row("pdc_desc") & "' data-bmcslno='" & row("bmc_slno") & "' data-nametest='" & row("testDesc") & "' alt='Result Edit' class='btnresultEntry NewButton' title='Result Editing'><label class='LblSave'></label></td>")
                        ' TSC_PRINTED "B" means printing is blocked. That case shows the unblock
                        ' icon with the stored reason and blocking user, or empty attributes when
                        ' no block detail row is found. Every other value shows the block icon.
                        ' Both are hidden unless the user holds RESULTPRNT_BLOCKORUNBLOCK.
                        If row("TSC_PRINTED") = "B" Then ''BLOCK 
                            Dim objlabBll As New LabResultBLL
                            Dim dtBlockDetails As New DataTable

                            dtBlockDetails = objlabBll.GetPrintBlockDetails(row("BMC_SLNO"), row("BMC_CNT"), row("PD_CODE"), row("TSC_PDCODESUB"))
                            Dim Datareson As String = ""
                            Dim Datauser As String = ""
                            If dtBlockDetails.Rows.Count > 0 Then
                                ' The reason is attribute-encoded after a null is replaced with an
                                ' empty string.
                                Datareson = "data-BlockReason='" & HttpUtility.HtmlAttributeEncode(IIf(IsDBNull(dtBlockDetails.Rows(0)("RBC_REASON")), "", dtBlockDetails.Rows(0)("RBC_REASON"))) & "'"
                                Datauser = "data-BlockUser='" & IIf(IsDBNull(dtBlockDetails.Rows(0)("BlkUsName")), "", dtBlockDetails.Rows(0)("BlkUsName")) & "'"
                            Else
                                Datareson = "data-BlockReason=''"
                                Datauser = "data-BlockUser=''"
                            End If
                            sbdiv.Append("<td><img  src='../img/UnBlockPrint.png' style='top: 4px;" & strblocorunblock & "' " & Datareson & " " & Datauser & " data-test='" & row("TSC_PDCODESUB") & "' data-Ptname='" & row("PTC_NAME") & "'  data-pdcode='" & row("Pd_Code") & "' data-TestName='" & row("testDesc") & "' data-test='" & row("TSC_PDCODESUB") & "' data-bmccnt='" & row("BMC_CNT") & "' data-bmno='" & row("BM_NO") & "' data-bmcslno='" & row("bmc_slno") & "' data-PatId='" & row("pt_no") & "' alt='Print Blocked' class='btnUnBlockprint imgPrint' title='Print Blocked' /></td>")
                        Else
                            sbdiv.Append("<td><img  src='../img/PrintBlock.png' style='top: 4px;" & strblocorunblock & "' data-Ptname='" & row("PTC_NAME") & "'  data-pdcode='" & row("Pd_Code") & "' data-TestName='" & row("testDesc") & "' data-test='" & row("TSC_PDCODESUB") & "' data-bmccnt='" & row("BMC_CNT") & "' data-bmno='" & row("BM_NO") & "' data-bmcslno='" & row("bmc_slno") & "' data-PatId='" & row("pt_no") & "' alt='Block Print' class='btnBlockprint NewButton' title='Block Print' /></td>")

                        End If
                        sbdiv.Append("</tr>")
                    Next
                Next
                ' Only the last tbody is closed here, after the table; the earlier tbody openings
                ' have no explicit closing tag in the built string.
                sbdiv.Append("</tbody></table>")
            End If

            Return sbdiv.ToString
        Catch ex As Exception
            ' Any exception, including missing dictionary keys or bad casts of null columns, is
            ' logged with its message only. The caller receives the fixed text "Error Happens"
            ' instead of partial HTML.
            Dim clsgenfunction As New GenFunction()
            clsgenfunction.AddToLogFile("Failed to DrawResult() :" & ex.Message, "", "")
            Return "Error Happens"
        End Try
    End Function
#End Region
End Class
