Namespace Cylaza.Mediware.CAS.Core
    ' The CRM's SLA policy data, kept in PostgreSQL (tables in src/schema.sql).
    Public Class CrmBLL
        ''' <summary>
        ''' Read once per instance; each method below opens its own connection from this string
        ''' rather than sharing one.
        ''' </summary>
        Private ReadOnly _connString As String = ConfigurationManager.ConnectionStrings("CrmDb").ConnectionString

        ' The policies stored under the given upper-cased name, whatever their case.
        Public Function CheckingPolicyDuplication(ByVal strPolicyName As String) As DataTable
            ' Only the column is upper-cased here, so the caller must pass the name already
            ' upper-cased: a stored "Silver" is found by "SILVER" but not by "Silver". An empty
            ' table means the name is free.
            Return GetData("SELECT * FROM crm_slapolicy_mast WHERE UPPER(slc_policyname) = @name", "name", strPolicyName)
        End Function

        Public Function GetSLAPolicyMast(ByVal slaCode As Integer) As DataTable
            ' An empty table comes back for a code with no header row, such as 0 for a policy not
            ' stored yet.
            Return GetData("SELECT * FROM crm_slapolicy_mast WHERE sla_code = @code", "code", slaCode)
        End Function

        Public Function GetSLAPOlicyDtl(ByVal slaCode As Integer) As DataTable
            ' Only priorities that have a stored detail row appear here, so the caller must allow
            ' for priorities missing from this table.
            Return GetData("SELECT * FROM crm_slapolicy_dtl WHERE sla_code = @code", "code", slaCode)
        End Function

        ' Upper-case aliases, as the page binds these columns by name.
        Public Function GetPriority() As DataTable
            ' Ordered by cp_code, so the page lists the priorities in code order.
            Return GetData("SELECT cp_code AS ""CP_CODE"", cp_name AS ""CP_NAME"" FROM crm_priority ORDER BY cp_code")
        End Function

        Public Function GetBusinessHrs() As DataTable
            Return GetData("SELECT bh_slno AS ""BH_SLNO"", bhc_name AS ""BHC_NAME"" FROM crm_businesshrs ORDER BY bh_slno")
        End Function

        ' Inserts a policy with SLA_CODE 0, else updates it and replaces its detail rows, in one transaction.
        Public Function SaveSLAPolicy(ByVal sla As crmSLAPolicy) As Boolean
            Try
                Using con As New NpgsqlConnection(_connString)
                    con.Open()
                    Using tran As NpgsqlTransaction = con.BeginTransaction()
                        ' One command carries both the header update and the removal of the
                        ' policy's detail rows; for a new policy only its text is swapped below,
                        ' and the same parameters serve the INSERT.
                        Dim cmd As New NpgsqlCommand("UPDATE crm_slapolicy_mast SET slc_policyname = @name, slc_policydesc = @desc, slc_status = @status, us_code = @user, sld_eddate = @date WHERE sla_code = @code; DELETE FROM crm_slapolicy_dtl WHERE sla_code = @code", con, tran)
                        With cmd.Parameters
                            .AddWithValue("code", sla.SLA_CODE)
                            .AddWithValue("name", sla.SLC_POLICYNAME)
                            .AddWithValue("desc", sla.SLC_POLICYDESC)
                            .AddWithValue("status", sla.SLC_STATUS)
                            .AddWithValue("user", sla.US_CODE)
                            .AddWithValue("date", sla.SLD_EDDATE)
                        End With
                        If sla.SLA_CODE = 0 Then
                            cmd.CommandText = "INSERT INTO crm_slapolicy_mast (slc_policyname, slc_policydesc, slc_status, us_code, sld_eddate) VALUES (@name, @desc, @status, @user, @date) RETURNING sla_code"
                            ' RETURNING hands back the generated code, which is written into sla
                            ' so that the detail inserts below use it, and so does the caller
                            ' after a True result.
                            sla.SLA_CODE = cmd.ExecuteScalar()
                        Else
                            ' The update path deletes every detail row of the policy and the loop
                            ' below inserts the list again, so a priority left out of
                            ' ListDetailDTO loses its row.
                            cmd.ExecuteNonQuery()
                        End If
                        ' A Nothing list throws here, which is caught below like any other
                        ' failure.
                        For Each _dtl As CrmSlaPolicyDtlsDto In sla.ListDetailDTO
                            Dim cmdDtl As New NpgsqlCommand("INSERT INTO crm_slapolicy_dtl (sla_code, cp_code, spn_respwith, spc_resptype, spn_respwithinmins, spn_resolvewith, spc_resolvetype, spn_resolvewithinmins, bh_slno, spc_escalationemail, us_code, spd_eddate) VALUES (@code, @cp, @resp, @resptype, @respmins, @resv, @resvtype, @resvmins, @bh, @esc, @user, @date)", con, tran)
                            With cmdDtl.Parameters
                                .AddWithValue("code", sla.SLA_CODE)
                                .AddWithValue("cp", _dtl.CP_CODE)
                                .AddWithValue("resp", _dtl.SPN_RESPWITH)
                                .AddWithValue("resptype", _dtl.SPC_RESPTYPE)
                                .AddWithValue("respmins", _dtl.SPN_RESPWITHINMINS)
                                .AddWithValue("resv", _dtl.SPN_RESOLVEWITH)
                                .AddWithValue("resvtype", _dtl.SPC_RESOLVETYPE)
                                .AddWithValue("resvmins", _dtl.SPN_RESOLVEWITHINMINS)
                                .AddWithValue("bh", _dtl.BH_SLNO)
                                .AddWithValue("esc", _dtl.SPC_ESCALATIONEMAIL)
                                .AddWithValue("user", _dtl.US_CODE)
                                .AddWithValue("date", _dtl.SPD_EDDATE)
                            End With
                            cmdDtl.ExecuteNonQuery()
                        Next
                        ' This is the only commit. If any statement above throws, for example on a
                        ' detail row the database rejects, the transaction is disposed uncommitted
                        ' and rolls back, so the header insert or update is not kept either.
                        tran.Commit()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Dim _genFn As New GenFunction
                ' The failure is logged with this method's name and the exception, and is reported
                ' to the caller only as False.
                _genFn.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message, ex, "", "")
                Return False
            End Try
        End Function

        Private Function GetData(ByVal strSql As String, Optional ByVal strParam As String = Nothing, Optional ByVal value As Object = Nothing) As DataTable
            Dim dt As New DataTable
            Using da As New NpgsqlDataAdapter(strSql, _connString)
                ' Without strParam no parameter is bound. The adapter opens and closes its own
                ' connection, and a query with no rows still fills in the table's columns.
                If strParam IsNot Nothing Then da.SelectCommand.Parameters.AddWithValue(strParam, value)
                da.Fill(dt)
            End Using
            Return dt
        End Function
    End Class
End Namespace
