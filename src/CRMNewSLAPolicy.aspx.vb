' Edits one SLA policy: a header with name, description and status, plus one detail row per
' priority, each with response and resolution times, a time unit, operational hours and an
' escalation flag. On the first request, fillRptSLAPolicy builds the repeater rows and their
' dropdowns. Then, unless slno is "new", FillSLAPolicyDetails writes the stored header and detail
' values into those rows. Save validates the name, rejects duplicates, converts each row's times
' to minutes and passes the whole object to SaveSLAPolicy. hdnSlno and hidslapolicy carry the
' policy number and the original uppercase name across postbacks.
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

Imports System.Web
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports System.Web.UI.Page

Partial Class CRM_CRMNewSLAPolicy
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
    Dim _genFun As New GenFunction
    Dim _crmBll As New CrmBLL
    ''' <summary>
    ''' The session check runs on every request. The repeater is built only on the first request, so
    ''' on postback it is restored from view state and the user's edits survive until Save reads
    ''' them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _genFun.CheckCRMSession()

        If Not IsPostBack Then
            fillRptSLAPolicy()
            ' A missing slno compares as an empty string, so it also takes this branch and loads
            ' with number 0.
            If Request("slno") <> "new" Then
                FillSLAPolicyDetails()
            End If
        End If
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try

            Dim _sla As New crmSLAPolicy
            Dim _Saved As Boolean
            Dim _sladtls As CrmSlaPolicyDtlsDto
            Dim _slaList As New List(Of CrmSlaPolicyDtlsDto)


            If txtslapolicy.Value = "" Then
                _genFun.RunScript(Me, "ShowError('Warning','Please enter SLA Policy Name');", False)
                txtslapolicy.Focus()
                Exit Sub
            End If

            ' The duplicate lookup runs for a new policy, or when the trimmed, case-insensitive
            ' name differs from the loaded one. Re-saving a policy under its own name therefore
            ' does not match itself.
            If hdnSlno.Value = "" Or hidslapolicy.Value.Trim.ToUpper <> txtslapolicy.Value.Trim.ToUpper Then
                Dim dt As DataTable = _crmBll.CheckingPolicyDuplication(txtslapolicy.Value.ToUpper)
                ' Any returned row counts as a duplicate and stops the save before anything is
                ' built.
                If dt.Rows.Count > 0 Then
                    _genFun.RunScript(Me, "ShowError('Warning','SLA Policy Already Added');", False)
                    Exit Sub
                End If
            End If

            With _sla
                ' SLA_CODE is set only for a positive numeric number; a new policy leaves it at
                ' the default that crmSLAPolicy gives it.
                If hdnSlno.Value <> "" And Val(hdnSlno.Value) > 0 Then
                    .SLA_CODE = hdnSlno.Value
                End If
                .SLC_POLICYNAME = txtslapolicy.Value
                .SLC_POLICYDESC = txtpolicydesc.Value
                .SLC_STATUS = cmbActive.Value
                ' The same session user code is stamped on the header and on every detail row.
                .US_CODE = Session("UserCode")
                .SLD_EDDATE = Date.Now
                ' One detail object is built per repeater row, and the rows match the priorities
                ' bound in fillRptSLAPolicy.
                If rptslapolicy.Items.Count > 0 Then
                    For i = 0 To rptslapolicy.Items.Count - 1
                        _sladtls = New CrmSlaPolicyDtlsDto
                        _sladtls.CP_CODE = CType(rptslapolicy.Items(i).FindControl("hidcpcode"), HtmlControls.HtmlInputHidden).Value
                        ' The Yes/No dropdown text is stored as Y or N; FillSLAPolicyDetails maps
                        ' these back.
                        If CType(rptslapolicy.Items(i).FindControl("ddlescalation"), DropDownList).SelectedValue = "Yes" Then
                            _sladtls.SPC_ESCALATIONEMAIL = "Y"
                        ElseIf CType(rptslapolicy.Items(i).FindControl("ddlescalation"), DropDownList).SelectedValue = "No" Then
                            _sladtls.SPC_ESCALATIONEMAIL = "N"
                        End If
                        ' The unit code and the raw number are kept as entered, and the converted
                        ' minutes are stored separately below.
                        _sladtls.SPC_RESOLVETYPE = CType(rptslapolicy.Items(i).FindControl("ddlResv"), DropDownList).SelectedValue
                        _sladtls.SPC_RESPTYPE = CType(rptslapolicy.Items(i).FindControl("ddlResp"), DropDownList).SelectedValue
                        _sladtls.BH_SLNO = CType(rptslapolicy.Items(i).FindControl("ddlopeartionalHrs"), DropDownList).SelectedValue
                        _sladtls.SPD_EDDATE = Date.Now
                        ' Val reads leading numeric text, so "2.5h" gives 2.5 and non-numeric text
                        ' gives 0.
                        _sladtls.SPN_RESOLVEWITH = Val(Trim(CType(rptslapolicy.Items(i).FindControl("txtResv"), TextBox).Text))
                        _sladtls.SPN_RESPWITH = Val(Trim(CType(rptslapolicy.Items(i).FindControl("txtResp"), TextBox).Text))
                        _sladtls.US_CODE = Session("UserCode")

                        ' The response time is normalised to minutes, with a month counted as 30
                        ' days. For example, 3 HRS gives 180, 2 DAY gives 2880 and 1 MON gives
                        ' 43200. A unit outside these four leaves the field unset.
                        Dim strDrvalue As String = CType(rptslapolicy.Items(i).FindControl("ddlResp"), DropDownList).SelectedValue
                        Dim dblTxtvalue As Double = Val(Trim(CType(rptslapolicy.Items(i).FindControl("txtResp"), TextBox).Text))
                        If strDrvalue = "MIN" Then
                            _sladtls.SPN_RESPWITHINMINS = dblTxtvalue
                        ElseIf strDrvalue = "HRS" Then
                            _sladtls.SPN_RESPWITHINMINS = dblTxtvalue * 60
                        ElseIf strDrvalue = "DAY" Then
                            _sladtls.SPN_RESPWITHINMINS = dblTxtvalue * 60 * 24
                        ElseIf strDrvalue = "MON" Then
                            _sladtls.SPN_RESPWITHINMINS = dblTxtvalue * 60 * 24 * 30
                        End If

                        ' The resolution time gets the same conversion; for example, 4 DAY gives 4
                        ' × 60 × 24 = 5760.
                        Dim strresolveDrvalue As String = CType(rptslapolicy.Items(i).FindControl("ddlResv"), DropDownList).SelectedValue
                        Dim dblresolveTxtvalue As Double = Val(Trim(CType(rptslapolicy.Items(i).FindControl("txtResv"), TextBox).Text))
                        If strresolveDrvalue = "MIN" Then
                            _sladtls.SPN_RESOLVEWITHINMINS = dblresolveTxtvalue
                        ElseIf strresolveDrvalue = "HRS" Then
                            _sladtls.SPN_RESOLVEWITHINMINS = dblresolveTxtvalue * 60
                        ElseIf strresolveDrvalue = "DAY" Then
                            _sladtls.SPN_RESOLVEWITHINMINS = dblresolveTxtvalue * 60 * 24
                        ElseIf strresolveDrvalue = "MON" Then
                            _sladtls.SPN_RESOLVEWITHINMINS = dblresolveTxtvalue * 60 * 24 * 30
                        End If
                        _slaList.Add(_sladtls)
                    Next
                End If
                ' The list is assigned even when empty, which happens when the repeater has no
                ' priority rows.
                .ListDetailDTO = _slaList
            End With

            _Saved = _crmBll.SaveSLAPolicy(_sla)

            ' On success the form header is cleared, the parent page's report button is clicked to
            ' refresh its list, and the dialog hosting this page is closed. This needs the page to
            ' run inside that parent document.
            If _Saved Then
                _genFun.RunScript(Me, "ShowError('Info','Data Saved Successfully');", False)


                clear()
                _genFun.RunScript(Me, "window.parent.document.getElementById('ContentPlaceHolder1_btnloadrpt').click()", True)
                _genFun.RunScript(Me, " window.parent.$('#CallingPageDiv').dialog('close');", True)
            Else
                _genFun.RunScript(Me, "ShowError('Error','Error on Saving');", True)
            End If

        Catch ex As Exception
            ' Any exception shows the same generic message as a failed save and is logged with the
            ' method name and request URL.
            _genFun.RunScript(Me, "ShowError('Error','Error on Saving');", True)
            _genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Only the header inputs are reset, with status back to "Y"; repeater rows and the hidden
    ''' fields keep their values.
    ''' </summary>
    Private Sub clear()
        txtpolicydesc.Value = ""
        txtslapolicy.Value = ""
        cmbActive.Value = "Y"
    End Sub

    ''' <summary>
    ''' Loads the header into the inputs, then copies each stored detail into the repeater row whose
    ''' hidden priority code matches. It must run after fillRptSLAPolicy has bound the rows and
    ''' their dropdown items.
    ''' </summary>
    Private Sub FillSLAPolicyDetails()
        Dim dt As DataTable
        Dim dtPolicy As DataTable
        Try

            Dim slno As String = Request("slno")
            ' Keeping the number in hdnSlno makes a later Save send it as SLA_CODE.
            hdnSlno.Value = slno

            dt = _crmBll.GetSLAPolicyMast(Val(hdnSlno.Value))
            If dt.Rows.Count > 0 Then
                ' The uppercase original name is what Save compares against to decide whether the
                ' duplicate check is needed.
                hidslapolicy.Value = dt.Rows(0).Item("SLC_POLICYNAME").ToString.ToUpper
                txtslapolicy.Value = dt.Rows(0).Item("SLC_POLICYNAME").ToString
                txtpolicydesc.Value = dt.Rows(0).Item("SLC_POLICYDESC").ToString
                cmbActive.Value = dt.Rows(0).Item("SLC_STATUS").ToString

                dtPolicy = _crmBll.GetSLAPOlicyDtl(Val(hdnSlno.Value))
                If dtPolicy.Rows.Count > 0 Then

                    ' Each stored detail scans every repeater row. Details with a null CP_CODE, or
                    ' with a code matching no row, are ignored, and rows with no stored detail
                    ' keep their blank defaults.
                    For i = 0 To dtPolicy.Rows.Count - 1

                        If rptslapolicy.Items.Count > 0 Then
                            For j = 0 To rptslapolicy.Items.Count - 1

                                If Not IsDBNull(dtPolicy.Rows(i).Item("CP_CODE")) Then
                                    If CType(rptslapolicy.Items(j).FindControl("hidcpcode"), HtmlControls.HtmlInputHidden).Value = dtPolicy.Rows(i).Item("CP_CODE") Then
                                        If Not IsDBNull(dtPolicy.Rows(i).Item("SPN_RESOLVEWITH")) Then
                                            CType(rptslapolicy.Items(j).FindControl("txtResv"), TextBox).Text = dtPolicy.Rows(i).Item("SPN_RESOLVEWITH")
                                        Else
                                            CType(rptslapolicy.Items(j).FindControl("txtResv"), TextBox).Text = ""
                                        End If
                                        If Not IsDBNull(dtPolicy.Rows(i).Item("SPN_RESPWITH")) Then
                                            CType(rptslapolicy.Items(j).FindControl("txtResp"), TextBox).Text = dtPolicy.Rows(i).Item("SPN_RESPWITH")
                                        Else
                                            CType(rptslapolicy.Items(j).FindControl("txtResp"), TextBox).Text = ""
                                        End If
                                        ' A null unit falls back to MIN. A stored value not among
                                        ' the inserted items makes the SelectedValue assignment
                                        ' throw; the Catch below then logs it, and any rows not
                                        ' yet reached stay unfilled.
                                        If Not IsDBNull(dtPolicy.Rows(i).Item("SPC_RESPTYPE")) Then
                                            CType(rptslapolicy.Items(j).FindControl("ddlResp"), DropDownList).SelectedValue = dtPolicy.Rows(i).Item("SPC_RESPTYPE")
                                        Else
                                            CType(rptslapolicy.Items(j).FindControl("ddlResp"), DropDownList).SelectedValue = "MIN"
                                        End If
                                        If Not IsDBNull(dtPolicy.Rows(i).Item("SPC_RESOLVETYPE")) Then
                                            CType(rptslapolicy.Items(j).FindControl("ddlResv"), DropDownList).SelectedValue = dtPolicy.Rows(i).Item("SPC_RESOLVETYPE")
                                        Else
                                            CType(rptslapolicy.Items(j).FindControl("ddlResv"), DropDownList).SelectedValue = "MIN"
                                        End If
                                        ' With a null BH_SLNO, the dropdown keeps the first
                                        ' business-hours entry bound for that row.
                                        If Not IsDBNull(dtPolicy.Rows(i).Item("BH_SLNO")) Then
                                            CType(rptslapolicy.Items(j).FindControl("ddlopeartionalHrs"), DropDownList).SelectedValue = dtPolicy.Rows(i).Item("BH_SLNO")
                                        End If
                                        ' A null flag defaults to Yes. Values other than Y or N
                                        ' leave the dropdown at its current selection.
                                        If Not IsDBNull(dtPolicy.Rows(i).Item("SPC_ESCALATIONEMAIL")) Then
                                            If dtPolicy.Rows(i).Item("SPC_ESCALATIONEMAIL") = "Y" Then
                                                CType(rptslapolicy.Items(j).FindControl("ddlescalation"), DropDownList).SelectedValue = "Yes"
                                            ElseIf dtPolicy.Rows(i).Item("SPC_ESCALATIONEMAIL") = "N" Then
                                                CType(rptslapolicy.Items(j).FindControl("ddlescalation"), DropDownList).SelectedValue = "No"
                                            End If
                                        Else
                                            CType(rptslapolicy.Items(j).FindControl("ddlescalation"), DropDownList).SelectedValue = "Yes"
                                        End If

                                    End If
                                End If
                            Next
                        End If

                    Next

                End If

            End If

        Catch ex As Exception
            ' Failures here are only logged, and the user sees whatever was filled before the
            ' error.
            _genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Binds one repeater row per priority returned by GetPriority. Each row gets unit dropdowns
    ''' whose texts are also their values (MIN, HRS, DAY, MON), so they match the strings Save
    ''' tests. Each row also gets a business-hours list and a Yes/No escalation list.
    ''' </summary>
    Private Sub fillRptSLAPolicy()
        Dim dt As DataTable
        Try

            dt = _crmBll.GetPriority()
            If dt.Rows.Count > 0 Then
                rptslapolicy.DataSource = dt
                rptslapolicy.DataBind()
                With rptslapolicy
                    For i = 0 To rptslapolicy.Items.Count - 1
                        Dim ddlresp As DropDownList
                        ddlresp = CType(rptslapolicy.Items(i).FindControl("ddlResp"), DropDownList)
                        ddlresp.Items.Insert(0, "MIN")
                        ddlresp.Items.Insert(1, "HRS")
                        ddlresp.Items.Insert(2, "DAY")
                        ddlresp.Items.Insert(3, "MON")
                        Dim ddlReso As DropDownList
                        ddlReso = CType(rptslapolicy.Items(i).FindControl("ddlResv"), DropDownList)
                        ddlReso.Items.Insert(0, "MIN")
                        ddlReso.Items.Insert(1, "HRS")
                        ddlReso.Items.Insert(2, "DAY")
                        ddlReso.Items.Insert(3, "MON")

                        Dim ddloperationhrs As DropDownList
                        ddloperationhrs = CType(rptslapolicy.Items(i).FindControl("ddlopeartionalHrs"), DropDownList)
                        ' The business-hours table is fetched again for every row and bound with
                        ' BH_SLNO as the value, which is what Save stores.
                        Dim dtOperationHrs As DataTable = _crmBll.GetBusinessHrs()
                        ddloperationhrs.DataSource = dtOperationHrs
                        ddloperationhrs.DataTextField = "BHC_NAME"
                        ddloperationhrs.DataValueField = "BH_SLNO"
                        ddloperationhrs.DataBind()

                        Dim ddlEsca As DropDownList
                        ddlEsca = CType(rptslapolicy.Items(i).FindControl("ddlescalation"), DropDownList)
                        ddlEsca.Items.Insert(0, "Yes")
                        ddlEsca.Items.Insert(1, "No")

                        ' Both time boxes start empty, so a new policy's rows hold no times until
                        ' the user types them.
                        CType(rptslapolicy.Items(i).FindControl("txtResp"), TextBox).Text = ""
                        CType(rptslapolicy.Items(i).FindControl("txtResv"), TextBox).Text = ""

                    Next
                End With
            Else
                ' With no priorities, the repeater renders no rows, and Save then sends an empty
                ' detail list.
                rptslapolicy.DataSource = Nothing
                rptslapolicy.DataBind()
            End If

            ' The header is reset here, before FillSLAPolicyDetails runs in Page_Load, so loaded
            ' values are written afterwards and are not wiped.
            clear()
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
