Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>The hospital's settings that the medication sheet reads.</summary>
    Public Class HospitalSettingsDto

        ''' <summary>"Y" when doses are scheduled on without end, so a drug with none pending still continues.</summary>
        Public Property AutoDrugSChedule As String = "N"

    End Class

End Namespace
