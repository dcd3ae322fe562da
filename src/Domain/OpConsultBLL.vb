Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Outpatient consultation data. The print page only creates one.
    ''' </summary>
    Public Class OpConsultBLL
    End Class

End Namespace
