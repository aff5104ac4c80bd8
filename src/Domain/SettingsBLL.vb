Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class SettingsBLL

        Public Function GetHospitalSettings() As HospitalSettingsDto
            Dim settings As New HospitalSettingsDto
            Dim dt As DataTable = GetDataTable("SELECT autodrugschedule FROM hospital_settings LIMIT 1")
            ' Without a settings row the DTO keeps its default "N". Otherwise the first row's
            ' value is copied as text, and a null becomes an empty string.
            If dt.Rows.Count > 0 Then
                settings.AutoDrugSChedule = dt.Rows(0)("autodrugschedule").ToString()
            End If
            Return settings
        End Function

    End Class

End Namespace
