Imports Xunit

''' <summary>The patient reports, each through the page as the site serves it.</summary>
Public Class PatientReportTests

    <Fact>
    Public Sub PatientVisitListsTheVisitsUnderTheHeaders()
        AddPatient("T-VISIT", "JOHN SMITH")
        Sql("INSERT INTO visit (vs_no, pt_no, ho_code, visit_time, doctor_salutation, doctor_name, speciality, visit_type) VALUES" &
            " ('T-VISIT-1', 'T-VISIT', 'H1', '2026-12-01 09:10', 'dr', 'ANNA LEE', 'CARDIOLOGY', 'NEW')," &
            " ('T-VISIT-2', 'T-VISIT', 'H1', '2026-12-05 10:00', 'dr', 'BOB KING', 'GENERAL MEDICINE', 'REVIEW')")
        Dim shown As String = Text(Report(Print(SignIn("UserName=jane doe&HoCode=H1&CRMPtno=T-VISIT"), "Page=PatientVisit")))
        Assert.Contains(HospitalName & " 12 Main StPhone : 555-0100", shown)
        Assert.Contains("Patient Visit Details", shown)
        Assert.Contains("Patient ID : T-VISIT Name : Mr JOHN SMITH Gender : Male", shown)
        Assert.Contains("Age : 40 ", shown)
        Assert.Contains("Mobile : 555-2222", shown)
        Assert.Contains("1 01/12/2026 Dr Anna Lee Cardiology New 2 05/12/2026 Dr Bob King General Medicine Review", shown)
        Assert.Contains("Printed By : Jane Doe", shown)
    End Sub

End Class
