Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' The hospital whose name and address head every printed report.
    ''' </summary>
    Public Class HospitalBLL

        Public Function RetrieveAsDt() As DataTable
            Return Query("SELECT hospital_name AS HospitalName, address1 AS HospitalAddress1, address2 AS HospitalAddress2," &
                         " address3 AS HospitalAddress3, address4 AS HospitalAddress4, phone AS HospitalPhone, email AS HospitalEmail" &
                         " FROM hospital ORDER BY ho_code")
        End Function

    End Class

End Namespace
