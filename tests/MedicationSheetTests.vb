' The tests share one database and its settings row, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test seeds rows through SheetData and checks the HTML the running site serves. Admission
''' and patient numbers differ per test because Admit first deletes everything under the patient
''' number.
''' </summary>
Public Class MedicationSheetTests

    ''' <summary>
    ''' Seeds a once-only brought drug, an SOS drug and two regular prescriptions of one drug. Names
    ''' containing HIGH RISK make Prescribe set cmc_doubleverification to Y, and the test expects
    ''' cross-check marks on those drugs.
    ''' </summary>
    <Fact>
    Public Sub SheetForAnAdmissionShowsEachSectionAndDose()
        Admit("T1-IP", "T1-PT")
        Prescribe("T1-IP", "T1-ONCE", "ONCEDRUG", "O", "broughtdrug", "Y")
        Dose("T1-IP", "T1-ONCE", #1/10/2026 8:00:00 AM#, "ptd_giventime", #1/10/2026 8:05:00 AM#, "givuser", "Nurse Bea")
        Prescribe("T1-IP", "T1-SOS", "SOSDRUG HIGH RISK", "S")
        Dose("T1-IP", "T1-SOS", #1/10/2026 9:00:00 AM#, "ptd_rejectedtime", #1/10/2026 9:10:00 AM#, "rejectuser", "Nurse Cal", "rejectremarks", "Patient refused",
             "ptd_doubleverifiedtime", #1/10/2026 9:12:00 AM#, "ptc_doubleverifieduser", "Nurse Gil")
        Prescribe("T1-IP", "T1-REG", "REGDRUG HIGH RISK", "R")
        Dose("T1-IP", "T1-REG", #1/10/2026 6:00:00 AM#, "ptd_giventime", #1/10/2026 6:20:00 AM#, "givuser", "Nurse Dee",
             "istestdose", "Y", "ptc_testdoseremark", "no reaction", "ptd_doubleverifiedtime", #1/10/2026 6:25:00 AM#, "ptc_doubleverifieduser", "Nurse Eve")
        Dose("T1-IP", "T1-REG", #1/11/2026 6:00:00 AM#, "ptd_omittime", #1/11/2026 6:30:00 AM#, "omituser", "Nurse Fay", "omitreason", "Nil by mouth")
        ' pdc_slno 2 replaces Prescribe's default 1 because Insert keeps a column's last value.
        ' The dose below must repeat it to join this prescription.
        Prescribe("T1-IP", "T1-REG", "REGDRUG HIGH RISK", "R", "pdc_slno", "2")
        Dose("T1-IP", "T1-REG", #1/10/2026 6:00:00 AM#, "pdc_slno", "2", "ptd_rejectedtime", #1/10/2026 6:10:00 AM#, "rejectuser", "Nurse Ned", "rejectremarks", "BP < 90")

        Dim html As String = Page("IpNo=T1-IP&Pt_No=T1-PT")

        Assert.Contains("General Hospital", html)
        Assert.Contains("1 Hospital Road, Central District<br/>Phone : +1 555 0100, Email : info@hospital.example", html)
        Assert.Contains("<td>Patient ID</td><td><strong>T1-PT</strong></td>", html)
        ' The name is stored as JOHN SMITH, so the page is expected to show it in title case.
        Assert.Contains("<td>Patient Name</td><td><strong>John Smith</strong></td>", html)
        Assert.Contains("<strong>02/01/1980</strong>", html)
        Assert.Contains("<strong>Ward A</strong>", html)
        Assert.Contains("<strong>B-7</strong>", html)
        Assert.Contains("<strong>North</strong>", html)
        Assert.Contains("ONCE ONLY DRUGS", html)
        Assert.Contains("ONCEDRUG <span title='Brought Drug' class='ClsBD'>BD</span>", html)
        Assert.Contains("title='Given'/>Nurse Bea", html)
        Assert.Contains("SOS DRUGS", html)
        ' Block cuts from the drug name to the next divMedicine. This checks that the refusal
        ' time, the remark on its own line and the red cross-check cell come in that order.
        Assert.Contains("title='Refused'/>Nurse Cal (09:10)" & vbLf & "-Patient refused" & vbLf & "</td>" & vbLf &
                        "<td style='color: red;' class='TableData'>" & vbLf & "Nurse Gil (", Block(html, "SOSDRUG HIGH RISK"))
        Assert.Contains("REGULAR PRESCRIPTION", html)
        Dim regular As String = Block(html, "REGDRUG HIGH RISK")
        Assert.Contains("(TestDose" & vbLf & "-no reaction)", regular)
        Assert.Contains("title='Given'/>Nurse Dee (" & vbLf & "06:20)", regular)
        Assert.Contains("Cross Checked By *", regular)
        Assert.Contains("Nurse Eve (" & vbLf & "06:25)", regular)
        Assert.Contains("title='OMIT'/>Nurse Fay (06:30)" & vbLf & "-Nil by mouth", regular)
        ' Searching past the end of the first block reaches the slno 2 prescription's own block.
        Dim secondRegular As String = Block(html.Substring(html.IndexOf(regular) + regular.Length), "REGDRUG HIGH RISK")
        ' The remark's < must arrive HTML-encoded, and the slno 1 doses must not leak into this
        ' block.
        Assert.Contains("title='Refused'/>Nurse Ned (06:10)" & vbLf & "-BP &lt; 90", secondRegular)
        Assert.DoesNotContain("Nurse Dee", secondRegular)
        Assert.Contains("* Cross check of 2nd nurse in high risk medication", html)
        Assert.Contains("<label style='float: left; margin-left: 1px;'>Omit</label>", html)
    End Sub

    ''' <summary>
    ''' The first five drugs get advice statuses 1 to 5, which are expected to show as Stopped,
    ''' Continue, Stop After Course, Stat &amp; Continue and Stat. The sixth drug has no advice and
    ''' only a given dose.
    ''' </summary>
    <Fact>
    Public Sub AdviceStatusRowsFollowTheLatestAdvice()
        Admit("T2-IP", "T2-PT")
        Dim drugs = {"STOPPINGDRUG", "CONTINUINGDRUG", "COURSEDRUG", "STATCONTDRUG", "STATONLYDRUG", "FINISHEDDRUG"}
        For i As Integer = 0 To drugs.Length - 1
            Prescribe("T2-IP", "T2-" & i, drugs(i), "R")
            ' Nothing reaches the database as null through Sql, so every dose here stays pending
            ' except FINISHEDDRUG's.
            Dose("T2-IP", "T2-" & i, #1/10/2026 8:00:00 AM#, "ptd_giventime", If(drugs(i) = "FINISHEDDRUG", CObj(#1/10/2026 8:10:00 AM#), Nothing))
            If i < 5 Then Advise("T2-IP", "T2-" & i, CStr(i + 1), "remarks", "Rash")
        Next
        ' This Continue advice is dated before Advise's default date. Because only the newest
        ' advdate is read, the first drug stays Stopped.
        Advise("T2-IP", "T2-0", "2", "advdate", #1/11/2026#)

        Dim html As String = Page("IpNo=T2-IP&Pt_No=T2-PT")

        Dim stopped As String = Block(html, "STOPPINGDRUG")
        Assert.Contains(">Stopped</th>", stopped)
        Assert.Contains("Discontinued date: 12/01/2026 10:15<br />Discontinued by : Dr. House", stopped)
        Assert.Contains("<u>Discontinued reason</u> <br />Rash</th>", stopped)
        Assert.DoesNotContain(">Continue</th>", stopped)
        Assert.Contains(">Continue</th>", Block(html, "CONTINUINGDRUG"))
        Assert.Contains(">Stop After Course</th>", Block(html, "COURSEDRUG"))
        Assert.Contains(">Stat & Continue</th>", Block(html, "STATCONTDRUG"))
        Assert.Contains(">Stat</th>", Block(html, "STATONLYDRUG"))
        Assert.Contains(">Completed</th>", Block(html, "FINISHEDDRUG"))
    End Sub

    ''' <summary>
    ''' Without advice, the status comes from the prescription row and the pending-dose count.
    ''' ADVICEFINISHDRUG shows that a Continue advice still yields Completed once no dose is
    ''' pending.
    ''' </summary>
    <Fact>
    Public Sub WithoutAdviceTheStatusComesFromThePrescriptionAndItsPendingDoses()
        Admit("RULE-IP", "RULE-PT")
        ' pdc_completed S together with the discontinue fields is expected to show as Stopped with
        ' those details.
        Prescribe("RULE-IP", "R-1", "HALTEDDRUG", "R", "pdc_completed", "S", "discontdate", #1/11/2026 4:45:00 PM#,
                  "discontinuedby", "Dr. Grey", "imc_discontinuedreason", "Course changed")
        Prescribe("RULE-IP", "R-2", "ONESHOTDRUG", "R", "other_desc", "stat")
        Prescribe("RULE-IP", "R-3", "PENDINGDRUG", "R")
        Prescribe("RULE-IP", "R-4", "DONEDRUG", "R")
        Prescribe("RULE-IP", "R-5", "ADVICEFINISHDRUG", "R")
        Advise("RULE-IP", "R-5", "2")
        For Each code As String In {"R-1", "R-2", "R-3", "R-4", "R-5"}
            Dose("RULE-IP", code, #1/10/2026 8:00:00 AM#, "ptd_giventime", #1/10/2026 8:10:00 AM#)
        Next
        ' This dose has no times, which leaves PENDINGDRUG a pending count of 1, hence Continue.
        Dose("RULE-IP", "R-3", #1/11/2026 8:00:00 AM#)
        ' Refused and omitted doses are not pending, so DONEDRUG's count is 0 and it shows as
        ' Completed.
        Dose("RULE-IP", "R-4", #1/11/2026 8:00:00 AM#, "ptd_rejectedtime", #1/11/2026 8:05:00 AM#, "rejectuser", "Nurse Kim")
        Dose("RULE-IP", "R-4", #1/12/2026 8:00:00 AM#, "ptd_omittime", #1/12/2026 8:05:00 AM#, "omituser", "Nurse Kim")

        Dim html As String = Page("IpNo=RULE-IP&Pt_No=RULE-PT")
        Dim halted As String = Block(html, "HALTEDDRUG")
        Assert.Contains(">Stopped</th>", halted)
        Assert.Contains("Discontinued date: 11/01/2026 16:45<br />Discontinued by : Dr. Grey", halted)
        Assert.Contains("Course changed</th>", halted)
        Assert.Contains(">Stat</th>", Block(html, "ONESHOTDRUG"))
        Assert.Contains(">Continue</th>", Block(html, "PENDINGDRUG"))
        Assert.Contains(">Completed</th>", Block(html, "DONEDRUG"))
        Assert.Contains(">Completed</th>", Block(html, "ADVICEFINISHDRUG"))

        ' With doses scheduled on without end, a drug with none pending still continues.
        Sql("UPDATE hospital_settings SET autodrugschedule = 'Y'")
        ' Finally restores N, so later tests sharing the row see it even if the request throws.
        Try
            html = Page("IpNo=RULE-IP&Pt_No=RULE-PT")
        Finally
            Sql("UPDATE hospital_settings SET autodrugschedule = 'N'")
        End Try
        Assert.Contains(">Continue</th>", Block(html, "DONEDRUG"))
        Assert.Contains(">Continue</th>", Block(html, "ADVICEFINISHDRUG"))
    End Sub

    ''' <summary>
    ''' Omitted doses from the regular and SOS sections alike form one numbered list. The given dose
    ''' of the same drug is left out.
    ''' </summary>
    <Fact>
    Public Sub OmittedDosesAreListedUnderDrugsOmitted()
        Admit("T3-IP", "T3-PT")
        Prescribe("T3-IP", "T3-A", "OMITADRUG", "R")
        Dose("T3-IP", "T3-A", #1/10/2026 6:00:00 AM#, "ptd_omittime", #1/10/2026 6:30:00 AM#, "omituser", "Nurse Fay", "omitreason", "Nil by mouth")
        Dose("T3-IP", "T3-A", #1/10/2026 6:00:00 PM#, "ptd_giventime", #1/10/2026 6:05:00 PM#, "givuser", "Nurse Fay")
        Prescribe("T3-IP", "T3-B", "OMITBDRUG", "S")
        Dose("T3-IP", "T3-B", #1/11/2026 9:00:00 AM#, "ptd_omittime", #1/11/2026 9:15:00 AM#, "omituser", "Nurse Hal", "omitreason", "Asleep")
        Admit("T3-IP2", "T3-PT2")
        ' The second admission reuses the drug code, and Prescribe upserts the drug row. With only
        ' a given dose, that sheet must have no omitted list.
        Prescribe("T3-IP2", "T3-A", "OMITADRUG", "R")
        Dose("T3-IP2", "T3-A", #1/10/2026 6:00:00 AM#, "ptd_giventime", #1/10/2026 6:05:00 AM#, "givuser", "Nurse Fay")

        ' Cells flattens the markup into pipe-separated text. Each row holds its number, scheduled
        ' and omit times with two-digit years, drug, reason, nurse and the prescribing doctor.
        Assert.Equal("|DRUGS OMITTED|No.|Scheduled Time|Omit Time|Drug|Reason|Omitted By|Doctor|" &
                        "1|10/01/26 06:00|10/01/26 06:30|OMITADRUG|Nil by mouth|Nurse Fay|Dr. Grey|" &
                        "2|11/01/26 09:00|11/01/26 09:15|OMITBDRUG|Asleep|Nurse Hal|Dr. Grey|", Cells(Page("IpNo=T3-IP&Pt_No=T3-PT")))
        Dim withoutOmission As String = Page("IpNo=T3-IP2&Pt_No=T3-PT2")
        Assert.DoesNotContain("DRUGS OMITTED", withoutOmission)
        Assert.DoesNotContain("Omitted By", withoutOmission)
    End Sub

    ''' <summary>
    ''' ALPHADRUG is requested after BETADRUG. By default the sheet keeps the it_code order (T4-A
    ''' before T4-B), while either date-order flag puts the earlier request first.
    ''' </summary>
    <Fact>
    Public Sub RegularDrugsFollowTheDateOrderWhenAsked()
        Admit("T4-IP", "T4-PT")
        Prescribe("T4-IP", "T4-A", "ALPHADRUG", "R", "requestdate", #1/12/2026#)
        Prescribe("T4-IP", "T4-B", "BETADRUG", "R", "requestdate", #1/9/2026#)
        Dose("T4-IP", "T4-A", #1/12/2026 8:00:00 AM#)
        Dose("T4-IP", "T4-B", #1/12/2026 8:00:00 AM#)

        Dim byDrug As String = Page("IpNo=T4-IP&Pt_No=T4-PT")
        Assert.True(byDrug.IndexOf("ALPHADRUG") < byDrug.IndexOf("BETADRUG"))
        For Each query As String In {"&DateOrder=Y", "&DateOrderSlno=Y"}
            Dim byDate As String = Page("IpNo=T4-IP&Pt_No=T4-PT" & query)
            Assert.True(byDate.IndexOf("BETADRUG") < byDate.IndexOf("ALPHADRUG"), query)
        Next
    End Sub

    ''' <summary>
    ''' Schedule type N shows 12-hour times, and the Docode and ScheduleType values narrow which
    ''' drugs appear.
    ''' </summary>
    <Fact>
    Public Sub SheetWithoutTimeShowsTwelveHourTimesAndOneDoctor()
        Admit("T5-IP", "T5-PT")
        Prescribe("T5-IP", "T5-O", "NTONCEDRUG", "O", "pdc_scheduletype", "N")
        Dose("T5-IP", "T5-O", #1/10/2026 2:00:00 PM#, "ptd_giventime", #1/10/2026 2:05:00 PM#, "givuser", "Nurse Ivy")
        Prescribe("T5-IP", "T5-R", "NTREGDRUG", "R", "pdc_scheduletype", "N")
        Dose("T5-IP", "T5-R", #1/10/2026 8:00:00 PM#, "ptd_giventime", #1/10/2026 8:10:00 PM#, "givuser", "Nurse Jo")
        ' This SOS copy of the drug is found first by Block, so the SOS section must come before
        ' the regular one.
        Prescribe("T5-IP", "T5-R", "NTREGDRUG", "S", "pdc_scheduletype", "N", "pdc_slno", "2")
        Dose("T5-IP", "T5-R", #1/10/2026 10:00:00 AM#, "pdc_slno", "2", "ptd_giventime", #1/10/2026 10:05:00 AM#, "givuser", "Nurse Max")
        Prescribe("T5-IP", "T5-D", "NTOTHERDOC", "R", "pdc_scheduletype", "N", "do_code", "DR2")
        Dose("T5-IP", "T5-D", #1/10/2026 8:00:00 PM#, "do_code", "DR2")
        Prescribe("T5-IP", "T5-T", "NTTIMEDDRUG", "R")
        Dose("T5-IP", "T5-T", #1/10/2026 8:00:00 PM#)

        Dim html As String = Page("IpNo=T5-IP&Pt_No=T5-PT&ScheduleType=N&Docode=DR1")
        Assert.Contains("<td class='TableData'>02:00 PM</td>", html)
        Assert.Contains("Nurse Max (" & vbLf & "10:05 AM)", Block(html, "NTREGDRUG"))
        Assert.Contains("Nurse Jo (" & vbLf & "08:10 PM)", Block(html.Substring(html.IndexOf("REGULAR PRESCRIPTION")), "NTREGDRUG"))
        ' Docode=DR1 drops DR2's drug, and ScheduleType=N drops the drug without type N.
        Assert.DoesNotContain("NTOTHERDOC", html)
        Assert.DoesNotContain("NTTIMEDDRUG", html)
        Assert.Contains("NTOTHERDOC", Page("IpNo=T5-IP&Pt_No=T5-PT&ScheduleType=N"))
    End Sub

    ''' <summary>
    ''' With only Pt_No, the newest admission opens, because GetPatientAdmissonsList orders by
    ''' admitdate descending. An unknown patient gets the No Admission Found error.
    ''' </summary>
    <Fact>
    Public Sub PatientNumberAloneOpensTheNewestAdmission()
        Admit("T6-NEW", "T6-PT")
        ' This row is inserted directly, since Admit would delete the patient's other admissions.
        Insert("admission", "ip_no", "T6-OLD", "pt_no", "T6-PT", "admitdate", #6/1/2025#)
        Prescribe("T6-NEW", "T6-N", "NEWDRUG", "R")
        Dose("T6-NEW", "T6-N", #1/10/2026 8:00:00 AM#)
        Prescribe("T6-OLD", "T6-O", "OLDDRUG", "R")
        Dose("T6-OLD", "T6-O", #6/2/2025 8:00:00 AM#)

        Dim html As String = Page("Pt_No=T6-PT")
        Assert.Contains("NEWDRUG", html)
        Assert.DoesNotContain("OLDDRUG", html)
        Assert.Contains("<td>Patient Name</td><td><strong>John Smith</strong></td>", html)
        Assert.Contains("ShowError('Error','No Admission Found');", Page("Pt_No=T6-NOBODY"))
    End Sub

    <Fact>
    Public Sub CalledFromThePatientRecordTheHeadScriptHidesTheTitleBar()
        Dim html As String = Page("CallFrom=PR")
        Assert.Contains("if ('PR' == ""PR"") {" & vbCrLf & "                $('.TitleDisplay,#imgbtnclose').hide();", html)
        Assert.Contains("<div class=""TitleDisplay"">", html)
        Assert.Contains("id=""imgbtnclose""", html)
        Assert.Contains("if ('x\u0027y' == ""PR"")", Page("CallFrom=x%27y"))
    End Sub

    <Fact>
    Public Sub ThePrintLinkPrintsThePage()
        Assert.Matches("<a href=""javascript:window.print\(\);"">\s*<img src=""../Img/Icon_Print.jpg""", Page("IpNo=NONE"))
    End Sub

    ''' <summary>
    ''' With no prescriptions, the sheet shows only the no-data message.
    ''' </summary>
    <Fact>
    Public Sub AnAdmissionWithoutDrugsSaysSo()
        Admit("T9-IP", "T9-PT")
        Dim html As String = Page("IpNo=T9-IP&Pt_No=T9-PT")
        Assert.Contains("<div id='divNoData'>No Drug Scheduled.</div>", html)
        Assert.DoesNotContain("DRUGS OMITTED", html)
    End Sub

    ''' <summary>
    ''' Renaming the hospital table makes the hospital query fail. The page must then show the load
    ''' error, and the log must gain the method label, request path and Npgsql exception.
    ''' </summary>
    <Fact>
    Public Sub AFailureIsLoggedAndShown()
        Dim site As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test output folder until one containing a site folder is found.
        Do Until IO.Directory.Exists(IO.Path.Combine(site, "site"))
            site = IO.Path.GetDirectoryName(site.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        Dim log As String = IO.Path.Combine(site, "site", "App_Data", "MedicationSheet.log")
        ' The prior log length marks where this request's text begins; a missing log counts as 0.
        Dim before As Long = If(IO.File.Exists(log), New IO.FileInfo(log).Length, 0)
        Admit("T10-IP", "T10-PT")
        Dim html As String
        Sql("ALTER TABLE hospital RENAME TO hospital_away")
        Try
            html = Page("IpNo=T10-IP&Pt_No=T10-PT")
        Finally
            Sql("ALTER TABLE hospital_away RENAME TO hospital")
        End Try

        Assert.Contains("ShowError('Error','Failed to Load Medication Sheet.');", html)
        Dim written As String = IO.File.ReadAllText(log).Substring(CInt(before))
        Assert.Contains("Method : LoadMedicationSheet", written)
        Assert.Contains("Exception Path : /NS/MedicationSheet.aspx?IpNo=T10-IP&Pt_No=T10-PT", written)
        Assert.Contains("Npgsql.PostgresException", written)
    End Sub

    ''' <summary>
    ''' A birth on the first of the month, 14 months back, gives 1Y 2M plus Day-1 days (1Y 2M 14D on
    ''' the 15th, no day part on the 1st). A birth ten days back gives only 10D.
    ''' </summary>
    <Fact>
    Public Sub TheAgeIsSplitIntoYearsMonthsAndDays()
        Dim firstOfMonth As Date = Today.AddDays(1 - Today.Day)
        ' The trailing ptd_dob replaces Admit's default birth date, because Insert keeps a
        ' column's last value.
        Admit("AGE-IP1", "AGE-PT1", "ptd_dob", firstOfMonth.AddMonths(-14))
        Admit("AGE-IP2", "AGE-PT2", "ptd_dob", Today.AddDays(-10))

        Assert.Contains("<td><strong>Male/ 1Y 2M " & If(Today.Day > 1, (Today.Day - 1) & "D", "") & "</strong></td>", Page("IpNo=AGE-IP1&Pt_No=AGE-PT1"))
        Assert.Contains("<td><strong>Male/ 10D</strong></td>", Page("IpNo=AGE-IP2&Pt_No=AGE-PT2"))
    End Sub

End Class
