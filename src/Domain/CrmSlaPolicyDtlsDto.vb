Namespace Cylaza.Mediware.CAS.Domain
    ' The response and resolution times of one priority in an SLA policy.
    Public Class CrmSlaPolicyDtlsDto
        Public Property CP_CODE As Integer
        ''' <summary>
        ''' With SPC_RESPTYPE (MIN, HRS, DAY or MON) this is the time as entered; SPN_RESPWITHINMINS
        ''' holds it in minutes, e.g. 3 HRS gives 180. The resolve fields pair the same way.
        ''' </summary>
        Public Property SPN_RESPWITH As Double
        Public Property SPC_RESPTYPE As String
        Public Property SPN_RESPWITHINMINS As Double
        Public Property SPN_RESOLVEWITH As Double
        Public Property SPC_RESOLVETYPE As String
        Public Property SPN_RESOLVEWITHINMINS As Double
        Public Property BH_SLNO As Integer
        Public Property SPC_ESCALATIONEMAIL As String
        Public Property US_CODE As String
        Public Property SPD_EDDATE As Date
    End Class
End Namespace
