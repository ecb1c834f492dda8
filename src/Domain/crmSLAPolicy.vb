Namespace Cylaza.Mediware.CAS.Domain
    ' The header of an SLA policy. SLA_CODE 0 marks a policy not stored yet.
    Public Class crmSLAPolicy
        Public Property SLA_CODE As Integer
        Public Property SLC_POLICYNAME As String
        Public Property SLC_POLICYDESC As String
        Public Property SLC_STATUS As String
        Public Property US_CODE As String
        Public Property SLD_EDDATE As Date
        Public Property ListDetailDTO As List(Of CrmSlaPolicyDtlsDto)
    End Class
End Namespace
