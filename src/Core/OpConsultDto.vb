Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' An outpatient consultation. The print page only creates one.
    ''' </summary>
    Public Class OpConsultDto
    End Class

End Namespace
