Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Patient data. The print page only creates one.
    ''' </summary>
    Public Class PatientBLL
    End Class

End Namespace
