Imports System.Web.Services
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI

Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text.RegularExpressions

Partial Public Class LR_ResultVerificationHome
    Inherits System.Web.UI.Page

    Private Shared Function ScriptArgument(ByVal value As Object) As String
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(Convert.ToString(value)).Replace("%", "\u0025"))
    End Function

    ''' <summary>
    ''' Text and filter are both HTML-encoded so the match runs on the same encoded form. The filter
    ''' is regex-escaped, and $ is doubled so the replacement treats it literally. Each
    ''' case-insensitive hit is replaced by the filter as typed, so text SMITH with filter smi gives
    ''' &lt;span style='color:red'&gt;smi&lt;/span&gt;TH.
    ''' </summary>
    Private Shared Function HighlightFilter(ByVal text As String, ByVal filter As String) As String
        Dim encodedFilter As String = HttpUtility.HtmlEncode(filter)
        Return Regex.Replace(HttpUtility.HtmlEncode(text), Regex.Escape(encodedFilter), "<span style='color:red'>" & encodedFilter.Replace("$", "$$") & "</span>", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' The method builds one table of every machine reading for a group procedure, with a heading
    ''' row per test. Each reading row carries data-BmcSlno, data-PdCode, data-TestCode,
    ''' data-NormType and data-Result. These names are the dictionary keys that
    ''' LabResultBLL.UpdateMechineGroupResultChanges reads.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function DrawMachineGroupResult(ByVal BmcSlno As String, ByVal PdCode As String) As String
        Dim LabResultBLL As LabResultBLL
        Dim dtMachineInterfaceData As DataTable
        Dim sBuilderResult As System.Text.StringBuilder
        Dim sBuilderColumn As System.Text.StringBuilder
        Dim dtColumnNames As DataTable
        Dim Count As Integer
        Dim RowNo As Integer
        Dim dv As DataView

        Try
            LabResultBLL = New LabResultBLL
            dtMachineInterfaceData = New DataTable
            sBuilderResult = New System.Text.StringBuilder
            sBuilderColumn = New System.Text.StringBuilder
            dtMachineInterfaceData = LabResultBLL.GetMachineInterfaceDataForGroupTest(BmcSlno, PdCode)
            If IsNothing(dtMachineInterfaceData) = False AndAlso dtMachineInterfaceData.Rows.Count > 0 Then
                dv = New DataView(dtMachineInterfaceData)
                ' ToTable(True, ...) keeps each distinct mapcode and description pair in
                ' first-seen order. The query sorts by mapcode, so the test headings follow
                ' mapcode order.
                dtColumnNames = dv.ToTable(True, "mapcode", "pdc_desc")
                sBuilderResult.Append("<table id='tblGroupResult' style='width:100%;' class='RulledTable'>")
                sBuilderResult.Append("<tr>")
                sBuilderResult.Append("<th>Date & Time</th><th>Value</th><th>Select " & sBuilderColumn.ToString & " </th>")
                sBuilderResult.Append("</tr>")
                ' Count numbers the tests from 1, and RowNo restarts at 1 for each test's
                ' readings. The checkbox classes combine them, so the second reading of the first
                ' test gets Select2 Base1.
                Count = 1

                For Each testrow As DataRow In dtColumnNames.Rows
                    sBuilderResult.Append("<tr>")
                    sBuilderResult.Append("<td colspan='4'>Test: <b style='color: #0097FF;'>" & HttpUtility.HtmlEncode(Convert.ToString(testrow("pdc_desc"))) & "</b></td>")
                    sBuilderResult.Append("</tr>")

                    RowNo = 1
                    ' The readings of the current test are picked out of the full result set and
                    ' sorted by ins_date ascending.
                    For Each row As DataRow In dtMachineInterfaceData.Select(" mapcode='" & testrow("mapcode") & "'", "ins_date asc")
                        sBuilderResult.Append("<tr class='ItemTR' data-PdCode='" & HttpUtility.HtmlAttributeEncode(PdCode.Trim) & "' data-BmcSlno='" & HttpUtility.HtmlAttributeEncode(BmcSlno.Trim) & "' data-TestCode='" & HttpUtility.HtmlAttributeEncode(Convert.ToString(row("mapcode"))) & "'  data-NormType='" & HttpUtility.HtmlAttributeEncode(Convert.ToString(row("normtype"))) & "' data-Result='" & HttpUtility.HtmlAttributeEncode(Convert.ToString(row("result"))) & "'>")
                        ' Times are shown in 12-hour form with AM/PM in invariant culture, so
                        ' 14:05:09 appears as 02:05:09 PM.
                        sBuilderResult.Append("<td><b>" & New GenFunction().GetDateString(CDate(row("ins_date")), "dd/MM/yyyy hh:mm:ss tt") & "</b></td>")
                        sBuilderResult.Append("<td><b>" & HttpUtility.HtmlEncode(Convert.ToString(row("result"))) & "</b></td>")
                        sBuilderResult.Append("<td><input type='checkbox' class='chkSelect Select" & RowNo & " Base" & Count & "'  /></td>")
                        sBuilderResult.Append("</tr>")

                        RowNo += 1
                    Next
                    Count += 1
                Next
                sBuilderResult.Append("</table>")
            End If
            ' When there are no readings the method returns an empty string, not a table. Callers
            ' can therefore tell "nothing to show" from the "Error Happens" text.
            Return sBuilderResult.ToString
        Catch ex As Exception
            ' Exceptions are written to the log file and turned into the fixed text "Error
            ' Happens" instead of reaching the client.
            Dim GenFun As New GenFunction
            GenFun.AddToLogFile("Failed to DrawMachineGroupResult :" & ex.Message, "", "")
            Return "Error Happens"
        End Try
    End Function
    ''' <summary>
    ''' The method builds a table of machine readings for a single test. Each row carries only
    ''' data-NormType and data-Result, because the bill and test are already known to the caller.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function DrawMachineValues(ByVal BmcSlno As String, ByVal TestPdCode As String, ByVal PdCode As String) As String
        Dim LabResultBLL As LabResultBLL
        Dim dtMachineInterfaceData As DataTable
        Dim sBuilderResult As System.Text.StringBuilder

        Try
            LabResultBLL = New LabResultBLL
            dtMachineInterfaceData = New DataTable
            sBuilderResult = New System.Text.StringBuilder
            ' LabResultBLL expects BmcSlno, PdCode, TestPdCode in that order, which differs from
            ' this method's own parameter order.
            dtMachineInterfaceData = LabResultBLL.GetMachineInterfaceData(BmcSlno, PdCode, TestPdCode)

            If IsNothing(dtMachineInterfaceData) = False AndAlso dtMachineInterfaceData.Rows.Count > 0 Then
                sBuilderResult.Append("<table style='width:100%;' class='RulledTable'>")
                sBuilderResult.Append("<tr>")
                sBuilderResult.Append("<th>Date & Time</th><th>Value</th><th>Select</th>")
                sBuilderResult.Append("</tr>")

                For Each row As DataRow In dtMachineInterfaceData.Rows
                    sBuilderResult.Append("<tr data-NormType='" & HttpUtility.HtmlAttributeEncode(Convert.ToString(row("normtype"))) & "' data-Result='" & HttpUtility.HtmlAttributeEncode(Convert.ToString(row("result"))) & "'>")

                    sBuilderResult.Append("<td><b>" & New GenFunction().GetDateString(CDate(row("ins_date")), "dd/MM/yyyy hh:mm:ss tt") & "</b></td>")
                    sBuilderResult.Append("<td><b>" & HttpUtility.HtmlEncode(Convert.ToString(row("result"))) & "</b></td>")
                    sBuilderResult.Append("<td><input type='checkbox' class='chkResultSelecttion'  /></td>")

                    sBuilderResult.Append("</tr>")

                Next
                sBuilderResult.Append("</table>")
            End If
            Return sBuilderResult.ToString
        Catch ex As Exception
            Dim GenFun As New GenFunction
            GenFun.AddToLogFile("Failed to DrawMachineValues :" & ex.Message, "", "")
            Return "Error Happens"
        End Try
    End Function

    ''' <summary>
    ''' The method builds the check-all list of a bill's tests. paramData needs the keys DblVeri,
    ''' ProResult, pdCode, mainpdCode and BmcSlno, and a missing key ends in "Error Happens".
    ''' </summary>
    <WebMethod()> _
    Public Shared Function DrawCheckAllTbl(ByVal paramData As Dictionary(Of String, String)) As String
        Dim LabResultBLL As New Cylaza.Mediware.CAS.Domain.LabResultBLL
        Dim sBuilderHTML As New System.Text.StringBuilder
        Dim dtRefTestList As New DataTable
        Dim rowMainTest As DataRow()
        Dim SelectMaintest As String
        Dim row As DataRow


        Try

            ' DblVeri = "Y" takes precedence over ProResult; the pair of flags picks the status
            ' filter. Each branch turns the comma list into A','B form, and
            ' GetResultVerificationCheck turns it back into A,B for FIND_IN_SET. Only the outer
            ' spaces are trimmed, so "A, B" leaves " B", which matches no code.
            If paramData("DblVeri") = "Y" Then
                dtRefTestList = LabResultBLL.GetResultVerificationCheck(paramData("pdCode").Trim.Replace(",", "','"), HttpContext.Current.Session("lbCode"), paramData("BmcSlno").Trim, True, False)
            ElseIf paramData("ProResult") = "Y" Then
                dtRefTestList = LabResultBLL.GetResultVerificationCheck(paramData("pdCode").Trim.Replace(",", "','"), HttpContext.Current.Session("lbCode"), paramData("BmcSlno").Trim, False, True)
            Else
                dtRefTestList = LabResultBLL.GetResultVerificationCheck(paramData("pdCode").Trim.Replace(",", "','"), HttpContext.Current.Session("lbCode"), paramData("BmcSlno").Trim, False, False)
            End If

            ' mainpdCode narrows the tests to those under the listed main procedures. For example,
            ' "M1,M2" becomes the filter [PD_CODE] IN ('M1','M2').
            SelectMaintest = paramData("mainpdCode").Trim.Replace(",", "','")
            If dtRefTestList.Rows.Count > 0 AndAlso SelectMaintest <> "" Then
                rowMainTest = dtRefTestList.Select("[PD_CODE] IN ('" & SelectMaintest.Trim & "') ")
                Dim rowCount As Integer = rowMainTest.Count()

                If rowCount > 0 Then
                    ' CopyToDataTable throws on an empty sequence, so the narrowing applies only
                    ' when at least one row matched. Otherwise the full list is kept.
                    dtRefTestList = rowMainTest.CopyToDataTable
                End If

            End If

            ' If no tests remain, the method returns an empty string.
            If dtRefTestList.Rows.Count > 0 Then
                sBuilderHTML.Append("<table id='tblchecktest' border='0' style='width: 85%' class='RulledTable'>")
                sBuilderHTML.Append("<tr style='background-color: #e3e3e3;'>")
                sBuilderHTML.Append("<td style='width: 5%; white-space: nowrap;'>")
                ' The master checkbox starts checked to match the rows, which are checked by
                ' default.
                sBuilderHTML.Append("<input type='checkbox' id='chkMastSel' clientidmode='Static' checked='checked' onclick='SelectAllTest(this);' />")
                sBuilderHTML.Append("</td>")
                sBuilderHTML.Append("<td style='width: 30%;'>")
                sBuilderHTML.Append("<b>Test</b>")
                sBuilderHTML.Append("</td>")
                sBuilderHTML.Append("</tr>")
                sBuilderHTML.Append("<tbody>")
                For Each row In dtRefTestList.Rows
                    Dim AddAttr = ""
                    ' A test whose TSC_ENTERED is 'N' has no result entered. It is shaded and left
                    ' unchecked, while every other test starts checked.
                    If row("TSC_ENTERED") = "N" Then
                        AddAttr = "Style = 'background-color: rgba(136, 63, 181, 0.57);'"
                    End If
                    sBuilderHTML.Append("<tr " & AddAttr & "><td><input type='checkbox' id='ChkTest' class='chkAcc' runat='server'  " & If(row("TSC_ENTERED") = "N", "", "checked='checked'") & " /></td>")

                    sBuilderHTML.Append("<td style='font-size: 11px;'>" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(row("testDesc")), "", row("testDesc")))) & "")
                    ' The hidden input holds the row's TSC_PDCODESUB. This is the column that
                    ' UpdateALLResultChecking and GetSelectedResultFromVerification match the
                    ' listed codes against.
                    sBuilderHTML.Append(" <input type='hidden'  id='hidpdcode' value='" & HttpUtility.HtmlAttributeEncode(Convert.ToString(IIf(IsDBNull(row("tsc_pdcodesub")), "", row("tsc_pdcodesub")))) & "' /> </td></tr>")
                Next
                sBuilderHTML.Append("</tbody>")
                sBuilderHTML.Append("</table>")
            End If

            Return sBuilderHTML.ToString
        Catch ex As Exception
            Dim GenFun As New GenFunction
            GenFun.AddToLogFile("Failed to DrawCheckAllTbl() :" & ex.Message, "", "")

            Return "Error Happens"
        End Try
    End Function

    ''' <summary>
    ''' The method returns "T" or "F". The parameters are reordered into LabResultBLL's order (bill,
    ''' procedure, test). Unlike the Draw methods, exceptions here become "F" without a log entry.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function UpdateMechineResultChanges(ByVal BmcSlno As String, ByVal TestPdCode As String, ByVal PdCode As String, ByVal Result As String, ByVal NormType As String) As String
        Dim LabResultBLL As LabResultBLL
        LabResultBLL = New LabResultBLL
        Dim strRes As String = "F"

        Try
            strRes = LabResultBLL.UpdateMechineResultChanges(BmcSlno, PdCode, TestPdCode, Result, NormType)
            Return strRes
        Catch ex As Exception
            Return "F"
        End Try
    End Function

    ''' <summary>
    ''' Each dictionary needs the keys BmcSlno, PdCode, TestCode, NormType and Result; a missing key
    ''' ends in "F". Rows are updated one at a time and processing stops at the first failure, so
    ''' rows stored before it stay changed.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function UpdateMechineGroupResultChanges(DataArray As List(Of Dictionary(Of String, String))) As String
        Dim LabResultBLL As LabResultBLL
        LabResultBLL = New LabResultBLL
        Dim strRes As String = "F"

        Try
            strRes = LabResultBLL.UpdateMechineGroupResultChanges(DataArray)
            Return strRes
        Catch ex As Exception
            Return "F"
        End Try
    End Function

    ''' <summary>
    ''' The method returns an HTML pick-list whose content depends on paramData Type. An unknown
    ''' Type returns an empty string.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function LoadAjax(ByVal paramData As Dictionary(Of String, String)) As String
        Dim LabResultBLL As New Cylaza.Mediware.CAS.Domain.LabResultBLL
        Dim InsCoBLL As New Cylaza.Mediware.CAS.Domain.InsuranceBLL
        Dim dtList As New DataTable
        Dim sBuilderHTML As New System.Text.StringBuilder
        Dim SQLWhere As String

        SQLWhere = ""

        Try
            ' Len treats a missing session value as 0. An expired session therefore gets a
            ' "Session Expired" list item instead of a redirect, which keeps the reply in the same
            ' HTML form.
            If Len(HttpContext.Current.Session("UserCode")) <= 0 Then
                sBuilderHTML.AppendLine("<Ul>")
                sBuilderHTML.AppendLine("<li><a><span style='color:red'>Session Expired</span></a><li>")
                sBuilderHTML.AppendLine("</Ul>")
                Return sBuilderHTML.ToString
            End If

            Select Case paramData("Type")
                Case "DOCTOR"
                    If paramData("sFilter").Trim.Length > 0 Then
                        ' The filter is upper-cased and single quotes are doubled so it sits
                        ' inside the SQL literal that GetDoctorMulti appends. For example, o'b
                        ' gives like '%O''B%'. An empty filter adds no condition and lists every
                        ' doctor of the hospital.
                        SQLWhere = " upper( DOCTOR.DOC_NAME)  like '%" & paramData("sFilter").Trim.ToUpper().Replace("'", "''") & "%'"
                    End If
                    dtList = LabResultBLL.GetDoctorMulti(SQLWhere, HttpContext.Current.Session("HoCode"))
                    If dtList.Rows.Count > 0 Then
                        sBuilderHTML.AppendLine("<Ul>")
                    End If
                    For Each row As DataRow In dtList.Rows
                        ' Each item calls InsertDoctor with the name and code. The label
                        ' highlights the filter as typed, without trimming.
                        sBuilderHTML.AppendLine("<li><a href=""javascript:InsertDoctor('" & ScriptArgument(row("DOC_NAME")) & "','" & ScriptArgument(row("DO_CODE")) & "');"">" & _
                                                HighlightFilter(row("DOC_NAME").ToString, paramData("sFilter").ToString) & "</a></li>")
                    Next
                    If dtList.Rows.Count > 0 Then
                        sBuilderHTML.AppendLine("</Ul>")
                    Else
                        sBuilderHTML.AppendLine("<Ul>")
                        sBuilderHTML.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                        sBuilderHTML.AppendLine("</Ul>")
                    End If
                Case "TEST"
                    If paramData("sFilter").Trim.Length > 0 Then
                        SQLWhere = " upper(VW_PRODESCRIPTION.PDC_DESC) like '%" & paramData("sFilter").Trim.ToUpper.Replace("'", "''") & "%'"
                    End If
                    ' GetLabTest does not filter by hoCode, so the list is not limited to the
                    ' hospital.
                    dtList = LabResultBLL.GetLabTest(SQLWhere, HttpContext.Current.Session("HoCode"))
                    If dtList.Rows.Count > 0 Then
                        sBuilderHTML.AppendLine("<Ul>")
                    End If
                    For Each row As DataRow In dtList.Rows
                        ' The pd_code lookup works because DataRow column names are matched
                        ' case-insensitively when they are unique, so it reads PD_CODE.
                        sBuilderHTML.AppendLine("<li><a href=""javascript:InsertLabTest('" & ScriptArgument(row("PDC_DESC")) & "','" & ScriptArgument(row("pd_code")) & "');"">" & _
                                                HighlightFilter(row("PDC_DESC").ToString, paramData("sFilter").ToString) & "</a></li>")
                    Next
                    If dtList.Rows.Count > 0 Then
                        sBuilderHTML.AppendLine("</Ul>")
                    Else
                        sBuilderHTML.AppendLine("<Ul>")
                        sBuilderHTML.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                        sBuilderHTML.AppendLine("</Ul>")
                    End If


                Case "INSURANCE"
                    ' The insurance filter is passed as a bound parameter without trimming or
                    ' quote doubling.
                    dtList = InsCoBLL.GetInsurance(paramData("sFilter"))


                    If dtList.Rows.Count > 0 Then
                        sBuilderHTML.AppendLine("<Ul>")
                    End If
                    For Each row As DataRow In dtList.Rows
                        sBuilderHTML.AppendLine("<li><a href=""javascript:InsertInsCompany('" & ScriptArgument(row("NAME")) & "','" & ScriptArgument(row("CODE")) & "','" & ScriptArgument(row("TYPE")) & "');"">" & _
                                                HighlightFilter(row("NAME").ToString, paramData("sFilter").ToString) & "</a></li>")
                    Next
                    If dtList.Rows.Count > 0 Then
                        sBuilderHTML.AppendLine("</Ul>")
                    Else
                        sBuilderHTML.AppendLine("<Ul>")
                        sBuilderHTML.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                        sBuilderHTML.AppendLine("</Ul>")
                    End If
                Case "CUSTOMER"
                    If paramData("sFilter").Trim.Length > 0 Then
                        ' This follows the DOCTOR pattern: the filter is upper-cased and quotes
                        ' are doubled for GetCustomerMulti, which limits customers to the
                        ' session's hospital.
                        SQLWhere = " upper(CUSTOMER.CUC_NAME) like '%" & paramData("sFilter").Trim.ToUpper.Replace("'", "''") & "%'"
                    End If
                    dtList = LabResultBLL.GetCustomerMulti(SQLWhere, HttpContext.Current.Session("HoCode"))
                    If dtList.Rows.Count > 0 Then
                        sBuilderHTML.AppendLine("<Ul>")
                    End If
                    For Each row As DataRow In dtList.Rows
                        sBuilderHTML.AppendLine("<li><a href=""javascript:InsertCustomer('" & ScriptArgument(row("CUC_NAME")) & "','" & ScriptArgument(row("CU_CODE")) & "');"">" & _
                                                HighlightFilter(row("CUC_NAME").ToString, paramData("sFilter").ToString) & "</a></li>")
                    Next
                    If dtList.Rows.Count > 0 Then
                        sBuilderHTML.AppendLine("</Ul>")
                    Else
                        sBuilderHTML.AppendLine("<Ul>")
                        sBuilderHTML.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                        sBuilderHTML.AppendLine("</Ul>")
                    End If


                Case "TECHNICIAN"
                    ' An empty code means any technician, so only the trimmed name filter applies.
                    dtList = LabResultBLL.GetLabTechnician(paramData("sFilter").Trim, "")
                    If dtList.Rows.Count > 0 Then
                        sBuilderHTML.AppendLine("<Ul>")
                        For Each row As DataRow In dtList.Rows
                            ' paramData ctrl is passed back unchanged as InsertTechnicians' third
                            ' argument.
                            sBuilderHTML.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertTechnicians('" & ScriptArgument(row("LTC_DESC")) & "','" & ScriptArgument(row("LT_CODE")) & "','" & ScriptArgument(paramData("ctrl")) & "');"">" & _
                                              HighlightFilter(row("LTC_DESC").ToString, paramData("sFilter").Trim) & "</a></li>")
                        Next
                        sBuilderHTML.AppendLine("</Ul>")
                    Else
                        sBuilderHTML.AppendLine("<Ul>")
                        sBuilderHTML.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                        sBuilderHTML.AppendLine("</Ul>")
                    End If
            End Select
            Return sBuilderHTML.ToString
        Catch ex As Exception
            ' As in the other methods, failures are logged and answered with "Error Happens".
            Dim GenFun As New GenFunction
            GenFun.AddToLogFile("Failed to LoadAjax :" & ex.Message, "", "")

            Return "Error Happens"
        End Try
    End Function


    ''' <summary>
    ''' The method blocks or unblocks printing and answers "T" or "F".
    ''' </summary>
    <WebMethod()> _
    Public Shared Function SavePrintBlock(ByVal paramData As Dictionary(Of String, String)) As String
        Dim LabResultBLL As New Cylaza.Mediware.CAS.Domain.LabResultBLL
        Dim GenFun As New GenFunction


        Try

            ' CheckSession redirects to the sign-in page and ends the response when the session
            ' lacks UserCode or HoCode, so nothing is saved.
            GenFun.CheckSession()

            ' Mode "B" blocks and any other mode unblocks; chkAll "Y" widens the action to every
            ' result of the bill. The user is taken from the session, not from paramData. An
            ' unblock on a result that was not blocked changes no row, so the reply is "F".
            If LabResultBLL.SaveUpdateBlockPrint(paramData("Pd_CODE"), paramData("BmcSlno"), paramData("BmcCnt"), paramData("testPD_CODE"), paramData("PtNo"), paramData("chkAll"), HttpContext.Current.Session("UserCode"), paramData("Reason"), paramData("Mode"), paramData("Dblveri"), paramData("FromVerification")) = True Then

                Return "T"
            Else
                Return "F"
            End If
        Catch ex As Exception
            GenFun.AddToLogFile("Failed to SavePrintBlock :" & ex.Message, "", "")


            Return "F"
        End Try
    End Function

End Class
