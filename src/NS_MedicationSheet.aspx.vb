Imports Cylaza.Mediware.CAS.Domain
Imports System.Web
Imports System.Web.UI
Imports System.IO
Imports Cylaza.Mediware.CAS.Core

Partial Class NS_MedicationSheet
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Runs on every request for the page, but the sheet is built only on the first one. A
    ''' ScheduleType of "N" selects the 12-hour variant, which has no status banners and no omit
    ''' list; any other value, including a missing one, selects LoadMedicationSheet.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A postback skips this block entirely, so nothing here rebuilds divMedication. Any
        ' control that must refresh on postback has to be handled outside this check.
        If Not IsPostBack Then
            ' Request(...) looks through the query string, form, cookies and server variables in
            ' turn. A missing key yields Nothing, which does not equal "N", so the default branch
            ' runs.
            If Request("ScheduleType") = "N" Then
                LoadMedicationSheetWithoutTime()
            Else
                LoadMedicationSheet()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a reduced sheet from the IpNo and Docode request values, with no hospital or patient
    ''' header. It writes three sections in a fixed order: once-only, SOS, then regular. Both grids
    ''' group rows by IT_CODE alone, give each date a single cell, and show only given doses on a
    ''' 12-hour clock.
    ''' </summary>
    Private Sub LoadMedicationSheetOld()
        Dim objMedicationSheetBLL As New MedicationSheetBLL
        Dim gen As New GenFunction

        Dim sb As New System.Text.StringBuilder

        Dim drImage As DataRow
        Dim Itcode As String = ""

        Dim dt As DataTable
        Dim Dates As [String]()
        Dim colCount As Integer
        Dim dtSchedule As DataTable

        Dim Times As [String]()

        Try
            sb.Append("")

            ' The tests and lookups below read PTC_ONCEONLY, PDC_SOS, PTD_DATETIME, PTD_GIVENTIME,
            ' IT_CODE, ITC_DESC, DOC_NAME and GIVUSER. If the returned table lacks any of them, an
            ' exception is raised and handled by the Catch at the end.
            dt = objMedicationSheetBLL.LoadMedicationSheet(Request("IpNo"), Request("Docode"), "")

            ' An empty schedule stops here with a short notice. This also means every later
            ' section can assume dt has at least one row.
            If dt.Rows.Count = 0 Then
                sb.AppendLine("<div id='divNoData'>No Drug Scheduled.</div>")
                divMedication.InnerHtml = sb.ToString

                Exit Sub
            End If

            ' Once-only doses are listed flat, one table row per dose, rather than in a
            ' date-by-time grid. A row whose PTC_ONCEONLY is null or any value other than 'Y' is
            ' left out of this table.
            If dt.Select("PTC_ONCEONLY='Y'").Count > 0 Then

                sb.AppendLine("<span class='MainTitle'>ONCE ONLY DRUGS</span>")

                sb.AppendLine("<table class='CommonTable TableData FS11 TableDataHover'  cellspacing='0' cellpadding='0'style='width:100%'>")
                sb.AppendLine("<thead><tr>  <th>Date</th>")
                sb.AppendLine("<th>Time</th>")
                sb.AppendLine("<th>Drug</th>")
                sb.AppendLine("<th>Name of Doctor</th>")
                sb.AppendLine("<th>Sign. of Doctor</th>")
                sb.AppendLine("<th>Name of Nurse</th>")
                sb.AppendLine("<th>Sign. of Nurse</th>")
                sb.AppendLine("<th>Name of cross checked Nurse</th>")
                sb.AppendLine("</tr></thead>")
                ' The same filter is evaluated again here, so the loop walks the matching rows in
                ' the order DataTable.Select returns them.
                For Each drpdf As DataRow In dt.Select("PTC_ONCEONLY='Y'")
                    sb.AppendLine("<tr><td class='TableData'>")
                    ' The Date column shows when the dose was given, not when it was scheduled. A
                    ' dose not yet given leaves the cell empty.
                    If Not IsDBNull(drpdf("PTD_GIVENTIME")) Then

                        sb.AppendLine(gen.GetDateString(CDate(drpdf("PTD_GIVENTIME")), "dd/MM/yyyy"))
                    End If
                    sb.AppendLine("</td>")
                    ' The Time column holds the scheduled PTD_DATETIME on a 24-hour clock. So a
                    ' dose scheduled for 21:00 but given the next morning shows the next day's
                    ' date next to 21:00.
                    sb.AppendLine("<td class='TableData'>" & CDate(drpdf("PTD_DATETIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) & "</td>")
                    sb.AppendLine("<td class='TableData'>" & drpdf("ITC_DESC") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & drpdf("DOC_NAME") & "</td>")
                    ' The doctor-signature cell, and the two nurse cells further on, are emitted
                    ' with no content.
                    sb.AppendLine("<td class='TableData'></td>")

                    sb.AppendLine("<td class='TableData'>" & drpdf("GIVUSER") & "</td>")
                    'Nurse sign
                    sb.AppendLine("<td class='TableData'></td>")
                    sb.AppendLine("<td class='TableData'></td>")
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("</table>")
            End If


            ' The Count guard is needed because CopyToDataTable throws InvalidOperationException
            ' when it gets an empty sequence of rows.
            If dt.Select("PDC_SOS='Y'").Count > 0 Then
                dtSchedule = dt.Select("PDC_SOS='Y'").CopyToDataTable()

                sb.AppendLine("<span class='MainTitle'>SOS DRUGS</span>")
                ' Rows are grouped by comparing each row with the previous one only. A grid is
                ' drawn each time IT_CODE changes, so one item's rows have to arrive together to
                ' produce a single grid.
                For Each dr In dtSchedule.Rows
                    ' Itcode begins as "" and is not reset between the SOS and regular loops. Each
                    ' comparison therefore starts from the last item code seen.
                    If Itcode <> dr("IT_CODE") Then
                        Itcode = dr("IT_CODE")
                        ' Dates holds the distinct day strings of this item, in the order they
                        ' first appear, with no sort applied. For example, rows on day A at 20:00,
                        ' day B at 08:00 and day A at 08:00 give the columns [A, B].
                        Dates = dtSchedule.Select("IT_CODE='" & dr("IT_CODE") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        colCount = Dates.Length
                        ' Times holds the distinct times of day across all dates of the item, so
                        ' every date column shares the same set of time rows. Rows at 08:00 on day
                        ' A and at 20:00 on day B produce two time rows, each with one empty cell.
                        Times = dtSchedule.Select("IT_CODE='" & dr("IT_CODE") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        ' If a time string cannot be parsed, the comparer throws during
                        ' Array.Sort. The exception surfaces as an InvalidOperationException,
                        ' reaches the Catch, and the whole sheet is lost.
                        Array.Sort(Times, AddressOf CompareClockTimes)
                        sb.AppendLine("<div id='divMedicine'>")
                        sb.AppendLine("<div id='divScheduleDet' class='MedLeftDiv'>")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover'>")
                        sb.AppendLine("<tr><td colspan='2'>" & dr("ITC_DESC") & "</td></tr>")
                        sb.AppendLine("<tr><th>Dosage</th>")
                        sb.AppendLine("<th>Route</th></tr>")
                        sb.AppendLine("<tr><td>" & dr("PDC_DOSAGE") & "</td>")
                        sb.AppendLine("<td>" & dr("MR_DESC") & "</td></tr>")
                        sb.AppendLine("<tr><th>Date</th>")
                        sb.AppendLine("<th>Dr. Name</th></tr>")
                        ' The start date is the PTD_DATETIME of the first row Select returns for
                        ' this item, shown as dd/MM. It is not computed as the earliest date.
                        sb.AppendLine("<tr><td>" + gen.GetDateString(CDate(dtSchedule.Select("IT_CODE='" + Itcode + "'").FirstOrDefault()("PTD_DATETIME")), "dd/MM") + "</td>")
                        sb.AppendLine("<td>" & dr("DOC_NAME") & "</td></tr>")
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")


                        sb.AppendLine("<div id='divMedicine' >")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover'>")
                        sb.AppendLine("<tr><th></th>")
                        ' The colspan equals the number of dates, because in this method each date
                        ' has exactly one cell per time row.
                        sb.AppendLine("<th colspan='" & colCount & "'>Date</th></tr>")
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td></td>")
                        Dim scheduleDate As DateTime
                        ' Each day string is parsed back to a DateTime with the same dd/MM/yyyy
                        ' pattern it was built with, then shortened to dd/MM for the header.
                        ' scheduleDate is only a holder for the parsed value.
                        For logIndex = 0 To Dates.Length - 1 Step 1
                            gen.ConvertToDate(Dates(logIndex), scheduleDate, "dd/MM/yyyy")
                            sb.AppendLine("<td class='TableData' style='font-weight:bold;'>" & gen.GetDateString(scheduleDate, "dd/MM") & "</td>")
                        Next
                        sb.AppendLine("</tr>")
                        sb.AppendLine("<tr><th>Time</th>")
                        sb.AppendLine("<th colspan='" & colCount & "'>Given By</th></tr>")
                        ' The grid has one row per distinct time and one cell per date. A cell
                        ' whose date and time have no matching dose stays empty.
                        For Xlog = 0 To Times.Length - 1 Step 1
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData'>" + Times(Xlog) + "</td>")
                            For logIndex = 0 To Dates.Length - 1 Step 1
                                ' Every cell scans the item's rows again and matches on both the
                                ' day string and the hh:mm tt string, so matching is to the
                                ' minute. FirstOrDefault returns Nothing when no dose falls in the
                                ' slot, and the first row when two doses share the same minute.
                                drImage = dtSchedule.Select("IT_CODE='" + Itcode + "'").Where(
                                    Function(row) (CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) = Dates(logIndex)) And (CDate(row("PTD_DATETIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) = Times(Xlog))).FirstOrDefault()

                                sb.AppendLine("<td class='TableData'>")
                                If Not IsNothing(drImage) Then
                                    ' In this method only given doses are written. Refused or
                                    ' omitted slots look the same as empty slots.
                                    If Not IsDBNull(drImage("PTD_GIVENTIME")) Then
                                        sb.AppendLine("" & drImage("GIVUSER").ToString + " (")
                                        sb.AppendLine(CDate(drImage("PTD_GIVENTIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) & ") ")

                                    End If
                                End If
                                sb.AppendLine("</td>")
                            Next
                            sb.AppendLine("</tr>")
                        Next
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")

                        sb.AppendLine("</div>")
                    End If
                Next
            End If

            ' Regular rows are those with both flags set to 'N'. A row flagged 'Y' for both SOS
            ' and once-only appears in both of those sections, while a row with a null flag
            ' matches neither filter and appears nowhere.
            If dt.Select("PDC_SOS='N' AND PTC_ONCEONLY='N'").Count > 0 Then
                dtSchedule = dt.Select("PDC_SOS='N' AND PTC_ONCEONLY='N'").CopyToDataTable()
                sb.AppendLine("<span class='MainTitle'>REGULAR PRESCRIPTION</span>")
                For Each dr In dtSchedule.Rows
                    If Itcode <> dr("IT_CODE") Then
                        Itcode = dr("IT_CODE")
                        Dates = dtSchedule.Select("IT_CODE='" & dr("IT_CODE") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        colCount = Dates.Length
                        Times = dtSchedule.Select("IT_CODE='" & dr("IT_CODE") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        Array.Sort(Times, AddressOf CompareClockTimes)
                        sb.AppendLine("<div class='Clear'> </div>")
                        sb.AppendLine("<div id='divMedicine'>")

                        sb.AppendLine("<div id='divScheduleDet' class='MedLeftDiv'>")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%'>")
                        sb.AppendLine("<tr><td colspan='2' class='Medicine'>" & dr("ITC_DESC") & "</td></tr>")
                        sb.AppendLine("<tr><th>Dosage</th>")
                        sb.AppendLine("<th>Route</th></tr>")
                        sb.AppendLine("<tr><td>" & dr("PDC_DOSAGE") & "</td>")
                        sb.AppendLine("<td>" & dr("MR_DESC") & "</td></tr>")
                        sb.AppendLine("<tr><th>Date</th>")
                        sb.AppendLine("<th>Dr.Name</th></tr>")
                        sb.AppendLine("<tr><td>" + gen.GetDateString(CDate(dtSchedule.Select("IT_CODE='" + Itcode + "'").FirstOrDefault()("PTD_DATETIME")), "dd/MM") + "</td>")
                        sb.AppendLine("<td>" & dr("DOC_NAME") & "</td></tr>")
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")

                        sb.AppendLine("<div  class='MedRightDiv'>")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%'>")
                        sb.AppendLine("<tr><th></th>")
                        sb.AppendLine("<th colspan='" & colCount & "'>Date</th></tr>")
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td></td>")
                        Dim scheduleDate As DateTime
                        For logIndex = 0 To Dates.Length - 1 Step 1
                            gen.ConvertToDate(Dates(logIndex), scheduleDate, "dd/MM/yyyy")
                            sb.AppendLine("<td class='TableData' style='font-weight:bold;'>" & gen.GetDateString(scheduleDate, "dd/MM") & "</td>")
                        Next
                        sb.AppendLine("</tr>")
                        sb.AppendLine("<tr><th>Time</th>")
                        sb.AppendLine("<th colspan='" & colCount & "'>Given By</th></tr>")
                        For Xlog = 0 To Times.Length - 1 Step 1
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData'>" + Times(Xlog) + "</td>")


                            For logIndex = 0 To Dates.Length - 1 Step 1
                                drImage = dtSchedule.Select("IT_CODE='" + Itcode + "'").Where(
                                    Function(row) (CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) = Dates(logIndex)) And (CDate(row("PTD_DATETIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) = Times(Xlog))).FirstOrDefault()

                                sb.AppendLine("<td class='TableData'>")
                                If Not IsNothing(drImage) Then
                                    If Not IsDBNull(drImage("PTD_GIVENTIME")) Then
                                        ' A test dose is prefixed to the giver's name, for example
                                        ' "(TestDose-remark)". The remark is HTML-encoded before
                                        ' it goes into the markup.
                                        If Not IsDBNull(drImage("ISTESTDOSE")) Then
                                            If drImage("ISTESTDOSE") = "Y" Then
                                                sb.AppendLine("(TestDose")
                                                If Not IsDBNull(drImage("PTC_TESTDOSEREMARK")) Then
                                                    sb.AppendLine("-" & HttpUtility.HtmlEncode(drImage("PTC_TESTDOSEREMARK").ToString) & ")")
                                                Else
                                                    sb.AppendLine(")")
                                                End If
                                            End If
                                        End If
                                        sb.AppendLine("" & drImage("GIVUSER").ToString + " (")
                                        sb.AppendLine(CDate(drImage("PTD_GIVENTIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) & ") ")

                                    End If
                                End If
                                sb.AppendLine("</td>")
                            Next
                            sb.AppendLine("</tr>")
                        Next
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")

                        sb.AppendLine("</div>")
                    End If
                Next
                sb.AppendLine("<div class='Clear'> </div>")

                sb.AppendLine("<div id='divMedicine'></div>")
            End If
            ' The builder is assigned to the div only after the whole sheet is built. An exception
            ' part-way through therefore leaves divMedication unchanged.
            divMedication.InnerHtml = sb.ToString
        Catch ex As Exception
            ' The log line records the running method's name, the message and the raw URL. The
            ' full exception is also passed on to AddToLogFile.
            gen.AddToLogFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl), ex, "", "")
            ' The user sees a generic message, through a ShowError client function that is
            ' expected to exist on the page.
            RunScript("ShowError('Error','Failed to Load Medication Sheet.');")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the full sheet. It first resolves the admission number, then writes the hospital
    ''' header and the patient block. Next come the once-only table, the SOS grids and the regular
    ''' grids, each with status banners from the business layer, followed by the cross-check
    ''' footnote and legend. Finally it binds the omitted-dose repeater.
    ''' </summary>
    Private Sub LoadMedicationSheet()
        Dim objMedicationSheetBLL As New MedicationSheetBLL
        Dim gen As New GenFunction
        Dim dtHospital As DataTable
        Dim objHospital As HospitalBLL
        Dim objHospitalSettings As HospitalSettingsDto

        Dim sb As New System.Text.StringBuilder
        Dim drImage As DataRow
        Dim dtInpatientAdmissonDetails As DataTable
        Dim objIpBll As New InPatientBLL

        Dim dt As DataTable
        Dim objsettings As SettingsBLL
        ' CrossCheckNeeded is shared by the SOS and regular loops. Once any grid needs double
        ' verification it stays True, and it is read only after the regular section to decide on
        ' the footnote.
        Dim CrossCheckNeeded As Boolean = False
        Dim Dates As [String]()
        Dim colCount As Integer
        Dim dtSchedule As DataTable
        Dim dtDrugs As DataTable
        Dim Times As [String]()
        ' Itcode, Docode and Slno together hold the key of the group currently being drawn. They
        ' are compared with each incoming row to detect the start of a new group.
        Dim Itcode As String = ""
        Dim Docode As String = ""
        objHospital = New HospitalBLL
        Dim HospitalName, Slno As String
        Dim HospitalAddress As String = ""
        Dim IpNo As String
        Dim DateOrder, DateOrderSlno, StrDateorder As String
        Slno = ""
        objsettings = New SettingsBLL
        Try

            sb.Append("")
            ' ---search by PT_Number when IP Number is empty    
            IpNo = Request("IpNo")
            ' In VB string comparison Nothing equals "", so a missing IpNo parameter also takes
            ' this path. The admission number is taken from the first row GetPatientAdmissonsList
            ' returns for Pt_no.
            If IpNo = "" Then
                dtInpatientAdmissonDetails = objIpBll.GetPatientAdmissonsList(Request("Pt_no"))
                If dtInpatientAdmissonDetails.Rows.Count > 0 Then
                    IpNo = dtInpatientAdmissonDetails.Rows(0)("ip_no")
                End If
                dtInpatientAdmissonDetails.Clear()
            End If

            ' Settings are loaded before the admission check because AutoDrugSChedule, read in the
            ' regular section, decides between the Continue and Completed banners.
            objHospitalSettings = objsettings.GetHospitalSettings()
            ' With no admission there is nothing to show. The error is registered and the method
            ' returns without touching divMedication.
            If IpNo = "" Then
                RunScript("ShowError('Error','No Admission Found');")
                Exit Sub
            End If

            dtHospital = objHospital.RetrieveAsDt()
            ' The header reads the first hospital row. An empty result throws, which sends the
            ' request to the Catch and its generic error.
            HospitalName = dtHospital.Rows(0)("HospitalName")

            If (Not IsDBNull(dtHospital.Rows(0)("HospitalAddress1"))) Then
                HospitalAddress = dtHospital.Rows(0)("HospitalAddress1")
            End If
            If (Not IsDBNull(dtHospital.Rows(0)("HospitalAddress2"))) Then
                If HospitalAddress.Trim.Length > 0 Then
                    HospitalAddress = HospitalAddress & ", " & dtHospital.Rows(0)("HospitalAddress2")
                Else
                    HospitalAddress = dtHospital.Rows(0)("HospitalAddress2")
                End If
            End If
            If (Not IsDBNull(dtHospital.Rows(0)("HospitalAddress3"))) Then
                If HospitalAddress.Trim.Length > 0 Then
                    HospitalAddress = HospitalAddress & ", " & dtHospital.Rows(0)("HospitalAddress3")
                Else
                    HospitalAddress = dtHospital.Rows(0)("HospitalAddress3")
                End If
            End If
            If (Not IsDBNull(dtHospital.Rows(0)("HospitalAddress4"))) Then
                If HospitalAddress.Trim.Length > 0 Then
                    HospitalAddress = HospitalAddress & ", " & dtHospital.Rows(0)("HospitalAddress4")
                Else
                    HospitalAddress = dtHospital.Rows(0)("HospitalAddress4")
                End If
            End If

            ' The phone number goes on a new line via <br/>. When no address came before it, the
            ' label becomes "Phone:" without the space. Because that text is not empty, a
            ' following email is then appended with ", Email : ".
            If (Not IsDBNull(dtHospital.Rows(0)("HospitalPhone"))) Then
                If HospitalAddress.Trim.Length > 0 Then
                    HospitalAddress = HospitalAddress & "<br/>Phone : " & dtHospital.Rows(0)("HospitalPhone")
                Else
                    HospitalAddress = "<br/>Phone: " & dtHospital.Rows(0)("HospitalPhone")
                End If
            End If

            ' Putting it together, address "A", phone "P" and email "E" give "A<br/>Phone : P,
            ' Email : E". An email on its own gives "Email : E".
            If (Not IsDBNull(dtHospital.Rows(0)("HospitalEmail"))) Then
                If HospitalAddress.Trim.Length > 0 Then
                    HospitalAddress = HospitalAddress & ", Email : " & dtHospital.Rows(0)("HospitalEmail")
                Else
                    HospitalAddress = "Email : " & dtHospital.Rows(0)("HospitalEmail")

                End If
            End If

            sb.Append("<table width='100%' border='0' cellspacing='0' cellpadding='0'>")
            sb.Append("<tbody><tr>")
            sb.Append("<td style='text-align:center;'>")
            sb.Append("<img alt=''  src='../img/HospitalLogo.png' class='clsMedsheetLogo'  data-logo='[DEMO HOSPITAL]'>")

            sb.Append(" <h1 style='font-size:20px;'> " & HospitalName & "</h1> ")
            sb.Append(" <span style='font-size:14px;'>" & HospitalAddress & "</span></td>")
            sb.Append("</tr>")
            sb.Append("</tbody></table>")
            ' Patient info
            sb.AppendLine(" <table width='100%' border='0' class='HeadStyle' cellspacing='0' cellpadding='1' style='margin-top:10px;border-collapse:collapse;'>")
            sb.AppendLine(" <tr style='border-bottom:1px solid;'> <td class='HeadStyle' style='text-align:center'>Medication Details</td>")
            sb.AppendLine(" </tr> <tr><td></td></tr> </table>")
            ' GenarateIpPatientInfo returns Nothing when it fails. AppendLine(Nothing) adds just a
            ' line break, so the sheet carries on without the patient block.
            sb.AppendLine(GenarateIpPatientInfo())
            ' Only the resolved admission number is passed here. The other two arguments are
            ' empty, unlike the variant that forwards Docode.
            dt = objMedicationSheetBLL.LoadMedicationSheet(IpNo, "", "")

            ' The omit list is hidden as well, because the binding code at the end is never
            ' reached on this early return.
            If dt.Rows.Count = 0 Then
                sb.AppendLine("<div id='divNoData'>No Drug Scheduled.</div>")
                DivOmitList.Visible = False
                divMedication.InnerHtml = sb.ToString
                Exit Sub
            End If

            ' Once-only doses are again one table row each. Here, though, the Date column also
            ' accepts refused and omitted times, and each dose can be followed by status banner
            ' rows.
            If dt.Select("PTC_ONCEONLY='Y'").Count > 0 Then

                sb.AppendLine("<span class='MainTitle'>ONCE ONLY DRUGS</span>")

                sb.AppendLine("<table class='TableData FS11 TableDataHover CommonTable' cellspacing='0' cellpadding='0' style='width:100%'>")
                sb.AppendLine("<thead><tr><th>Date</th>")
                sb.AppendLine("<th>Time</th>")
                sb.AppendLine("<th>Drug</th>")
                sb.AppendLine("<th>Name of Doctor</th>")
                sb.AppendLine("<th>Sign. of Doctor</th>")
                sb.AppendLine("<th>Name of Nurse</th>")
                sb.AppendLine("<th>Sign. of Nurse</th>")
                sb.AppendLine("<th>Name of cross checked Nurse*</th>")
                sb.AppendLine("</tr></thead> ")

                For Each drpdf As DataRow In dt.Select("PTC_ONCEONLY='Y'")
                    sb.AppendLine("<tr><td class='TableData'>")
                    ' The date comes from the first of given, rejected or omitted time that is not
                    ' null, checked in that order. A dose with none of them leaves the cell empty.
                    If Not IsDBNull(drpdf("PTD_GIVENTIME")) Then
                        sb.AppendLine(gen.GetDateString(CDate(drpdf("PTD_GIVENTIME")), "dd/MM/yyyy"))
                    ElseIf Not IsDBNull(drpdf("PTD_REJECTEDTIME")) Then
                        sb.AppendLine(gen.GetDateString(CDate(drpdf("PTD_REJECTEDTIME")), "dd/MM/yyyy"))
                    ElseIf Not IsDBNull(drpdf("PTD_OMITTIME")) Then
                        sb.AppendLine(gen.GetDateString(CDate(drpdf("PTD_OMITTIME")), "dd/MM/yyyy"))
                    End If
                    sb.AppendLine("</td>")
                    sb.AppendLine("<td class='TableData'>" & CDate(drpdf("PTD_DATETIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) & "</td>")
                    ' BROUGHTDRUG = 'Y' adds a small BD badge after the drug name. IIf evaluates
                    ' both of its branches before picking one.
                    sb.AppendLine("<td class='TableData'>" & drpdf("ITC_DESC") & IIf(drpdf("BROUGHTDRUG") = "Y", " <span title='Brought Drug' class='ClsBD'>BD</span>", "") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & drpdf("DOC_NAME") & "</td>")
                    sb.AppendLine("<td class='TableData'></td>")

                    Dim givenText As String = ""
                    ' AndAlso keeps the comparison with "Y" from running when ISTESTDOSE is null.
                    If Not IsDBNull(drpdf("ISTESTDOSE")) AndAlso drpdf("ISTESTDOSE") = "Y" Then
                        givenText = "(TestDose"
                        If Not IsDBNull(drpdf("PTC_TESTDOSEREMARK")) Then
                            givenText = givenText & " -" & HttpUtility.HtmlEncode(drpdf("PTC_TESTDOSEREMARK").ToString) & ")"
                        Else
                            givenText = givenText & ")"
                        End If
                    End If

                    ' When GIVUSER is present, the cell gets a tick icon, then any test-dose
                    ' prefix, then the user. A test dose with remark r, given by u, becomes icon +
                    ' "(TestDose -r)u".
                    givenText = IIf(Not IsDBNull(drpdf("GIVUSER")), "<img src='../Img/Approved.png' style='width: 12px; height: 12px;' title='Given'/>" & givenText & drpdf("GIVUSER"), (givenText & drpdf("GIVUSER")))

                    ' The refused and omit branches are reached only when givenText is empty. That
                    ' requires both no GIVUSER and no test-dose flag, so a flagged test dose that
                    ' was never given shows just "(TestDose...)".
                    If givenText <> String.Empty Then

                        sb.AppendLine("<td class='TableData'>" & givenText & "</td>")

                    ElseIf Not IsDBNull(drpdf("RejectTime")) Or Not IsDBNull(drpdf("RejectUser")) Then
                        ' The refused time is inserted with VB's default string conversion, not
                        ' the HH:mm pattern used elsewhere. The remark is HTML-encoded.
                        sb.AppendLine("<td class='TableData'>" & "<img src='../Img/delete.png' style='width: 12px; height: 12px;' title='Refused'/>" & drpdf("RejectUser") & " (" & drpdf("RejectTime") & ")")
                        If Not IsDBNull(drpdf("RejectRemarks")) Then
                            sb.AppendLine("-" & HttpUtility.HtmlEncode(drpdf("RejectRemarks").ToString) & "")
                        End If
                        sb.AppendLine("</td>")
                    ElseIf Not IsDBNull(drpdf("OMITTIME")) Or Not IsDBNull(drpdf("OMITUSER")) Then
                        ' The omit reason RMC_DESC is appended as is, after a dash.
                        sb.AppendLine("<td class='TableData'>" & "<img src='../Img/OMIT.png' style='width: 12px; height: 12px;' title='OMIT'/>" & drpdf("OMITUSER") & " (" & drpdf("OMITTIME") & ")")
                        If Not IsDBNull(drpdf("RMC_DESC")) Then
                            sb.AppendLine("-" & drpdf("RMC_DESC") & "")
                        End If
                        sb.AppendLine("</td>")
                    Else
                        sb.AppendLine("<td class='TableData'></td>")
                    End If

                    'Nurse sign
                    sb.AppendLine("<td class='TableData'></td>")
                    ' The cross-check column shows the verifying user and the time in HH:mm, and
                    ' only when PTD_DOUBLEVERIFIEDTIME is not null.
                    sb.AppendLine("<td style='color: red;' class='TableData'>")

                    If Not IsDBNull(drpdf("PTD_DOUBLEVERIFIEDTIME")) Then
                        sb.AppendLine(drpdf("PTC_DOUBLEVERIFIEDUSER").ToString + " (")
                        sb.AppendLine(CDate(drpdf("PTD_DOUBLEVERIFIEDTIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) & ") ")
                    End If
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")

                    ' The status is looked up by IP_NO, DO_CODE, IT_CODE and PDC_SLNO for every
                    ' once-only dose. Banner rows go into the same table directly under the dose
                    ' and span three of its eight columns.
                    dtSchedule = objMedicationSheetBLL.GetLastStatusForPrescribedMedicine(drpdf("IP_NO"), drpdf("DO_CODE"), drpdf("IT_CODE"), drpdf("PDC_SLNO"))
                    If dtSchedule.Rows.Count > 0 Then
                        Dim bValue As Boolean = False
                        ' In this section the completion-status fallback runs when a status row
                        ' exists but its AdvStatus is null. When the lookup returns no rows at
                        ' all, the dose gets no banner.
                        If Not IsDBNull(dtSchedule.Rows(0)("AdvStatus")) Then
                            ' AdvStatus codes map to banners as follows: "1" Stopped, "2"
                            ' Continue, "3" Stop After Course, "4" Stat & Continue, "5" Stat. Only
                            ' "1" adds the discontinued date, the user and the HTML-encoded
                            ' reason.
                            If dtSchedule.Rows(0)("AdvStatus") = "1" Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<th colspan='3' style='background-color: #FE2E2E;' class='Medicine'>Stopped</th>")
                                bValue = True
                                sb.AppendLine("</tr>")
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<th colspan='3' style='background-color: #c7bfbf;font-size: 11px;' class='StoppedMedicine'>" & "Discontinued date: " & dtSchedule.Rows(0)("discontdate").ToString() & "<br />" & "Discontinued by : " & dtSchedule.Rows(0)("USERNAME").ToString() & "")
                                sb.AppendLine("<br /><u>Discontinued reason</u> <br />" & HttpUtility.HtmlEncode(dtSchedule.Rows(0)("IMC_DISCONTINUEDREASON").ToString()) & "</th>")
                                sb.AppendLine("</tr>")

                            ElseIf dtSchedule.Rows(0)("AdvStatus") = "2" Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<th colspan='3' style='background-color: #52936E;;' class='Medicine'>Continue</th>")
                                bValue = True
                                sb.AppendLine("</tr>")

                            ElseIf dtSchedule.Rows(0)("AdvStatus") = "3" Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<th colspan='3' style='background-color: #DE6B45;' class='Medicine'>Stop After Course</th>")
                                bValue = True
                                sb.AppendLine("</tr>")
                            ElseIf dtSchedule.Rows(0)("AdvStatus") = "4" Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<th colspan='3' style='background-color: #4A65BF;' class='Medicine'>Stat & Continue</th>")
                                bValue = True
                                sb.AppendLine("</tr>")
                            ElseIf dtSchedule.Rows(0)("AdvStatus") = "5" Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<th colspan='3' style='background-color: #9F4ABF;' class='Medicine'>Stat</th>")
                                bValue = True
                                sb.AppendLine("</tr>")
                            End If
                            ' bValue is True only for codes 1 to 5. For those, the prescription
                            ' date and doctor are added underneath; any other code adds no rows.
                            If bValue = True Then
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<th>Date</th>")
                                sb.AppendLine("<th>Dr.Name</th>")
                                sb.AppendLine("</tr>")
                                sb.AppendLine("<tr>")
                                sb.AppendLine("<td>" & dtSchedule.Rows(0)("PrescDate") & "</td>")
                                sb.AppendLine("<td>" & dtSchedule.Rows(0)("docName") & "</td>")
                                sb.AppendLine("</tr>")
                            End If
                        Else
                            ' The fallback looks up the schedule by IP_NO, PDC_SLNO and IT_CODE.
                            ' Only PDC_COMPLETED = "S" produces a banner, Stopped with the same
                            ' discontinuation details; other values add nothing.
                            dtSchedule = objMedicationSheetBLL.GetDrugschedulestatus(drpdf("IP_NO"), drpdf("PDC_SLNO"), drpdf("IT_CODE"))
                            If dtSchedule.Rows.Count > 0 Then
                                If dtSchedule.Rows(0)("PDC_COMPLETED") = "S" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #FE2E2E;' class='Medicine'>Stopped</th>")
                                    sb.AppendLine("</tr>")
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #c7bfbf;font-size: 11px;' class='StoppedMedicine'>" & "Discontinued date: " & dtSchedule.Rows(0)("discontdate").ToString() & "<br />" & "Discontinued by : " & dtSchedule.Rows(0)("USERNAME").ToString() & "")
                                    sb.AppendLine("<br /><u>Discontinued reason</u> <br />" & HttpUtility.HtmlEncode(dtSchedule.Rows(0)("IMC_DISCONTINUEDREASON").ToString()) & "</th>")
                                    sb.AppendLine("</tr>")
                                End If
                            End If
                        End If
                    End If
                Next

                sb.AppendLine("</table>")
            End If

            If dt.Select("PDC_SOS='Y'").Count > 0 Then
                ' dtDrugs holds just the SOS rows. The Dates, Times and cell lookups below all
                ' search this copy rather than the full table.
                dtDrugs = dt.Select("PDC_SOS='Y'").CopyToDataTable()

                sb.AppendLine("<span class='MainTitle'>SOS DRUGS</span>")
                For Each dr In dtDrugs.Rows

                    ' A group is keyed by item, DO_CODE and prescription serial together. The same
                    ' drug ordered twice under different serials therefore gets two separate
                    ' grids, as long as each one's rows arrive together.
                    If Itcode <> dr("IT_CODE") Or Docode <> dr("DO_CODE") Or Slno <> dr("PDC_SLNO") Then
                        Itcode = dr("IT_CODE")
                        Docode = dr("DO_CODE")
                        Slno = dr("PDC_SLNO")
                        ' The day columns come from the rows that match all three key parts, in
                        ' first-appearance order.
                        Dates = dtDrugs.Select("IT_CODE='" & dr("IT_CODE") & "' and DO_CODE='" & dr("DO_CODE") & "' and PDC_SLNO='" & dr("PDC_SLNO") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        colCount = Dates.Length
                        ' HH:mm strings are zero-padded on a 24-hour clock, so a plain string sort
                        ' already gives clock order: "08:00" < "14:00" < "20:00". That is why no
                        ' custom comparer is passed here.
                        Times = dtDrugs.Select("IT_CODE='" & dr("IT_CODE") & "' and DO_CODE='" & dr("DO_CODE") & "'  and PDC_SLNO='" & dr("PDC_SLNO") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        Array.Sort(Times)
                        sb.AppendLine("<div class='Clear'> </div>")
                        sb.AppendLine("<div id='divMedicine'>")
                        sb.AppendLine("<div id='divScheduleDet' class='MedLeftDiv'>")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%'>")
                        sb.AppendLine("<tr><td colspan='3' class='Medicine'>" & dr("ITC_DESC") & IIf(dr("BROUGHTDRUG") = "Y", " <span title='Brought Drug' class='ClsBD'>BD</span>", "") & "</td></tr>")
                        sb.AppendLine("<tr><th>Dosage</th>")
                        ' The left block gains a Strength column, so its header spans three
                        ' columns and the banner rows below use colspan 3.
                        sb.AppendLine("<th>Route</th><th>Strength</th></tr>")
                        sb.AppendLine("<tr><td>" & dr("PDC_DOSAGE") & "</td>")
                        sb.AppendLine("<td>" & dr("MR_DESC") & "</td><td>" & dr("PDC_STRENGTH").ToString & "</td></tr>")
                        sb.AppendLine("<tr><th>Date</th>")
                        sb.AppendLine("<th colspan='2'>Dr.Name</th></tr>")

                        ' The start cell shows the REQUESTDATE of the first row matching IT_CODE
                        ' and PDC_SLNO, formatted dd/MM/yy HH:mm. DO_CODE is not part of this
                        ' filter.
                        sb.AppendLine("<tr><td>" + gen.GetDateString(CDate(dtDrugs.Select("IT_CODE='" & Itcode & "' and PDC_SLNO='" & dr("PDC_SLNO") & "'").FirstOrDefault()("REQUESTDATE")), "dd/MM/yy HH:mm") + "</td>")
                        sb.AppendLine("<td colspan='2'>" & dr("DOC_NAME") & "</br/><div class='clsMedSheetEnteredBy' >Entered By : " & dr("EnteredBy") & "</div></td></tr>")

                        ' Here the completion-status fallback runs only when the status lookup
                        ' returns no rows. A row whose AdvStatus is null adds no banner, unlike in
                        ' the once-only table.
                        dtSchedule = objMedicationSheetBLL.GetLastStatusForPrescribedMedicine(dr("IP_NO"), dr("DO_CODE"), dr("IT_CODE"), dr("PDC_SLNO"))
                        If dtSchedule.Rows.Count > 0 Then
                            Dim bValue As Boolean = False

                            If Not IsDBNull(dtSchedule.Rows(0)("AdvStatus")) Then
                                If dtSchedule.Rows(0)("AdvStatus") = "1" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #FE2E2E;' class='Medicine'>Stopped</th>")
                                    bValue = True
                                    sb.AppendLine("</tr>")
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #c7bfbf;font-size: 11px;' class='StoppedMedicine'>" & "Discontinued date: " & dtSchedule.Rows(0)("discontdate").ToString() & "<br />" & "Discontinued by : " & dtSchedule.Rows(0)("USERNAME").ToString() & "")
                                    sb.AppendLine("<br /><u>Discontinued reason</u> <br />" & HttpUtility.HtmlEncode(dtSchedule.Rows(0)("IMC_DISCONTINUEDREASON").ToString()) & "</th>")
                                    sb.AppendLine("</tr>")
                                ElseIf dtSchedule.Rows(0)("AdvStatus") = "2" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #52936E;;' class='Medicine'>Continue</th>")
                                    bValue = True
                                    sb.AppendLine("</tr>")

                                ElseIf dtSchedule.Rows(0)("AdvStatus") = "3" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #DE6B45;' class='Medicine'>Stop After Course</th>")
                                    bValue = True
                                    sb.AppendLine("</tr>")
                                ElseIf dtSchedule.Rows(0)("AdvStatus") = "4" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #4A65BF;' class='Medicine'>Stat & Continue</th>")
                                    bValue = True
                                    sb.AppendLine("</tr>")
                                ElseIf dtSchedule.Rows(0)("AdvStatus") = "5" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #9F4ABF;' class='Medicine'>Stat</th>")
                                    bValue = True
                                    sb.AppendLine("</tr>")
                                End If
                                If bValue = True Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th>Date</th>")
                                    sb.AppendLine("<th>Dr.Name</th>")
                                    sb.AppendLine("</tr>")
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<td>" & dtSchedule.Rows(0)("PrescDate") & "</td>")
                                    sb.AppendLine("<td>" & dtSchedule.Rows(0)("docName") & "</td>")
                                    sb.AppendLine("</tr>")

                                End If
                            End If
                        Else
                            dtSchedule = objMedicationSheetBLL.GetDrugschedulestatus(dr("IP_NO"), dr("PDC_SLNO"), dr("IT_CODE"))
                            If dtSchedule.Rows.Count > 0 Then
                                If dtSchedule.Rows(0)("PDC_COMPLETED") = "S" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #FE2E2E;' class='Medicine'>Stopped</th>")
                                    sb.AppendLine("</tr>")
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #c7bfbf;font-size: 11px;' class='StoppedMedicine'>" & "Discontinued date: " & dtSchedule.Rows(0)("discontdate").ToString() & "<br />" & "Discontinued by : " & dtSchedule.Rows(0)("USERNAME").ToString() & "")
                                    sb.AppendLine("<br /><u>Discontinued reason</u> <br />" & HttpUtility.HtmlEncode(dtSchedule.Rows(0)("IMC_DISCONTINUEDREASON").ToString()) & "</th>")
                                    sb.AppendLine("</tr>")
                                End If
                            End If
                        End If
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")


                        sb.AppendLine("<div  class='MedRightDiv'>")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
                        sb.AppendLine("<tr><th></th>")
                        ' Each date takes two cells per time row: the given/refused/omit cell and
                        ' the cross-check cell. With three dates the header spans 6, and each body
                        ' row holds 1 time cell plus 6.
                        sb.AppendLine("<th colspan='" & colCount * 2 & "'>Date</th></tr>")
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td></td>")
                        Dim scheduleDate As DateTime
                        For logIndex = 0 To Dates.Length - 1 Step 1
                            gen.ConvertToDate(Dates(logIndex), scheduleDate, "dd/MM/yyyy")
                            sb.AppendLine("<td colspan='2' class='TableData' style='font-weight:bold;'>" & gen.GetDateString(scheduleDate, "dd/MM") & "</td>")

                        Next
                        sb.AppendLine("</tr>")
                        sb.AppendLine("<tr><th>Time</th>")
                        ' When an item needs double verification, a separate red Cross Checked By
                        ' header is added and the page-wide CrossCheckNeeded flag is raised.
                        If dr("CMC_DOUBLEVERIFICATION") = "Y" Then
                            CrossCheckNeeded = True

                            sb.AppendLine("<th>Given By</th>")
                            sb.AppendLine("<th colspan='" & colCount * 2 & "' style='color: red;'>Cross Checked By *</th></tr>")
                        Else
                            sb.AppendLine("<th colspan='" & colCount * 2 & "'>Given By</th></tr>")
                        End If
                        ' There is one body row per distinct HH:mm time. For each date, the loop
                        ' emits the status cell and then the cross-check cell.
                        For Xlog = 0 To Times.Length - 1 Step 1
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData'>" + Times(Xlog) + "</td>")


                            For logIndex = 0 To Dates.Length - 1 Step 1
                                ' The lookup matches the full group key plus the day and the
                                ' minute. So two doses of one prescription in the same minute on
                                ' the same day show as one cell, the first row returned.
                                drImage = dtDrugs.Select("IT_CODE='" & Itcode & "' and DO_CODE='" & Docode & "' and PDC_SLNO='" & Slno & "'").Where(
                                Function(row) (CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) = Dates(logIndex)) And (CDate(row("PTD_DATETIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) = Times(Xlog))).FirstOrDefault()

                                sb.AppendLine("<td class='TableData'>")
                                If Not IsNothing(drImage) Then
                                    ' Precedence within a cell is given, then refused, then
                                    ' omitted. A row carrying both a given time and a refusal
                                    ' shows as given.
                                    If Not IsDBNull(drImage("PTD_GIVENTIME")) Then
                                        If Not IsDBNull(drImage("ISTESTDOSE")) Then
                                            If drImage("ISTESTDOSE") = "Y" Then
                                                sb.AppendLine("(TestDose")
                                                If Not IsDBNull(drImage("PTC_TESTDOSEREMARK")) Then
                                                    sb.AppendLine("-" & HttpUtility.HtmlEncode(drImage("PTC_TESTDOSEREMARK").ToString) & ")")
                                                Else
                                                    sb.AppendLine(")")
                                                End If
                                            End If
                                        End If
                                        sb.AppendLine("<img src='../Img/Approved.png' style='width: 12px; height: 12px;' title='Given'/>" & drImage("GIVUSER").ToString + " (")
                                        sb.AppendLine(CDate(drImage("PTD_GIVENTIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) & ") ")
                                    ElseIf Not IsDBNull(drImage("RejectTime")) Or Not IsDBNull(drImage("RejectUser")) Then
                                        ' The refused time is inserted with the default string
                                        ' conversion, so its format can differ from the HH:mm used
                                        ' for given doses.
                                        sb.AppendLine("<img src='../Img/delete.png' style='width: 12px; height: 12px;' title='Refused'/>" & drImage("RejectUser") & " (" & drImage("RejectTime") & ")")
                                        If Not IsDBNull(drImage("RejectRemarks")) Then
                                            sb.AppendLine("-" & HttpUtility.HtmlEncode(drImage("RejectRemarks").ToString) & "")
                                        End If
                                    ElseIf Not IsDBNull(drImage("OMITTIME")) Or Not IsDBNull(drImage("OMITUSER")) Then
                                        sb.AppendLine("<img src='../Img/OMIT.png' style='width: 12px; height: 12px;' title='OMIT'/>" & drImage("OMITUSER") & " (" & drImage("OMITTIME") & ")")
                                        If Not IsDBNull(drImage("RMC_DESC")) Then
                                            sb.AppendLine("-" & drImage("RMC_DESC") & "")
                                        End If
                                    End If
                                End If
                                sb.AppendLine("</td>")
                                ' The cross-check cell is emitted for every date, whether or not
                                ' the item needs verification. This keeps each row at two cells
                                ' per date, matching the doubled colspan of the date header.
                                sb.AppendLine("<td style='color: red;' class='TableData'>")
                                If Not IsNothing(drImage) Then
                                    If Not IsDBNull(drImage("PTD_DOUBLEVERIFIEDTIME")) Then
                                        sb.AppendLine(drImage("PTC_DOUBLEVERIFIEDUSER").ToString + " (")
                                        sb.AppendLine(CDate(drImage("PTD_DOUBLEVERIFIEDTIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) & ") ")
                                    End If
                                End If
                                sb.AppendLine("</td>")
                            Next
                            sb.AppendLine("</tr>")
                        Next
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")

                        sb.AppendLine("</div>")
                    End If
                Next
                sb.AppendLine("<div class='Clear'> </div>")
            End If

            ' Both ordering switches default to "N". Len returns 0 for a missing parameter, so an
            ' absent value keeps the default.
            DateOrder = "N"
            StrDateorder = ""
            DateOrderSlno = "N"
            If Len(Request("DateOrder")) > 0 Then
                DateOrder = Request("DateOrder")
            End If
            If Len(Request("DateOrderSlno")) > 0 Then
                DateOrderSlno = Request("DateOrderSlno")
            End If
            ' DateOrder "Y" sorts the regular rows by "REQUESTDATE,PDC_SLNO"; otherwise they sort
            ' by "IT_CODE,REQUESTDATE,PDC_SLNO". DateOrderSlno "Y" then overrides either choice
            ' with "REQUESTDATE" alone. For example, both set to "Y" gives "REQUESTDATE".
            If DateOrder = "Y" Then
                StrDateorder = "REQUESTDATE,PDC_SLNO"
            Else
                StrDateorder = "IT_CODE,REQUESTDATE,PDC_SLNO"
            End If
            If DateOrderSlno = "Y" Then
                StrDateorder = "REQUESTDATE"
            End If
            ' The group key is cleared so that the first regular row is compared with blanks, not
            ' with the last SOS group. Otherwise a regular prescription sharing that key would get
            ' no grid of its own.
            Itcode = ""
            Docode = ""
            Slno = ""
            If dt.Select("PDC_SOS='N' AND PTC_ONCEONLY='N'").Count > 0 Then
                ' The sort expression decides the row order, and grouping detects only a change
                ' from the previous row. The default order keeps each item's rows together.
                dtDrugs = dt.Select("PDC_SOS='N' AND PTC_ONCEONLY='N'", StrDateorder).CopyToDataTable()
                sb.AppendLine("<div class='MainTitle'>REGULAR PRESCRIPTION</div>")

                For Each dr In dtDrugs.Rows
                    If Itcode <> dr("IT_CODE") Or Docode <> dr("DO_CODE") Or Slno <> dr("PDC_SLNO") Then
                        ' ToString turns each key part into a String, so a null value is stored as
                        ' "" for the comparisons that follow.
                        Itcode = dr("IT_CODE").ToString()
                        Docode = dr("DO_CODE").ToString()
                        Slno = dr("PDC_SLNO").ToString()
                        Dates = dtDrugs.Select("IT_CODE='" & dr("IT_CODE") & "' and DO_CODE='" & dr("DO_CODE") & "' and PDC_SLNO='" & dr("PDC_SLNO") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        colCount = Dates.Length
                        Times = dtDrugs.Select("IT_CODE='" & dr("IT_CODE") & "' and DO_CODE='" & dr("DO_CODE") & "' and PDC_SLNO='" & dr("PDC_SLNO") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        Array.Sort(Times)
                        sb.AppendLine("<div class='Clear'> </div>")
                        sb.AppendLine("<div id='divMedicine'>")

                        sb.AppendLine("<div id='divScheduleDet' class='MedLeftDiv'>")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%'>")
                        sb.AppendLine("<tr><td colspan='3' class='Medicine'>" & dr("ITC_DESC") & IIf(dr("BROUGHTDRUG") = "Y", " <span title='Brought Drug' class='ClsBD'>BD</span>", "") & "</td></tr>")
                        ' In this section PDC_DOSAGE appears under a Frequency header, while the
                        ' SOS block labels the same column Dosage.
                        sb.AppendLine("<tr><th>Frequency</th>")
                        sb.AppendLine("<th>Route</th><th>Strength</th></tr>")
                        sb.AppendLine("<tr><td>" & dr("PDC_DOSAGE") & "</td>")
                        sb.AppendLine("<td>" & dr("MR_DESC") & "</td><td>" & dr("PDC_STRENGTH") & "</td></tr>")
                        sb.AppendLine("<tr><th>Date</th>")
                        sb.AppendLine("<th colspan='2'>Dr.Name</th></tr>")

                        sb.AppendLine("<tr><td>" + gen.GetDateString(CDate(dtDrugs.Select("IT_CODE='" & Itcode & "' and PDC_SLNO='" & dr("PDC_SLNO") & "'").FirstOrDefault()("REQUESTDATE")), "dd/MM/yy HH:mm") + "</td>")
                        sb.AppendLine("<td colspan='2'>" & dr("DOC_NAME") & "</br/><div class='clsMedSheetEnteredBy' >Entered By : " & dr("EnteredBy") & "</div></td></tr>")

                        ' The banners are as in the SOS block, except that code "2" checks the
                        ' completion value first. As before, the fallback runs only when no status
                        ' row is returned.
                        dtSchedule = objMedicationSheetBLL.GetLastStatusForPrescribedMedicine(dr("IP_NO"), dr("DO_CODE"), dr("IT_CODE"), dr("PDC_SLNO"))
                        If dtSchedule.Rows.Count > 0 Then
                            Dim bValue As Boolean = False

                            If Not IsDBNull(dtSchedule.Rows(0)("AdvStatus")) Then
                                If dtSchedule.Rows(0)("AdvStatus") = "1" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #FE2E2E;' class='Medicine'>Stopped</th>")
                                    bValue = True
                                    sb.AppendLine("</tr>")
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #c7bfbf;font-size: 11px;' class='StoppedMedicine'>" & "Discontinued date: " & dtSchedule.Rows(0)("discontdate").ToString() & "<br />" & "Discontinued by : " & dtSchedule.Rows(0)("USERNAME").ToString() & "")
                                    sb.AppendLine("<br /><u>Discontinued reason</u> <br />" & HttpUtility.HtmlEncode(dtSchedule.Rows(0)("IMC_DISCONTINUEDREASON").ToString()) & "</th>")
                                    sb.AppendLine("</tr>")
                                ElseIf dtSchedule.Rows(0)("AdvStatus") = "2" Then
                                    sb.AppendLine("<tr>")

                                    Dim dTotalValue As Double
                                    ' A positive value from GetDrugscheduleCompletedstatus shows
                                    ' Continue. At zero or below, the sheet shows Continue if
                                    ' AutoDrugSChedule is "Y" and Completed otherwise; for
                                    ' example, 0 with setting "N" shows Completed.
                                    dTotalValue = objMedicationSheetBLL.GetDrugscheduleCompletedstatus(dr("IP_NO"), dr("PDC_SLNO"), dr("IT_CODE"))
                                    If dTotalValue > 0 Then
                                        sb.AppendLine("<th colspan='3' style='background-color: #52936E;' class='Medicine'>Continue</th>")
                                    Else
                                        If objHospitalSettings.AutoDrugSChedule = "Y" Then
                                            sb.AppendLine("<th colspan='3' style='background-color: #52936E;' class='Medicine'>Continue</th>")
                                        Else
                                            sb.AppendLine("<th colspan='3' style='background-color: #60e35e;' class='Medicine'>Completed</th>")
                                        End If
                                    End If
                                    bValue = True
                                    sb.AppendLine("</tr>")
                                ElseIf dtSchedule.Rows(0)("AdvStatus") = "3" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #DE6B45;' class='Medicine'>Stop After Course</th>")
                                    bValue = True
                                    sb.AppendLine("</tr>")
                                ElseIf dtSchedule.Rows(0)("AdvStatus") = "4" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #4A65BF;' class='Medicine'>Stat & Continue</th>")
                                    bValue = True
                                    sb.AppendLine("</tr>")
                                ElseIf dtSchedule.Rows(0)("AdvStatus") = "5" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #9F4ABF;' class='Medicine'>Stat</th>")
                                    bValue = True
                                    sb.AppendLine("</tr>")
                                End If
                                ' For codes 1 to 5 this section adds only two empty table rows,
                                ' with no date or doctor details.
                                If bValue = True Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("</tr>")
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("</tr>")
                                End If
                            End If
                        Else
                            ' With no status row, the schedule's own record decides the banner.
                            ' PDC_COMPLETED "S" gives Stopped, an OTHER_DESC of stat in any letter
                            ' case gives Stat, and anything else falls to the completion rule.
                            dtSchedule = objMedicationSheetBLL.GetDrugschedulestatus(dr("IP_NO"), dr("PDC_SLNO"), dr("IT_CODE"))
                            If dtSchedule.Rows.Count > 0 Then
                                If dtSchedule.Rows(0)("PDC_COMPLETED") = "S" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #FE2E2E;' class='Medicine'>Stopped</th>")
                                    sb.AppendLine("</tr>")
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #c7bfbf;font-size: 11px;' class='StoppedMedicine'>" & "Discontinued date: " & dtSchedule.Rows(0)("discontdate").ToString() & "<br />" & "Discontinued by : " & dtSchedule.Rows(0)("USERNAME").ToString() & "")
                                    sb.AppendLine("<br /><u>Discontinued reason</u> <br />" & HttpUtility.HtmlEncode(dtSchedule.Rows(0)("IMC_DISCONTINUEDREASON").ToString()) & "</th>")
                                    sb.AppendLine("</tr>")
                                ElseIf dtSchedule.Rows(0)("OTHER_DESC").ToString().ToUpper() = "STAT" Then
                                    sb.AppendLine("<tr>")
                                    sb.AppendLine("<th colspan='3' style='background-color: #9F4ABF;' class='Medicine'>Stat</th>")
                                    sb.AppendLine("</tr>")
                                Else
                                    ' This applies the same completion rule as code "2": a
                                    ' positive value gives Continue, and otherwise the
                                    ' AutoDrugSChedule setting chooses between Continue and
                                    ' Completed.
                                    Dim dTotal As Double
                                    dTotal = objMedicationSheetBLL.GetDrugscheduleCompletedstatus(dr("IP_NO"), dr("PDC_SLNO"), dr("IT_CODE"))
                                    sb.AppendLine("<tr>")
                                    If dTotal > 0 Then
                                        sb.AppendLine("<th colspan='3' style='background-color: #52936E;' class='Medicine'>Continue</th>")
                                    Else
                                        If objHospitalSettings.AutoDrugSChedule = "Y" Then
                                            sb.AppendLine("<th colspan='3' style='background-color: #52936E;' class='Medicine'>Continue</th>")
                                        Else
                                            sb.AppendLine("<th colspan='3' style='background-color: #60e35e;' class='Medicine'>Completed</th>")
                                        End If
                                    End If
                                    sb.AppendLine("</tr>")

                                End If
                            End If
                        End If

                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")


                        sb.AppendLine("<div  class='MedRightDiv'>")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%'>")
                        sb.AppendLine("<tr><th></th>")
                        sb.AppendLine("<th colspan='" & colCount * 2 & "'>Date</th></tr>")
                        sb.AppendLine("<tr>")
                        ' The empty corner cell is fixed at 40px, so the time column keeps a
                        ' constant width whatever the number of date pairs.
                        sb.AppendLine("<td style='width:40px;'></td>")
                        Dim scheduleDate As DateTime
                        For logIndex = 0 To Dates.Length - 1 Step 1
                            gen.ConvertToDate(Dates(logIndex), scheduleDate, "dd/MM/yyyy")
                            sb.AppendLine("<td colspan='2' class='TableData' style='font-weight:bold;'>" & gen.GetDateString(scheduleDate, "dd/MM") & "</td>")
                        Next
                        sb.AppendLine("</tr>")
                        sb.AppendLine("<tr><th>Time</th>")
                        ' This flag is shared with the SOS loop, so one double-verified item in
                        ' either section is enough to print the footnote.
                        If dr("CMC_DOUBLEVERIFICATION") = "Y" Then
                            CrossCheckNeeded = True
                            sb.AppendLine("<th >Given By</th>")
                            sb.AppendLine("<th colspan='" & colCount * 2 & "' style='color: red;'>Cross Checked By *</th></tr>")
                        Else
                            sb.AppendLine("<th colspan='" & colCount * 2 & "'>Given By</th></tr>")
                        End If
                        For Xlog = 0 To Times.Length - 1 Step 1
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData'>" + Times(Xlog) + "</td>")

                            For logIndex = 0 To Dates.Length - 1 Step 1
                                ' The lookup key is the same as in the SOS grid: item, DO_CODE and
                                ' serial, plus day and minute.
                                drImage = dtDrugs.Select("IT_CODE='" & Itcode & "' and DO_CODE='" & Docode & "' and PDC_SLNO='" & Slno & "'").Where(
                                Function(row) (CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) = Dates(logIndex)) And (CDate(row("PTD_DATETIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) = Times(Xlog))).FirstOrDefault()
                                sb.AppendLine("<td class='TableData'>")
                                If Not IsNothing(drImage) Then
                                    ' And binds tighter than Or here. A cell takes the given
                                    ' branch when PTD_GIVENTIME is set, or when RMC_DESC is set
                                    ' and OMITTIME is null.
                                    If Not IsDBNull(drImage("PTD_GIVENTIME")) Or Not IsDBNull(drImage("RMC_DESC")) And IsDBNull(drImage("OMITTIME")) Then
                                        If Not IsDBNull(drImage("ISTESTDOSE")) Then
                                            If drImage("ISTESTDOSE") = "Y" Then
                                                sb.AppendLine("(TestDose")
                                                If Not IsDBNull(drImage("PTC_TESTDOSEREMARK")) Then
                                                    sb.AppendLine("-" & HttpUtility.HtmlEncode(drImage("PTC_TESTDOSEREMARK").ToString) & ")")
                                                Else
                                                    sb.AppendLine(")")
                                                End If
                                            End If
                                        End If
                                        ' The tick and GIVUSER are written in both of those cases.
                                        ' GIVUSER.ToString yields "" when the value is null.
                                        sb.AppendLine("<img src='../Img/Approved.png' style='width: 12px; height: 12px;' title='Given'/>" & drImage("GIVUSER").ToString + " (")
                                        ' The time and the closing bracket appear only when a
                                        ' given time exists. After that, RMC_DESC is appended as
                                        ' plain text.
                                        If Not IsDBNull(drImage("PTD_GIVENTIME")) Then
                                            sb.AppendLine(CDate(drImage("PTD_GIVENTIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) & ") ")
                                        End If
                                        If Not IsDBNull(drImage("RMC_DESC")) Then
                                            sb.AppendLine(drImage("RMC_DESC").ToString())
                                        End If
                                    ElseIf Not IsDBNull(drImage("RejectTime")) Or Not IsDBNull(drImage("RejectUser")) Then
                                        sb.AppendLine("<img src='../Img/delete.png' style='width: 12px; height: 12px;' title='Refused'/>" & drImage("RejectUser") & " (" & drImage("RejectTime") & ")")
                                        If Not IsDBNull(drImage("RejectRemarks")) Then
                                            sb.AppendLine("-" & HttpUtility.HtmlEncode(drImage("RejectRemarks").ToString) & "")
                                        End If
                                    ElseIf Not IsDBNull(drImage("OMITTIME")) Or Not IsDBNull(drImage("OMITUSER")) Then
                                        sb.AppendLine("<img src='../Img/OMIT.png' style='width: 12px; height: 12px;' title='OMIT'/>" & drImage("OMITUSER") & " (" & drImage("OMITTIME") & ")")
                                        If Not IsDBNull(drImage("RMC_DESC")) Then
                                            sb.AppendLine("-" & drImage("RMC_DESC") & "")
                                        End If
                                    End If
                                End If
                                sb.AppendLine("</td>")
                                sb.AppendLine("<td style='color: red;' class='TableData'>")

                                If Not IsNothing(drImage) Then
                                    If Not IsDBNull(drImage("PTD_DOUBLEVERIFIEDTIME")) Then
                                        sb.AppendLine(drImage("PTC_DOUBLEVERIFIEDUSER").ToString + " (")
                                        sb.AppendLine(CDate(drImage("PTD_DOUBLEVERIFIEDTIME")).ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) & ") ")
                                    End If
                                End If

                                sb.AppendLine("</td>")
                            Next
                            sb.AppendLine("</tr>")
                        Next
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")

                        sb.AppendLine("</div>")
                    End If

                Next
                ' The footnote and the legend belong to the regular section. A sheet with only
                ' once-only or SOS drugs gets neither.
                sb.AppendLine("<div class='Clear'> </div>")

                If CrossCheckNeeded = True Then
                    sb.AppendLine("<div style='color: red;' >* Cross check of 2nd nurse in high risk medication</div>")
                Else
                    sb.AppendLine("<div></div>")
                End If
                ' The legend lists the three icons the grids use, with their labels: Given,
                ' Refused and Omit.
                sb.AppendLine("<div > <img src='../img/Approved.png' alt='' style='float: left; margin-left: 1px;width:14px;height:14px'> &nbsp&nbsp<label style='float: left; margin-left: 1px;'>Given</label>")
                sb.AppendLine(" <img src='../img/delete.png' alt='' style='float: left; margin-left: 1%;width:14px;height:14px'> &nbsp&nbsp<label style='float: left; margin-left: 1px;'>Refused</label>")
                sb.AppendLine(" <img src='../img/Omit.png' alt='' style='float: left; margin-left: 1%;width:14px;height:14px'> &nbsp&nbsp<label style='float: left; margin-left: 1px;'>Omit</label></div>")
            End If

            ' The grids are placed before the omit list is bound. So if binding fails, the Catch
            ' shows an error, but the grid markup has already been assigned.
            divMedication.InnerHtml = sb.ToString
            ' Rows with an omit time go to the repeater from the full table, whatever their
            ' section. The Count guard keeps CopyToDataTable from receiving an empty set.
            If dt.Select("PTD_OMITTIME is not null").Count > 0 Then
                Dim dtOmitList As DataTable = dt.Select("PTD_OMITTIME is not null").CopyToDataTable()
                rptDrugsOmitted.DataSource = dtOmitList
                rptDrugsOmitted.DataBind()
                DivOmitList.Visible = True
            Else
                DivOmitList.Visible = False
            End If
        Catch ex As Exception
            gen.AddToLogFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl), ex, "", "")
            RunScript("ShowError('Error','Failed to Load Medication Sheet.');")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the sheet for ScheduleType "N". It follows the same steps as LoadMedicationSheet but
    ''' uses 12-hour times, groups by IT_CODE alone, and forwards Docode with "N" as the third
    ''' argument. It has no status banners, no ordering options and no omit list.
    ''' </summary>
    Private Sub LoadMedicationSheetWithoutTime()
        Dim objMedicationSheetBLL As New MedicationSheetBLL
        Dim gen As New GenFunction
        Dim dtHospital As DataTable
        Dim objHospital As HospitalBLL

        Dim sb As New System.Text.StringBuilder
        Dim drImage As DataRow
        Dim dtInpatientAdmissonDetails As DataTable
        Dim objIpBll As New InPatientBLL

        Dim CrossCheckNeeded As Boolean = False
        Dim Dates As [String]()
        Dim colCount As Integer
        Dim dtSchedule As DataTable
        Dim Times As [String]()
        Dim Itcode As String = ""
        objHospital = New HospitalBLL
        Dim HospitalName As String
        Dim HospitalAddress As String = ""
        Dim IpNo As String

        Try
            sb.Append("")
            ' ---search by PT_Number when IP Number is empty    
            IpNo = Request("IpNo")
            ' This resolves the admission the same way as the main method: a missing or empty IpNo
            ' falls back to the first admission listed for Pt_no.
            If IpNo = "" Then
                dtInpatientAdmissonDetails = objIpBll.GetPatientAdmissonsList(Request("Pt_no"))
                If dtInpatientAdmissonDetails.Rows.Count > 0 Then
                    IpNo = dtInpatientAdmissonDetails.Rows(0)("ip_no")
                End If
                dtInpatientAdmissonDetails.Clear()
            End If

            If IpNo = "" Then
                RunScript("ShowError('Error','No Admission Found');")
                Exit Sub
            End If
            ' The hospital name and address are built just as in the main method, and an empty
            ' hospital table ends in the Catch here too.
            dtHospital = objHospital.RetrieveAsDt()
            HospitalName = dtHospital.Rows(0)("HospitalName")

            If (Not IsDBNull(dtHospital.Rows(0)("HospitalAddress1"))) Then
                HospitalAddress = dtHospital.Rows(0)("HospitalAddress1")
            End If
            If (Not IsDBNull(dtHospital.Rows(0)("HospitalAddress2"))) Then
                If HospitalAddress.Trim.Length > 0 Then
                    HospitalAddress = HospitalAddress & ", " & dtHospital.Rows(0)("HospitalAddress2")
                Else
                    HospitalAddress = dtHospital.Rows(0)("HospitalAddress2")
                End If
            End If
            If (Not IsDBNull(dtHospital.Rows(0)("HospitalAddress3"))) Then
                If HospitalAddress.Trim.Length > 0 Then
                    HospitalAddress = HospitalAddress & ", " & dtHospital.Rows(0)("HospitalAddress3")
                Else
                    HospitalAddress = dtHospital.Rows(0)("HospitalAddress3")
                End If
            End If
            If (Not IsDBNull(dtHospital.Rows(0)("HospitalAddress4"))) Then
                If HospitalAddress.Trim.Length > 0 Then
                    HospitalAddress = HospitalAddress & ", " & dtHospital.Rows(0)("HospitalAddress4")
                Else
                    HospitalAddress = dtHospital.Rows(0)("HospitalAddress4")
                End If
            End If

            If (Not IsDBNull(dtHospital.Rows(0)("HospitalPhone"))) Then
                If HospitalAddress.Trim.Length > 0 Then
                    HospitalAddress = HospitalAddress & "<br/>Phone : " & dtHospital.Rows(0)("HospitalPhone")
                Else
                    HospitalAddress = "<br/>Phone: " & dtHospital.Rows(0)("HospitalPhone")
                End If
            End If

            If (Not IsDBNull(dtHospital.Rows(0)("HospitalEmail"))) Then
                If HospitalAddress.Trim.Length > 0 Then
                    HospitalAddress = HospitalAddress & ", Email : " & dtHospital.Rows(0)("HospitalEmail")
                Else
                    HospitalAddress = "Email : " & dtHospital.Rows(0)("HospitalEmail")

                End If
            End If

            sb.Append("<table width='100%' border='0' cellspacing='0' cellpadding='0'>")
            sb.Append("<tbody><tr>")
            ' The logo sits in a fixed-size left cell, with the name and address to its right,
            ' rather than centred above them.
            sb.Append("<td width='8%'>")
            sb.Append("<img alt=''  src='../img/HospitalLogo.png'  width='74' height='87' data-logo='[DEMO HOSPITAL]'></td>")
            sb.Append("<td  style=' width='92%'>")
            sb.Append(" <h1 style='font-size:20px;'> " & HospitalName & "</h1> ")
            sb.Append(" <span style='font-size:14px;'>" & HospitalAddress & "</span></td>")
            sb.Append("</tr>")
            sb.Append("</tbody></table>")
            ' Patient info
            sb.AppendLine(" <table width='100%' border='0' class='HeadStyle' cellspacing='0' cellpadding='1' style='margin-top:10px'>")
            sb.AppendLine(" <tr> <td class='HeadStyle' style='text-align:center'>Medication Details</td>")
            sb.AppendLine(" </tr> <tr><td></td></tr> </table>")

            sb.AppendLine(GenarateIpPatientInfo())

            ' Docode comes straight from the request. The third argument is "N" here, where the
            ' main method passes "".
            Dim dt As DataTable = objMedicationSheetBLL.LoadMedicationSheet(IpNo, Request("Docode"), "N")
            ' Nothing is done with DivOmitList on this path; it keeps whatever visibility the
            ' markup gives it.
            If dt.Rows.Count = 0 Then
                sb.AppendLine("<div id='divNoData'>No Drug Scheduled.</div>")
                divMedication.InnerHtml = sb.ToString
                Exit Sub
            End If

            If dt.Select("PTC_ONCEONLY='Y'").Count > 0 Then

                sb.AppendLine("<span class='MainTitle'>ONCE ONLY DRUGS</span>")

                sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%'>")
                sb.AppendLine("<tr><th class='TableHead'>Date</th>")
                sb.AppendLine("<th class='TableHead'>Time</th>")
                sb.AppendLine("<th class='TableHead'>Drug</th>")
                sb.AppendLine("<th class='TableHead'>Name of Doctor</th>")
                sb.AppendLine("<th class='TableHead'>Sign. of Doctor</th>")
                sb.AppendLine("<th class='TableHead'>Name of Nurse</th>")
                sb.AppendLine("<th class='TableHead'>Sign. of Nurse</th>")
                sb.AppendLine("<th class='TableHead'>Name of cross checked Nurse*</th>")
                sb.AppendLine("</tr>")

                For Each drpdf As DataRow In dt.Select("PTC_ONCEONLY='Y'")
                    sb.AppendLine("<tr><td class='TableData'>")
                    If Not IsDBNull(drpdf("PTD_GIVENTIME")) Then
                        sb.AppendLine(gen.GetDateString(CDate(drpdf("PTD_GIVENTIME")), "dd/MM/yyyy"))
                    ElseIf Not IsDBNull(drpdf("PTD_REJECTEDTIME")) Then
                        sb.AppendLine(gen.GetDateString(CDate(drpdf("PTD_REJECTEDTIME")), "dd/MM/yyyy"))
                    ElseIf Not IsDBNull(drpdf("PTD_OMITTIME")) Then
                        sb.AppendLine(gen.GetDateString(CDate(drpdf("PTD_OMITTIME")), "dd/MM/yyyy"))
                    End If
                    sb.AppendLine("</td>")
                    ' Scheduled times in this variant use the 12-hour hh:mm tt form, and so do the
                    ' cross-check times below.
                    sb.AppendLine("<td class='TableData'>" & CDate(drpdf("PTD_DATETIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) & "</td>")
                    sb.AppendLine("<td class='TableData'>" & drpdf("ITC_DESC") & "</td>")
                    sb.AppendLine("<td class='TableData'>" & drpdf("DOC_NAME") & "</td>")
                    sb.AppendLine("<td class='TableData'></td>")

                    ' Only the giver's name is written. Refused or omitted once-only doses show an
                    ' empty nurse cell, although their date still fills the Date column.
                    sb.AppendLine("<td class='TableData'>" & drpdf("GIVUSER") & "</td>")

                    'Nurse sign
                    sb.AppendLine("<td class='TableData'></td>")
                    sb.AppendLine("<td style='color: red;' class='TableData'>")
                    If Not IsDBNull(drpdf("PTD_DOUBLEVERIFIEDTIME")) Then
                        sb.AppendLine(drpdf("PTC_DOUBLEVERIFIEDUSER").ToString + " (")
                        sb.AppendLine(CDate(drpdf("PTD_DOUBLEVERIFIEDTIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) & ") ")
                    End If
                    sb.AppendLine("</td>")
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("</table>")
            End If

            If dt.Select("PDC_SOS='Y'").Count > 0 Then
                dtSchedule = dt.Select("PDC_SOS='Y'").CopyToDataTable()

                sb.AppendLine("<span class='MainTitle'>SOS DRUGS</span>")

                For Each dr In dtSchedule.Rows
                    ' Grouping uses IT_CODE alone, so two prescriptions of the same item that
                    ' arrive together merge into one grid. Its header details come from the first
                    ' of those rows.
                    If Itcode <> dr("IT_CODE") Then
                        Itcode = dr("IT_CODE")
                        Dates = dtSchedule.Select("IT_CODE='" & dr("IT_CODE") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        colCount = Dates.Length
                        ' These times are 12-hour strings with AM/PM, so a plain string sort would
                        ' not give clock order; the comparer sorts them by the clock.
                        Times = dtSchedule.Select("IT_CODE='" & dr("IT_CODE") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        Array.Sort(Times, AddressOf CompareClockTimes)
                        sb.AppendLine("<div class='Clear'> </div>")
                        sb.AppendLine("<div id='divMedicine'>")
                        sb.AppendLine("<div id='divScheduleDet' class='MedLeftDiv'>")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%'>")
                        sb.AppendLine("<tr><td colspan='2' class='Medicine'>" & dr("ITC_DESC") & "</td></tr>")
                        sb.AppendLine("<tr><th>Dosage</th>")
                        sb.AppendLine("<th>Route</th></tr>")
                        sb.AppendLine("<tr><td>" & dr("PDC_DOSAGE") & "</td>")
                        sb.AppendLine("<td>" & dr("MR_DESC") & "</td></tr>")
                        sb.AppendLine("<tr><th>Date</th>")
                        sb.AppendLine("<th>Dr.Name</th></tr>")
                        sb.AppendLine("<tr><td>" + gen.GetDateString(CDate(dtSchedule.Select("IT_CODE='" + Itcode + "'").FirstOrDefault()("PTD_DATETIME")), "dd/MM") + "</td>")
                        sb.AppendLine("<td>" & dr("DOC_NAME") & "</td></tr>")
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")

                        sb.AppendLine("<div  class='MedRightDiv'>")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%'>")
                        sb.AppendLine("<tr><th></th>")
                        ' Each date again spans two cells, one for status and one for cross-check.
                        ' This matches the two cells written per date in each body row.
                        sb.AppendLine("<th colspan='" & colCount * 2 & "'>Date</th></tr>")
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td></td>")
                        Dim scheduleDate As DateTime
                        For logIndex = 0 To Dates.Length - 1 Step 1
                            gen.ConvertToDate(Dates(logIndex), scheduleDate, "dd/MM/yyyy")
                            sb.AppendLine("<td colspan='2' class='TableData' style='font-weight:bold;'>" & gen.GetDateString(scheduleDate, "dd/MM") & "</td>")

                        Next
                        sb.AppendLine("</tr>")
                        sb.AppendLine("<tr><th>Time</th>")
                        If dr("CMC_DOUBLEVERIFICATION") = "Y" Then
                            CrossCheckNeeded = True

                            sb.AppendLine("<th>Given By</th>")
                            sb.AppendLine("<th colspan='" & colCount * 2 & "' style='color: red;'>Cross Checked By *</th></tr>")
                        Else
                            sb.AppendLine("<th colspan='" & colCount * 2 & "'>Given By</th></tr>")
                        End If

                        For Xlog = 0 To Times.Length - 1 Step 1
                            sb.AppendLine("<tr>")
                            sb.AppendLine("<td class='TableData'>" + Times(Xlog) + "</td>")
                            For logIndex = 0 To Dates.Length - 1 Step 1
                                ' The cell lookup filters on IT_CODE alone, plus day and minute.
                                ' Doses from merged prescriptions that share a slot show only the
                                ' first row.
                                drImage = dtSchedule.Select("IT_CODE='" + Itcode + "'").Where(
                                    Function(row) (CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) = Dates(logIndex)) And (CDate(row("PTD_DATETIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) = Times(Xlog))).FirstOrDefault()

                                sb.AppendLine("<td class='TableData'>")
                                If Not IsNothing(drImage) Then
                                    If Not IsDBNull(drImage("PTD_GIVENTIME")) Then
                                        sb.AppendLine("<img src='../Img/Approved.png' style='width: 12px; height: 12px;' title='Rejected'/>" + drImage("GIVUSER").ToString + " (")
                                        sb.AppendLine(CDate(drImage("PTD_GIVENTIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) + ") ")
                                    ElseIf Not IsDBNull(drImage("RejectTime")) Or Not IsDBNull(drImage("RejectUser")) Then
                                        sb.AppendLine("<img src='../Img/delete.png' style='width: 12px; height: 12px;' title='Rejected'/>" + drImage("RejectUser").ToString + " (")
                                        ' When RejectTime is null the brackets stay empty, for
                                        ' example "user () ". Otherwise the time is shown as hh:mm
                                        ' tt.
                                        sb.AppendLine(If(IsDBNull(drImage("RejectTime")), "", CDate(drImage("RejectTime")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)) + ") ")
                                        If Not IsDBNull(drImage("RejectRemarks")) Then
                                            sb.AppendLine("-" & HttpUtility.HtmlEncode(drImage("RejectRemarks").ToString) & "")
                                        End If
                                    ElseIf Not IsDBNull(drImage("OMITTIME")) Or Not IsDBNull(drImage("OMITUSER")) Then
                                        sb.AppendLine("<img src='../Img/Omit.png' style='width: 12px; height: 12px;' title='OMIT'/>" + drImage("OMITUSER").ToString + " (")
                                        ' The omit time follows the same rule: empty brackets when
                                        ' it is null, and hh:mm tt otherwise.
                                        sb.AppendLine(If(IsDBNull(drImage("OMITTIME")), "", CDate(drImage("OMITTIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)) + ") ")
                                        If Not IsDBNull(drImage("RMC_DESC")) Then
                                            sb.AppendLine("-" & drImage("RMC_DESC") & "")
                                        End If
                                    End If
                                End If
                                sb.AppendLine("</td>")
                                sb.AppendLine("<td style='color: red;' class='TableData'>")
                                If Not IsNothing(drImage) Then
                                    If Not IsDBNull(drImage("PTD_DOUBLEVERIFIEDTIME")) Then
                                        sb.AppendLine(drImage("PTC_DOUBLEVERIFIEDUSER").ToString + " (")
                                        sb.AppendLine(CDate(drImage("PTD_DOUBLEVERIFIEDTIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) & ") ")
                                    End If
                                End If
                                sb.AppendLine("</td>")
                            Next
                            sb.AppendLine("</tr>")
                        Next
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")

                        sb.AppendLine("</div>")
                    End If
                Next
                sb.AppendLine("<div class='Clear'> </div>")
            End If

            ' Cleared so that the regular grids do not start from the last SOS item code.
            Itcode = ""
            If dt.Select("PDC_SOS='N' AND PTC_ONCEONLY='N'").Count > 0 Then
                dtSchedule = dt.Select("PDC_SOS='N' AND PTC_ONCEONLY='N'").CopyToDataTable()

                sb.AppendLine("<div class='MainTitle'>REGULAR PRESCRIPTION</div>")
                For Each dr In dtSchedule.Rows
                    If Itcode <> dr("IT_CODE") Then
                        Itcode = dr("IT_CODE")
                        Dates = dtSchedule.Select("IT_CODE='" & dr("IT_CODE") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        colCount = Dates.Length
                        Times = dtSchedule.Select("IT_CODE='" & dr("IT_CODE") & "'").[Select](Function(row) CDate(row("PTD_DATETIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)).Distinct().ToArray()
                        Array.Sort(Times, AddressOf CompareClockTimes)
                        sb.AppendLine("<div class='Clear'> </div>")
                        sb.AppendLine("<div id='divMedicine'>")
                        sb.AppendLine("<div id='divScheduleDet' class='MedLeftDiv'>")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%'>")
                        sb.AppendLine("<tr><td colspan='2' class='Medicine'>" & dr("ITC_DESC") & "</td></tr>")
                        sb.AppendLine("<tr><th>Dosage</th>")
                        sb.AppendLine("<th>Route</th></tr>")
                        sb.AppendLine("<tr><td>" & dr("PDC_DOSAGE") & "</td>")
                        sb.AppendLine("<td>" & dr("MR_DESC") & "</td></tr>")
                        sb.AppendLine("<tr><th>Date</th>")
                        sb.AppendLine("<th>Dr.Name</th></tr>")
                        sb.AppendLine("<tr><td>" + gen.GetDateString(CDate(dtSchedule.Select("IT_CODE='" + Itcode + "'").FirstOrDefault()("PTD_DATETIME")), "dd/MM") + "</td>")
                        sb.AppendLine("<td>" & dr("DOC_NAME") & "</td></tr>")
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")


                        sb.AppendLine("<div  class='MedRightDiv'>")
                        sb.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%'>")
                        ' The right-hand table starts straight with the date header and has no
                        ' corner cell. Its body rows also carry no time label.
                        sb.AppendLine("<th colspan='" & colCount * 2 & "'>Date</th></tr>")
                        sb.AppendLine("<tr>")
                        Dim scheduleDate As DateTime
                        For logIndex = 0 To Dates.Length - 1 Step 1
                            gen.ConvertToDate(Dates(logIndex), scheduleDate, "dd/MM/yyyy")
                            sb.AppendLine("<td colspan='2' class='TableData' style='font-weight:bold;'>" & gen.GetDateString(scheduleDate, "dd/MM") & "</td>")

                        Next
                        sb.AppendLine("</tr>")
                        ' The verification headers follow the date row, in the same way as in the
                        ' SOS grid.
                        If dr("CMC_DOUBLEVERIFICATION") = "Y" Then
                            CrossCheckNeeded = True
                            sb.AppendLine("<th >Given By</th>")
                            sb.AppendLine("<th colspan='" & colCount * 2 & "' style='color: red;'>Cross Checked By *</th></tr>")
                        Else
                            sb.AppendLine("<th colspan='" & colCount * 2 & "'>Given By</th></tr>")
                        End If
                        ' Times still decide how many rows there are and in what order. Each row,
                        ' however, holds only the two cells per date, so the sheet shows the
                        ' entries without their clock times.
                        For Xlog = 0 To Times.Length - 1 Step 1
                            sb.AppendLine("<tr>")


                            For logIndex = 0 To Dates.Length - 1 Step 1
                                ' As in the SOS grid, the cell lookup keys on IT_CODE, the day
                                ' string and the hh:mm tt string.
                                drImage = dtSchedule.Select("IT_CODE='" + Itcode + "'").Where(
                                    Function(row) (CDate(row("PTD_DATETIME")).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) = Dates(logIndex)) And (CDate(row("PTD_DATETIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) = Times(Xlog))).FirstOrDefault()

                                sb.AppendLine("<td class='TableData'>")
                                If Not IsNothing(drImage) Then
                                    If Not IsDBNull(drImage("PTD_GIVENTIME")) Then
                                        sb.AppendLine("<img src='../Img/Approved.png' style='width: 12px; height: 12px;' title='Rejected'/>" + drImage("GIVUSER").ToString + " (")
                                        sb.AppendLine(CDate(drImage("PTD_GIVENTIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) + ") ")
                                    ElseIf Not IsDBNull(drImage("RejectTime")) Or Not IsDBNull(drImage("RejectUser")) Then
                                        sb.AppendLine("<img src='../Img/delete.png' style='width: 12px; height: 12px;' title='Rejected'/>" + drImage("RejectUser").ToString + " (")
                                        sb.AppendLine(If(IsDBNull(drImage("RejectTime")), "", CDate(drImage("RejectTime")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)) + ") ")
                                        If Not IsDBNull(drImage("RejectRemarks")) Then
                                            sb.AppendLine("-" & HttpUtility.HtmlEncode(drImage("RejectRemarks").ToString) & "")
                                        End If
                                    ElseIf Not IsDBNull(drImage("OMITTIME")) Or Not IsDBNull(drImage("OMITUSER")) Then
                                        sb.AppendLine("<img src='../Img/Omit.png' style='width: 12px; height: 12px;' title='OMIT'/>" + drImage("OMITUSER").ToString + " (")
                                        sb.AppendLine(If(IsDBNull(drImage("OMITTIME")), "", CDate(drImage("OMITTIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)) + ") ")
                                        If Not IsDBNull(drImage("RMC_DESC")) Then
                                            sb.AppendLine("-" & drImage("RMC_DESC") & "")
                                        End If
                                    End If
                                End If
                                sb.AppendLine("</td>")
                                sb.AppendLine("<td style='color: red;' class='TableData'>")
                                If Not IsNothing(drImage) Then
                                    If Not IsDBNull(drImage("PTD_DOUBLEVERIFIEDTIME")) Then
                                        sb.AppendLine(drImage("PTC_DOUBLEVERIFIEDUSER").ToString + " (")
                                        sb.AppendLine(CDate(drImage("PTD_DOUBLEVERIFIEDTIME")).ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture) & ") ")
                                    End If
                                End If

                                sb.AppendLine("</td>")
                            Next
                            sb.AppendLine("</tr>")
                        Next
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")

                        sb.AppendLine("</div>")
                    End If
                Next
                sb.AppendLine("<div class='Clear'> </div>")

                ' This variant's footnote and legend appear only after the regular section, and
                ' the legend lists just two icons.
                If CrossCheckNeeded = True Then
                    sb.AppendLine("<div style='color: red;' id='divMedicine'>* Cross check of 2nd nurse in high risk medication</div>")
                Else
                    sb.AppendLine("<divid='divMedicine'></div>")
                End If
                sb.AppendLine("<div style='border: 1px solid rgb(183, 198, 204);'> <img src='../img/Approved.png' alt='' style='float: left; margin-left: 1px;width:14px;height:14px'> &nbsp&nbsp<label style='float: left; margin-left: 1px;'>Given</label>")
                sb.AppendLine(" <img src='../img/delete.png' alt='' style='float: left; margin-left: 1%;width:14px;height:14px'> &nbsp&nbsp<label style='float: left; margin-left: 1px;'>Rejected</label></div>")
            End If
            divMedication.InnerHtml = sb.ToString
        Catch ex As Exception
            gen.AddToLogFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl), ex, "", "")
            RunScript("ShowError('Error','Failed to Load Medication Sheet.');")
        End Try
    End Sub

    ''' <summary>
    ''' Returns an HTML table with the patient's ID, gender and age, name, date of birth, address,
    ''' admit date, room, region and bed. On any exception it logs and returns Nothing, which the
    ''' sheet builders then append as an empty line.
    ''' </summary>
    Public Function GenarateIpPatientInfo(Optional type As String = "") As String
        Dim dt As DataTable = New DataTable()
        Dim dtpt As DataTable
        Dim objIpBll As New Cylaza.Mediware.CAS.Domain.InPatientBLL
        Dim sb As New System.Text.StringBuilder
        Dim gen As New GenFunction
        Dim dtAdmissions As DataTable
        Try
            sb.Append("")
            sb.Append("<table width='100%' class='CommonTable  TableData' cellspacing='0' cellpadding='0' style='margin-top:0px;border-collapse:collapse;'>")
            sb.Append("<tbody><tr>")
            sb.Append("<td>Patient ID</td>")

            ' Only a missing ipno parameter triggers the Pt_No lookup. An empty value takes the
            ' other branch. The key match is case-insensitive, so "ipno" finds "IpNo".
            If Request("ipno") Is Nothing Then
                ' The patient info is read for the first admission listed for Pt_No. Pt_No itself,
                ' HTML-encoded, is shown as the Patient ID. If Pt_No is missing, ToString throws
                ' and the method returns Nothing.
                dtAdmissions = objIpBll.GetPatientAdmissonsList(Request("Pt_No"))
                If dtAdmissions.Rows.Count > 0 Then
                    dt = objIpBll.GetInPatientInfo(dtAdmissions.Rows(0)("IP_NO").ToString)
                    sb.Append("<td><strong>" & HttpUtility.HtmlEncode(Request("Pt_No").ToString) & "</strong></td>")
                End If
            Else
                ' This branch reads only the query string. A value supplied another way gives
                ' Nothing here, and ToString throws into the Catch.
                dt = objIpBll.GetInPatientInfo(Request.QueryString("ipno").ToString)
                sb.Append("<td><strong>" & HttpUtility.HtmlEncode(Request("Pt_No").ToString) & "</strong></td>")
            End If

            ' When no inpatient row is found, the result is just the opening table and the Patient
            ' ID cells.
            If dt.Rows.Count > 0 Then
                Dim Age As String = ""
                sb.Append("<td>Gender / Age</td>")
                ' Only positive parts are added. YearAge 45, MonthAge 3 and DayAge 0 give "45Y 3M
                ' ", and a null part is skipped before it is compared.
                If Not IsDBNull(dt.Rows(0)("YearAge")) AndAlso dt.Rows(0)("YearAge") > 0 Then
                    If Age <> "" Then
                        Age = Age & ""
                    End If
                    Age = Age & dt.Rows(0)("YearAge").ToString & "Y "
                End If
                If Not IsDBNull(dt.Rows(0)("MonthAge")) AndAlso dt.Rows(0)("MonthAge") > 0 Then
                    If Age <> "" Then
                        Age = Age & ""
                    End If
                    Age = Age & dt.Rows(0)("MonthAge").ToString & "M "
                End If
                If Not IsDBNull(dt.Rows(0)("DayAge")) AndAlso dt.Rows(0)("DayAge") > 0 Then
                    If Age <> "" Then
                        Age = Age & ""
                    End If
                    Age = Age & dt.Rows(0)("DayAge").ToString & "D"
                End If

                If Not IsDBNull(dt.Rows(0)("Gender")) Then
                    ' The gender is encoded, but the age is added as built. A null gender leaves
                    ' the whole cell empty, even when an age is known.
                    sb.Append("<td><strong>" & HttpUtility.HtmlEncode(dt.Rows(0)("Gender").ToString) & "/ " & Age & "</strong></td> ")
                Else
                    sb.Append("<td><strong></strong></td>")
                End If

                sb.Append("</tr>")
                sb.Append("<tr>")
                sb.Append("<td>Patient Name</td>")
                If Not IsDBNull(dt.Rows(0)("PatientName")) Then
                    ' StrConv with ProperCase capitalises each word, so "SAMPLE NAME" becomes
                    ' "Sample Name", before the result is HTML-encoded.
                    sb.Append("<td><strong>" & HttpUtility.HtmlEncode(StrConv(dt.Rows(0)("PatientName").ToString, VbStrConv.ProperCase)) & "</strong></td>")
                Else
                    sb.Append("<td><strong></strong></td>")
                End If

                sb.Append("<td >DOB</td>")
                If Not IsDBNull(dt.Rows(0)("PTD_DOB")) Then
                    sb.Append(" <td><strong>" & gen.GetDateString(CDate(dt.Rows(0)("PTD_DOB")), "dd/MM/yyyy") & "</strong></td>")
                Else
                    sb.Append(" <td><strong></strong></td>")
                End If
                sb.Append("</tr>")

                sb.Append(" <tr>")
                sb.Append("<td>Address</td>")
                If Not IsDBNull(dt.Rows(0)("address1")) Then
                    sb.Append(" <td><strong>" & HttpUtility.HtmlEncode(dt.Rows(0)("address1").ToString) & "</strong></td>")
                Else
                    sb.Append(" <td><strong></strong></td>")
                End If
                sb.Append("<td >Admit Date</td>")
                If Not IsDBNull(dt.Rows(0)("AdmitDate")) Then
                    ' The admit date keeps seconds and AM/PM. The date of birth above uses only
                    ' dd/MM/yyyy.
                    sb.Append("<td><strong>" & gen.GetDateString(CDate(dt.Rows(0)("AdmitDate")), "dd/MM/yyyy hh:mm:ss tt") & "</strong></td>")
                Else
                    sb.Append("<td><strong></strong></td>")
                End If

                sb.Append("</tr>")
                sb.Append(" <tr>")
                sb.Append("<td></td>")
                If Not IsDBNull(dt.Rows(0)("address2")) Then
                    sb.Append("<td><strong>" & HttpUtility.HtmlEncode(dt.Rows(0)("address2").ToString) & "")
                    If Not IsDBNull(dt.Rows(0)("address3")) Then
                        sb.Append("," & HttpUtility.HtmlEncode(dt.Rows(0)("address3").ToString) & " </strong></td>")
                    Else
                        sb.Append("</strong></td>")
                    End If
                Else
                    sb.Append("<td><strong></strong></td>")
                End If
                sb.Append("<td >Room</td>")
                If Not IsDBNull(dt.Rows(0)("RMC_DESC")) Then
                    sb.Append(" <td><strong>" & HttpUtility.HtmlEncode(dt.Rows(0)("RMC_DESC").ToString) & "</strong></td>")
                Else
                    sb.Append(" <td><strong></strong></td>")
                End If

                sb.Append("</tr>")

                Dim objPatientBLL As New Cylaza.Mediware.CAS.Domain.PatientBLL
                ' Single quotes in Pt_No are doubled, so a value containing an apostrophe stays
                ' inside the filter's string literal.
                dtpt = objPatientBLL.GetPatientList("PT_NO='" & Request("Pt_No").ToString.Replace("'", "''") & "'")
                sb.Append("<tr  style='border-bottom:1px solid;'>")
                sb.Append("<td >Region</td>")
                ' REGION is read from the first patient row, and null becomes an empty string. If
                ' no patient row is found, Rows(0) throws and the method returns Nothing.
                sb.Append("<td><strong>" & HttpUtility.HtmlEncode(IIf(IsDBNull(dtpt.Rows(0)("REGION")), "", dtpt.Rows(0)("REGION")).ToString) & "</strong></td>")
                sb.Append("<td >Bed</td>")
                If Not IsDBNull(dt.Rows(0)("BedNo")) Then
                    sb.Append(" <td><strong>" & HttpUtility.HtmlEncode(dt.Rows(0)("BedNo").ToString) & "</strong></td>")
                Else
                    sb.Append(" <td><strong></strong></td>")
                End If

                sb.Append("</tr>")

                sb.Append("</tr> </tbody></table>")
                sb.Append("</tr> </tbody></table>")
            End If


            Return sb.ToString


        Catch ex As Exception
            gen.AddToLogFile(("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl), ex, "", "")
            ' Callers append this Nothing with AppendLine, so a failure here drops just the
            ' patient block and the rest of the sheet still renders.
            Return Nothing
        End Try
    End Function


    ''' <summary>Orders two "hh:mm tt" times by the clock, so 08:00 AM comes before 02:00 PM.</summary>
    Private Shared Function CompareClockTimes(ByVal x As String, ByVal y As String) As Integer
        ' A string holding only a time of day parses to a DateTime on the current date. The
        ' comparison therefore reduces to clock time, so "02:00 PM" (14:00) sorts after "11:30
        ' AM".
        Return Date.Parse(x, Globalization.CultureInfo.InvariantCulture).CompareTo(Date.Parse(y, Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Registers client script on the page. When addScriptTag is True, the code is wrapped to run
    ''' on jQuery's document-ready. Every call in this page passes just the script, so it is
    ''' registered unwrapped.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag = True Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ' Blocks registered under the same type and key are dropped as duplicates. A timestamp to
        ' the second plus a random number gives each call its own key, so two errors raised within
        ' one second both still register.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") + CStr(Rnd(1500)), Script, True)
    End Sub

End Class
