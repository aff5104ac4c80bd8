Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class HospitalBLL

        ''' <summary>The hospital's row: name, address lines, phone and e-mail.</summary>
        Public Function RetrieveAsDt() As DataTable
            Return GetDataTable("SELECT hospitalname, hospitaladdress1, hospitaladdress2, hospitaladdress3, hospitaladdress4, hospitalphone, hospitalemail FROM hospital LIMIT 1")
        End Function

    End Class

End Namespace
