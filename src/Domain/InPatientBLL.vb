Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class InPatientBLL

        ''' <summary>The patient's admissions, newest first.</summary>
        Public Function GetPatientAdmissonsList(ByVal ptNo As String) As DataTable
            Return GetDataTable("SELECT ip_no, pt_no, admitdate FROM admission WHERE pt_no = @ptNo ORDER BY admitdate DESC, ip_no DESC", "ptNo", ptNo)
        End Function

        ''' <summary>The admission with its patient: age in years, months and days, name, birth date, address, room and bed.</summary>
        Public Function GetInPatientInfo(ByVal ipNo As String) As DataTable
            Return GetDataTable(
                "SELECT date_part('year', age(current_date, p.ptd_dob))::int AS yearage," &
                " date_part('month', age(current_date, p.ptd_dob))::int AS monthage," &
                " date_part('day', age(current_date, p.ptd_dob))::int AS dayage," &
                " p.gender, p.patientname, p.ptd_dob, p.address1, p.address2, p.address3," &
                " a.ip_no, a.admitdate, a.room AS rmc_desc, a.bedno" &
                " FROM admission a JOIN patient p ON p.pt_no = a.pt_no WHERE a.ip_no = @ipNo", "ipNo", ipNo)
        End Function

    End Class

End Namespace
