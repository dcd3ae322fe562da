Imports System.Net
Imports Xunit

''' <summary>What every report rests on: the session check and the failure path.</summary>
Public Class PageTests

    ''' <summary>
    ''' The session gets a patient and a hospital but no UserName. The page must answer with a
    ''' redirect to "/" and not print, so neither the patient nor the visit's doctor may appear in
    ''' the body.
    ''' </summary>
    <Fact>
    Public Sub NotSignedInIsSentToTheRootWithNoReport()
        AddPatient("T-REFUSE", "REFUSED PATIENT")
        Sql("INSERT INTO visit (vs_no, pt_no, ho_code, visit_time, doctor_name) VALUES ('T-REFUSE-1', 'T-REFUSE', 'H1', '2026-03-01 09:00', 'ANNA LEE')")
        Dim client = SignIn("CRMPtno=T-REFUSE&HoCode=H1")
        Dim response = client.GetAsync("/CRM/CRMPrint.aspx?Page=PatientVisit").Result
        Dim body As String = response.Content.ReadAsStringAsync().Result
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.Equal("/", response.Headers.Location.OriginalString)
        Assert.DoesNotContain("REFUSED PATIENT", body)
        Assert.DoesNotContain("Anna Lee", body)
    End Sub

    ''' <summary>
    ''' UserName and HoCode are set but CRMPtno is not. The page must still render its error script,
    ''' calling ShowError with "Print Failed ".
    ''' </summary>
    <Fact>
    Public Sub NoPatientChosenPrintsFailed()
        Dim page As String = Print(SignIn("UserName=jane&HoCode=H1"), "Page=PatientVisit")
        Assert.Contains("ShowError('Error','Print Failed ');", page)
        Assert.Contains("function ShowError(title, message)", page)
    End Sub

End Class
