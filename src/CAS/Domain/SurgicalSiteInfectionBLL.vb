Namespace Cylaza.Mediware.CAS.Domain
    Public Class SurgicalSiteInfectionBLL
    End Class
End Namespace
