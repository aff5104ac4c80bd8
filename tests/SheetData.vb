''' <summary>
''' Adds rows to the running site's database and reads the page as the host serves it.
''' </summary>
Public Module SheetData

    Public Const ConnectionString As String = "Host=127.0.0.1;Port=5439;Database=mediware;Username=postgres"

    Public Sub Sql(ByVal text As String, ByVal ParamArray values As Object())
        Using con As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand(text, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
            Next
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Inserts one row: the column names and values in turn, a later value of a column replacing an earlier one.</summary>
    Public Sub Insert(ByVal table As String, ByVal ParamArray columnsAndValues As Object())
        Dim row As New Dictionary(Of String, Object)
        For i As Integer = 0 To columnsAndValues.Length - 1 Step 2
            row(CStr(columnsAndValues(i))) = columnsAndValues(i + 1)
        Next
        Dim names = Enumerable.Range(0, row.Count).Select(Function(i) "@p" & i)
        Sql("INSERT INTO " & table & " (" & String.Join(", ", row.Keys) & ") VALUES (" & String.Join(", ", names) & ") ON CONFLICT DO NOTHING", row.Values.ToArray())
    End Sub

    ''' <summary>A new admission of a new patient, with whatever an earlier run left removed.</summary>
    Public Sub Admit(ByVal ipNo As String, ByVal ptNo As String, ByVal ParamArray patient As Object())
        For Each table As String In {"drug_advice", "scheduled_dose", "prescription"}
            Sql("DELETE FROM " & table & " WHERE ip_no IN (SELECT ip_no FROM admission WHERE pt_no = @p0)", ptNo)
        Next
        Sql("DELETE FROM admission WHERE pt_no = @p0", ptNo)
        Sql("DELETE FROM patient WHERE pt_no = @p0", ptNo)
        Insert("patient", {"pt_no", ptNo, "patientname", "JOHN SMITH", "gender", "Male", "ptd_dob", #1/2/1980#,
               "address1", "12 Elm Street", "address2", "Northside", "address3", "Springfield", "region", "North"}.Concat(patient).ToArray())
        Insert("admission", "ip_no", ipNo, "pt_no", ptNo, "admitdate", #1/5/2026 9:30:00 AM#, "room", "Ward A", "bedno", "B-7")
        Insert("doctor", "do_code", "DR1", "doc_name", "Dr. Grey")
        Insert("doctor", "do_code", "DR2", "doc_name", "Dr. House")
    End Sub

    ''' <summary>A prescription by DR1 of a drug; kind is "R" regular, "S" SOS or "O" once only; more columns may follow.</summary>
    Public Sub Prescribe(ByVal ipNo As String, ByVal itCode As String, ByVal drugName As String, ByVal kind As String, ByVal ParamArray more As Object())
        Sql("INSERT INTO drug (it_code, itc_desc, cmc_doubleverification) VALUES (@p0, @p1, @p2)" &
            " ON CONFLICT (it_code) DO UPDATE SET itc_desc = @p1, cmc_doubleverification = @p2", itCode, drugName, If(drugName.Contains("HIGH RISK"), "Y", "N"))
        Insert("prescription", {"ip_no", ipNo, "do_code", "DR1", "it_code", itCode, "pdc_slno", "1",
            "pdc_dosage", "1 tab", "pdc_strength", "500 mg", "mr_desc", "Oral", "pdc_sos", If(kind = "S", "Y", "N"),
            "ptc_onceonly", If(kind = "O", "Y", "N"), "requestdate", #1/10/2026 7:00:00 AM#, "enteredby", "Nurse Ann"}.Concat(more).ToArray())
    End Sub

    ''' <summary>A scheduled dose of DR1's first prescription of the drug; more columns, such as "givuser", "Ann", may follow.</summary>
    Public Sub Dose(ByVal ipNo As String, ByVal itCode As String, ByVal due As Date, ByVal ParamArray more As Object())
        Insert("scheduled_dose", {"ip_no", ipNo, "do_code", "DR1", "it_code", itCode, "pdc_slno", "1", "ptd_datetime", due}.Concat(more).ToArray())
    End Sub

    ''' <summary>A doctor's advice on DR1's first prescription of the drug.</summary>
    Public Sub Advise(ByVal ipNo As String, ByVal itCode As String, ByVal status As String, ByVal ParamArray more As Object())
        Insert("drug_advice", {"ip_no", ipNo, "do_code", "DR1", "it_code", itCode, "pdc_slno", "1", "advstatus", status,
               "advdate", #1/12/2026 10:15:00 AM#, "advised_by", "DR2", "username", "Dr. House"}.Concat(more).ToArray())
    End Sub

    Public Function Page(ByVal query As String) As String
        Using client As New WebClient()
            client.Encoding = Text.Encoding.UTF8
            Return client.DownloadString("http://127.0.0.1:8080/NS/MedicationSheet.aspx?" & query)
        End Using
    End Function

    ''' <summary>The part of the sheet from the drug's name to the next drug's block.</summary>
    Public Function Block(ByVal html As String, ByVal drugName As String) As String
        Dim start As Integer = html.IndexOf(drugName)
        Assert.True(start >= 0, drugName & " is not on the sheet")
        Dim finish As Integer = html.IndexOf("<div id='divMedicine'>", start)
        Return html.Substring(start, If(finish < 0, html.Length, finish) - start)
    End Function

    ''' <summary>The text of the page's cells from the omitted-drugs list on, each ended by "|".</summary>
    Public Function Cells(ByVal html As String) As String
        Dim text As String = html.Substring(html.IndexOf("<div id=""DivOmitList"""))
        Return Regex.Replace(Regex.Replace(text, "\s*<[^>]*>\s*", "|"), "\|+", "|")
    End Function

End Module
