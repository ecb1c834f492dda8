' Drives the New SLA Policy page over HTTP as a browser would, on the site that `./run.sh test` starts
' on a fresh database, and reads the database where the page shows nothing of a result.
Public Class SLAPolicyPageTests
    ''' <summary>
    ''' The slno value "new" opens an empty form, while a stored sla_code opens that policy.
    ''' </summary>
    Private Const Form As String = "/src/CRMNewSLAPolicy.aspx?slno="
    ''' <summary>
    ''' HttpClient keeps cookies and follows redirects by default, so the session begun in New is
    ''' sent with every later request of this instance.
    ''' </summary>
    Private ReadOnly _web As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080")}

    Public Sub New()
        ' The sign-in stub stores UserCode u7 in the session, which is why saved rows carry u7 as
        ' us_code.
        _web.GetStringAsync("/stubs/Login.aspx?UserCode=u7&ReturnUrl=/stubs/SLAPolicyList.html").Wait()
    End Sub

    Private Function Open(slno As String) As String
        Return _web.GetStringAsync(Form & slno).Result
    End Function

    ' Posts the form back with its fields as shown, the given name/value pairs changed, and Save pressed.
    Private Function Save(slno As String, html As String, ParamArray changes As String()) As String
        Dim f = Fields(html)
        ' Changes come as name/value pairs, so an odd count would index past the end.
        For i = 0 To changes.Length - 1 Step 2
            f(changes(i)) = changes(i + 1)
        Next
        ' Fields skips submit inputs, so the pressed button is added here, as a browser would send
        ' only the button clicked.
        f("btnSave") = "Save"
        ' Hidden inputs go back exactly as served, so the page handles this as a postback of the
        ' form it rendered.
        Return _web.PostAsync(Form & slno, New FormUrlEncodedContent(f)).Result.Content.ReadAsStringAsync().Result
    End Function

    ' Each input's value, each list's selected value and each text area's text, by name.
    Private Shared Function Fields(html As String) As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(html, "<input [^>]*>")
            If Attr(m.Value, "name") <> "" AndAlso Attr(m.Value, "type") <> "submit" Then f(Attr(m.Value, "name")) = Attr(m.Value, "value")
        Next
        For Each m As Match In Regex.Matches(html, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim selected = Regex.Match(m.Groups(2).Value, "selected=""selected"" value=""([^""]*)""")
            ' Like a browser, this takes the selected option, or else the first option's value;
            ' the pattern expects the page to render selected before value.
            f(m.Groups(1).Value) = If(selected.Success, selected, Regex.Match(m.Groups(2).Value, "value=""([^""]*)""")).Groups(1).Value
        Next
        For Each m As Match In Regex.Matches(html, "<textarea name=""([^""]+)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            f(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        Return f
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        ' The leading space keeps "name" from matching inside a longer attribute name; a missing
        ' attribute gives "".
        Return WebUtility.HtmlDecode(Regex.Match(tag, " " & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ' The rows of a query with the parameter @p, each row's values joined by "|".
    Private Shared Function Rows(sql As String, Optional p As Object = "") As List(Of String)
        Dim result As New List(Of String)
        Using con As New NpgsqlConnection("Host=127.0.0.1;Database=crm;Username=crm;Password=crm")
            con.Open()
            Using cmd As New NpgsqlCommand(sql, con)
                ' @p is bound on every call, even when the query does not use it.
                cmd.Parameters.AddWithValue("p", p)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' A database null prints as "", so a row reads like "1|3|HRS|180|...".
                        result.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetValue(i).ToString())))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    Private Shared Function Details(name As String) As List(Of String)
        ' The detail's us_code comes before the header's, and rows follow cp_code, so index 0 is
        ' priority 1.
        Return Rows("SELECT cp_code, spn_respwith, spc_resptype, spn_respwithinmins, spn_resolvewith, spc_resolvetype, spn_resolvewithinmins, bh_slno, spc_escalationemail, d.us_code, m.us_code " &
                    "FROM crm_slapolicy_dtl d JOIN crm_slapolicy_mast m USING (sla_code) WHERE slc_policyname = @p ORDER BY cp_code", name)
    End Function

    <Fact>
    Public Sub NewFormShowsOneRowPerPriorityWithItsLists()
        Dim html = Open("new")
        Assert.Equal({"1", "2", "3", "4"}, Regex.Matches(html, "hidcpcode[^>]*value=""(\d+)""").Select(Function(m) m.Groups(1).Value))
        Assert.Contains("Urgent", html)
        ' Two unit lists per row over four rows give eight MON options; business hours and
        ' escalation lists appear once per row.
        Assert.Equal(8, Regex.Matches(html, "<option value=""MON"">MON</option>").Count)
        Assert.Equal(4, Regex.Matches(html, "<option value=""2"">Mon-Fri 09:00-18:00</option>").Count)
        Assert.Equal(4, Regex.Matches(html, "<option value=""No"">No</option>").Count)
        Assert.Equal("Y", Fields(html)("cmbActive"))
    End Sub

    <Fact>
    Public Sub StoredPolicyFillsItsRowsAndLeavesPrioritiesWithoutDetailBlank()
        Dim code = Rows("INSERT INTO crm_slapolicy_mast (slc_policyname, slc_policydesc, slc_status) VALUES (@p, 'kept', 'N') RETURNING sla_code", "Stored")(0)
        ' Only priority 2 gets a detail row, so the second row (ctl01) is filled and the first
        ' (ctl00) stays blank with MIN as its default unit.
        Rows("INSERT INTO crm_slapolicy_dtl (sla_code, cp_code, spn_respwith, spc_resptype, spn_resolvewith, spc_resolvetype, bh_slno, spc_escalationemail) VALUES (@p, 2, 3, 'HRS', 2, 'DAY', 2, 'N')", CInt(code))
        Dim f = Fields(Open(code))
        Assert.Equal({"Stored", "kept", "N"}, {f("txtslapolicy"), f("txtpolicydesc"), f("cmbActive")})
        Assert.Equal({"3", "HRS", "2", "DAY", "2", "No"}, {f("rptslapolicy$ctl01$txtResp"), f("rptslapolicy$ctl01$ddlResp"), f("rptslapolicy$ctl01$txtResv"),
                     f("rptslapolicy$ctl01$ddlResv"), f("rptslapolicy$ctl01$ddlopeartionalHrs"), f("rptslapolicy$ctl01$ddlescalation")})
        Assert.Equal({"", "MIN", "", "MIN"}, {f("rptslapolicy$ctl00$txtResp"), f("rptslapolicy$ctl00$ddlResp"), f("rptslapolicy$ctl00$txtResv"), f("rptslapolicy$ctl00$ddlResv")})
    End Sub

    <Fact>
    Public Sub SavingANewPolicyStoresItsTimesInMinutesAndClosesTheDialog()
        Dim html = Save("new", Open("new"), "txtslapolicy", "Gold", "rptslapolicy$ctl00$txtResp", "3", "rptslapolicy$ctl00$ddlResp", "HRS",
                        "rptslapolicy$ctl00$txtResv", "2", "rptslapolicy$ctl00$ddlResv", "DAY")
        Assert.Contains("ShowError('Info','Data Saved Successfully')", html)
        Assert.Contains("getElementById('ContentPlaceHolder1_btnloadrpt').click()", html)
        Assert.Contains("$('#CallingPageDiv').dialog('close')", html)
        Assert.Equal("", Fields(html)("txtslapolicy"))
        Dim stored = Details("Gold")
        Assert.Equal(4, stored.Count)
        ' 3 HRS is 180 minutes and 2 DAY is 2880; business hours 1 and escalation Y are the
        ' defaults left untouched.
        Assert.Equal("1|3|HRS|180|2|DAY|2880|1|Y|u7|u7", stored(0))
    End Sub

    <Fact>
    Public Sub SavingAStoredPolicyUpdatesItAndReplacesItsDetails()
        Save("new", Open("new"), "txtslapolicy", "Platinum")
        Dim code = Rows("SELECT sla_code FROM crm_slapolicy_mast WHERE slc_policyname = @p", "Platinum")(0)
        ' Renaming to another case of its own name must pass the duplicate check; ctl03 is
        ' priority 4, where 9 with the default MIN stores 9 minutes.
        Dim html = Save(code, Open(code), "txtslapolicy", "PLATINUM", "txtpolicydesc", "renamed", "rptslapolicy$ctl03$txtResp", "9")
        Assert.Contains("Data Saved Successfully", html)
        ' One header row with the same code shows the policy was updated rather than inserted
        ' again.
        Assert.Equal({code & "|renamed"}, Rows("SELECT sla_code, slc_policydesc FROM crm_slapolicy_mast WHERE UPPER(slc_policyname) = @p", "PLATINUM"))
        Dim stored = Details("PLATINUM")
        ' Four rows after the second save show the old details were replaced rather than added to.
        Assert.Equal(4, stored.Count)
        Assert.StartsWith("4|9|MIN|9|", stored(3))
    End Sub

    <Fact>
    Public Sub UnitsAreStoredInMinutesAndEscalationAsYOrN()
        Save("new", Open("new"), "txtslapolicy", "Units",
             "rptslapolicy$ctl00$txtResp", "2", "rptslapolicy$ctl00$ddlResp", "MIN", "rptslapolicy$ctl00$txtResv", "1", "rptslapolicy$ctl00$ddlResv", "MON",
             "rptslapolicy$ctl01$txtResp", "2", "rptslapolicy$ctl01$ddlResp", "HRS", "rptslapolicy$ctl01$txtResv", "1", "rptslapolicy$ctl01$ddlResv", "DAY",
             "rptslapolicy$ctl02$txtResp", "2", "rptslapolicy$ctl02$ddlResp", "DAY", "rptslapolicy$ctl02$txtResv", "1", "rptslapolicy$ctl02$ddlResv", "HRS",
             "rptslapolicy$ctl03$txtResp", "2", "rptslapolicy$ctl03$ddlResp", "MON", "rptslapolicy$ctl03$txtResv", "1", "rptslapolicy$ctl03$ddlResv", "MIN",
             "rptslapolicy$ctl01$ddlescalation", "No")
        ' Columns 3, 6 and 8 are response minutes, resolve minutes and escalation. For priority 1,
        ' 2 MIN stays 2 and 1 MON gives 43200; for priority 2, 2 HRS gives 120, 1 DAY gives 1440,
        ' and No is stored as N.
        Assert.Equal({"2|43200|Y", "120|1440|N", "2880|60|Y", "86400|1|Y"},
                     Details("Units").Select(Function(r) String.Join("|", r.Split("|"c).Where(Function(v, i) i = 3 OrElse i = 6 OrElse i = 8))))
    End Sub

    <Fact>
    Public Sub ANameStoredInAnyCaseIsRefused()
        Assert.Contains("Data Saved Successfully", Save("new", Open("new"), "txtslapolicy", "Silver"))
        ' The same name in another case is refused before anything is written.
        Assert.Contains("ShowError('Warning','SLA Policy Already Added')", Save("new", Open("new"), "txtslapolicy", "sILVER"))
        Assert.Single(Rows("SELECT 1 FROM crm_slapolicy_mast WHERE UPPER(slc_policyname) = @p", "SILVER"))
    End Sub

    <Fact>
    Public Sub AFailedSaveSaysSoAndStoresNoPartOfThePolicy()
        ' Priority code 99 on the last row makes its detail insert fail, after the header insert
        ' in the same transaction has already run.
        Assert.Contains("ShowError('Error','Error on Saving')", Save("new", Open("new"), "txtslapolicy", "Broken", "rptslapolicy$ctl03$hidcpcode", "99"))
        ' No header row shows that the header insert was rolled back with the failed detail.
        Assert.Empty(Rows("SELECT 1 FROM crm_slapolicy_mast WHERE slc_policyname = @p", "Broken"))
    End Sub

    <Fact>
    Public Sub AnEmptyNameIsRefused()
        Assert.Contains("ShowError('Warning','Please enter SLA Policy Name')", Save("new", Open("new"), "txtslapolicy", ""))
    End Sub

    <Fact>
    Public Sub WithoutSignInTheFormSendsToTheSignInPageWhichReturnsToIt()
        ' A fresh client has no session cookie, and RequestUri reflects the final address after
        ' the redirect.
        Dim web As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080")}
        Dim signIn = web.GetAsync(Form & "new").Result.RequestMessage.RequestUri
        Assert.Equal("/stubs/Login.aspx", signIn.AbsolutePath)
        ' The sign-in address already carries ReturnUrl, so adding UserCode signs in and lets the
        ' stub redirect back to the form.
        Dim back = web.GetAsync(signIn.PathAndQuery & "&UserCode=u8").Result
        Assert.Equal(Form & "new", back.RequestMessage.RequestUri.PathAndQuery)
        ' The form's rows appearing shows that the page rendered rather than redirecting again.
        Assert.Contains("hidcpcode", back.Content.ReadAsStringAsync().Result)
    End Sub
End Class
