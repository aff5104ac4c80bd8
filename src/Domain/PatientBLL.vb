Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class PatientBLL

        ''' <summary>The patients that match the caller's SQL condition, such as PT_NO='...'.</summary>
        Public Function GetPatientList(ByVal filter As String) As DataTable
            Return GetDataTable("SELECT pt_no, patientname, gender, ptd_dob, region FROM patient WHERE " & filter & " ORDER BY pt_no")
        End Function

    End Class

End Namespace
