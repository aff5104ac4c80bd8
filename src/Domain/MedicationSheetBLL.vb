Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' The columns ip_no, do_code, it_code and pdc_slno together identify one prescription, and the
    ''' scheduled_dose and drug_advice rows read here are matched to a prescription on that same
    ''' key.
    ''' </summary>
    Public Class MedicationSheetBLL

        ''' <summary>
        ''' One row per scheduled dose of the admission's prescriptions, the doses of one
        ''' prescription together and in time order. An empty doctor code or schedule type
        ''' takes every prescription.
        ''' </summary>
        Public Function LoadMedicationSheet(ByVal ipNo As String, ByVal doCode As String, ByVal scheduleType As String) As DataTable
            ' Inner joins keep only prescriptions that have at least one scheduled dose and
            ' matching drug and doctor rows, so an admission whose prescriptions have no doses
            ' yields no rows. Database.AddParameters sends Nothing as an empty string, so passing
            ' Nothing for doCode or scheduleType also takes every prescription.
            Return GetDataTable(
                "SELECT p.ip_no, p.do_code, p.it_code, p.pdc_slno, g.itc_desc, d.doc_name, p.pdc_dosage, p.pdc_strength, p.mr_desc," &
                " p.pdc_sos, p.ptc_onceonly, p.broughtdrug, g.cmc_doubleverification, p.requestdate, p.enteredby," &
                " s.ptd_datetime, s.ptd_giventime, s.givuser, s.istestdose, s.ptc_testdoseremark," &
                " s.ptd_rejectedtime, to_char(s.ptd_rejectedtime, 'HH24:MI') AS rejecttime, s.rejectuser, s.rejectremarks," &
                " s.ptd_omittime, to_char(s.ptd_omittime, 'HH24:MI') AS omittime, s.omituser, s.omitreason AS rmc_desc," &
                " s.ptd_doubleverifiedtime, s.ptc_doubleverifieduser" &
                " FROM prescription p" &
                " JOIN scheduled_dose s ON s.ip_no = p.ip_no AND s.do_code = p.do_code AND s.it_code = p.it_code AND s.pdc_slno = p.pdc_slno" &
                " JOIN drug g ON g.it_code = p.it_code JOIN doctor d ON d.do_code = p.do_code" &
                " WHERE p.ip_no = @ipNo AND (@doCode = '' OR p.do_code = @doCode) AND (@scheduleType = '' OR p.pdc_scheduletype = @scheduleType)" &
                " ORDER BY p.it_code, p.do_code, p.pdc_slno, s.ptd_datetime",
                "ipNo", ipNo, "doCode", doCode, "scheduleType", scheduleType)
        End Function

        ''' <summary>The prescription's latest advice, or no row.</summary>
        Public Function GetLastStatusForPrescribedMedicine(ByVal ipNo As String, ByVal doCode As String, ByVal itCode As String, ByVal slno As String) As DataTable
            ' The newest advdate wins and adv_id breaks ties, so LIMIT 1 gives zero or one row.
            ' The left join keeps the advice when advised_by matches no doctor, leaving docname
            ' null. discontdate and prescdate are the same advdate text under two names.
            Return GetDataTable(
                "SELECT a.advstatus, to_char(a.advdate, 'DD/MM/YYYY HH24:MI') AS discontdate, a.username, a.remarks AS imc_discontinuedreason," &
                " to_char(a.advdate, 'DD/MM/YYYY HH24:MI') AS prescdate, d.doc_name AS docname" &
                " FROM drug_advice a LEFT JOIN doctor d ON d.do_code = a.advised_by" &
                " WHERE a.ip_no = @ipNo AND a.do_code = @doCode AND a.it_code = @itCode AND a.pdc_slno = @slno" &
                " ORDER BY a.advdate DESC, a.adv_id DESC LIMIT 1",
                "ipNo", ipNo, "doCode", doCode, "itCode", itCode, "slno", slno)
        End Function

        ''' <summary>The prescription's own state: completed flag, when and why it was stopped, and its frequency.</summary>
        Public Function GetDrugschedulestatus(ByVal ipNo As String, ByVal slno As String, ByVal itCode As String) As DataTable
            ' There is no doctor filter, so every doctor's prescription of this drug with this
            ' serial number comes back, ordered by do_code. discontinuedby is renamed username to
            ' match the advice query's column.
            Return GetDataTable(
                "SELECT pdc_completed, to_char(discontdate, 'DD/MM/YYYY HH24:MI') AS discontdate, discontinuedby AS username," &
                " imc_discontinuedreason, other_desc FROM prescription" &
                " WHERE ip_no = @ipNo AND pdc_slno = @slno AND it_code = @itCode ORDER BY do_code",
                "ipNo", ipNo, "slno", slno, "itCode", itCode)
        End Function

        ''' <summary>How many of the prescription's scheduled doses are neither given, refused nor omitted.</summary>
        Public Function GetDrugscheduleCompletedstatus(ByVal ipNo As String, ByVal slno As String, ByVal itCode As String) As Double
            ' count(*) always yields one row, so ExecuteScalar returns a number here for CDbl to
            ' convert. A dose with any of the three times set is not counted: one given, one
            ' refused and one omitted dose give 0.
            Return CDbl(GetScalar(
                "SELECT count(*) FROM scheduled_dose WHERE ip_no = @ipNo AND pdc_slno = @slno AND it_code = @itCode" &
                " AND ptd_giventime IS NULL AND ptd_rejectedtime IS NULL AND ptd_omittime IS NULL",
                "ipNo", ipNo, "slno", slno, "itCode", itCode))
        End Function

    End Class

End Namespace
