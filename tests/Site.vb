Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' The site under test (started by ./start.sh) and its database: rows in, pages out.
''' </summary>
Public Module Site

    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("CRMPRINT_URL"), "http://127.0.0.1:8080")
    Public ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("CRMPRINT_DB"), "Host=127.0.0.1;Port=5432;Database=crmprint;Username=crmprint;Password=crmprint")

    Public Const HospitalName As String = "Test General Hospital"

    ''' <summary>Runs SQL with the values as @p0, @p1, ...</summary>
    Public Sub Sql(ByVal text As String, ByVal ParamArray values() As Object)
        Using connection As New NpgsqlConnection(ConnectionString)
            connection.Open()
            Using command As New NpgsqlCommand(text, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("p" & i, If(values(i), CObj(DBNull.Value)))
                Next
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>The hospital H1 and a patient of it, the patient's earlier rows removed.</summary>
    Public Sub AddPatient(ByVal ptNo As String, ByVal fullName As String)
        Sql("INSERT INTO hospital VALUES ('H1', @p0, '12 Main St', NULL, NULL, NULL, '555-0100', NULL) ON CONFLICT (ho_code) DO UPDATE" &
            " SET (hospital_name, address1, address2, address3, address4, phone, email) = (@p0, '12 Main St', NULL, NULL, NULL, '555-0100', NULL)", HospitalName)
        For Each table As String In {"insurance_request", "insurance_approval", "insurance_policy", "bill_line", "procedure_order", "lab_bill", "visit"}
            Sql("DELETE FROM " & table & " WHERE pt_no = @p0", ptNo)
        Next
        Sql("DELETE FROM patient WHERE pt_no = @p0", ptNo)
        Sql("INSERT INTO patient (pt_no, salutation, full_name, gender, dob, address, phone, mobile)" &
            " VALUES (@p0, 'Mr', @p1, 'M', @p2, '1 Elm Road', '', '555-2222')", ptNo, fullName, Date.Today.AddYears(-40).AddDays(-1))
    End Sub

    ''' <summary>A browser session, signed in through the stand-in with the values given.</summary>
    Public Function SignIn(ByVal query As String) As HttpClient
        Dim client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = False})
        client.BaseAddress = New Uri(BaseUrl)
        client.GetStringAsync("/stubs/SignIn.ashx?" & query).Wait()
        Return client
    End Function

    ''' <summary>The print page's HTML for the query.</summary>
    Public Function Print(ByVal client As HttpClient, ByVal query As String) As String
        Return client.GetStringAsync("/CRM/CRMPrint.aspx?" & query).Result
    End Function

    ''' <summary>The report part of the page: what the code put in PrintAreaDiv.</summary>
    Public Function Report(ByVal page As String) As String
        Dim start As Integer = page.IndexOf("<div id=""PrintAreaDiv""")
        Return If(start < 0, "", page.Substring(start))
    End Function

    ''' <summary>The report's table closed before its footer, so the footer prints below it.</summary>
    Public Const TableThenFooter As String = "</table>\s*</div>\s*<div class=""ReportFooter"">"

    ''' <summary>The text of the report: tags dropped, entities decoded, white space folded to one space.</summary>
    Public Function Text(ByVal html As String) As String
        Return Regex.Replace(WebUtility.HtmlDecode(Regex.Replace(html, "<[^>]*>", " ")), "\s+", " ")
    End Function

End Module
