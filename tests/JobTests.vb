' One test a job of the page, through the site as the README's test command starts it.
Public Class JobTests
    ''' <summary>
    ''' This is the JSON body both verification page methods take, holding the seed login of the
    ''' nurse who verifies in these tests.
    ''' </summary>
    Friend Const BellasLogin As String = "{""UserName"":""bella"",""Pwd"":""bella123""}"

    ''' <summary>
    ''' Builds name/value pairs for PostBack: the calling time as now in the page's format, a doctor
    ''' code with its display name, the re-checked box, the instructions and the Save button. Pairs
    ''' in `more` come after and overwrite earlier ones, because PostBack removes and then sets each
    ''' name in order. A Nothing value drops a field entirely.
    ''' </summary>
    Friend Shared Function OrderFields(instructions As String, ParamArray more() As String) As String()
        Return {"txtEntDate", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture), "hiddoccode", "D002", "txtDocList", "Sara Thomas",
                "ChkVerified", "on", "txtinstructions", instructions, "btnSave", "Save"}.Concat(more).ToArray()
    End Function

    ' Saves a new order as the page's script does once bella passed the second nurse's check; answers its number.
    Friend Shared Function SaveVerified(browser As Browser, instructions As String) As String
        ' The page method must run before the post. As SavesANewOrderAfterTheSecondNursesCheck
        ' shows, posting the verified flags alone never saves.
        browser.PageMethod("GetDVUserAuth", BellasLogin)
        browser.PostBack(OrderFields(instructions, "hdnDblVerified", "Y", "hdnDblVerifyUserCode", "U002"))
        ' After a save, hidReqNo holds the new order's number.
        Return browser.Field("hidReqNo")
    End Function

    <Fact>
    Sub SignInReturnsToThePageAskedFor()
        Dim browser As New Browser
        ' A browser with no session is sent to sign-in, carrying the asked-for page as ReturnUrl.
        browser.Open(Browser.PatientPage)
        Assert.StartsWith("/login.aspx?ReturnUrl=", browser.Url)
        browser.PostBack("txtUserName", "anna", "txtPassword", "anna123", "btnLogin", "Sign in")
        ' Sign-in must bring the browser back to the exact page and query string, not to the
        ' default page.
        Assert.Equal(Browser.PatientPage, browser.Url)
        Assert.Contains("<div id=""Div_Patient_ID"">P0001</div>", browser.Html)
    End Sub

    <Fact>
    Sub OpensTheAdmissionWithItsOrdersAndVerificationMode()
        Dim anna = Browser.SignedIn("anna", "anna123")
        ' Checks the patient, the sex and age text, the admission, the doctor, the station and the
        ' room and bed details that the page fills from the patient and admission queries.
        For Each shown In {"Mary Joseph", "F/ ", ">IP0001<", "01/12/2026 09:30:00 AM", "Dr. John Mathew", "Ward A", "Private", "Room 204", "B-204-1"}
            Assert.Contains(shown, anna.Html)
        Next
        Assert.True(anna.Listed("Start paracetamol and check blood count"))
        ' The verification mode follows the signed-in user's station: "D" asks for double
        ' verification, and "E" asks for eyewitness verification at a station whose eyewitness
        ' flag is set.
        Assert.Equal("D", anna.Field("hdnVerifReq"))
        Assert.Equal("E", Browser.SignedIn("clara", "clara123").Field("hdnVerifReq"))
        ' Opening another admission in the same session must show that admission's patient and
        ' doctor.
        anna.Open("/verbalorder.aspx?Pt_No=P0002&IpNo=IP0002&AdmitDate=03/12/2026&DoCode=D002")
        Assert.Contains("Unknown Male", anna.Html)
        Assert.Contains("Dr. Sara Thomas", anna.Html)
    End Sub

    <Fact>
    Sub SavesANewOrderAfterTheSecondNursesCheck()
        Dim anna = Browser.SignedIn("anna", "anna123")
        ' A valid first Save does not store anything yet. It opens the double-verification dialog
        ' and records btnSave as the caller, so the save can resume after the check.
        anna.PostBack(OrderFields("Give ORS 200 ml"))
        Assert.Contains("DoubleVerification();", anna.Html)
        Assert.Equal("btnSave", anna.Field("hdnVerifCalledBy"))
        ' Posting verified flags without a successful authorisation call is refused: the dialog is
        ' shown again and nothing is stored.
        anna.PostBack("hdnDblVerified", "Y", "hdnDblVerifyUserCode", "U002", "btnSave", "Save")
        Assert.Contains("DoubleVerification();", anna.Html)
        Assert.DoesNotContain("Data saved", anna.Html)
        anna.PageMethod("GetDVUserAuth", BellasLogin)
        anna.PostBack("hdnDblVerified", "Y", "hdnDblVerifyUserCode", "U002", "btnSave", "Save")
        ' Once the page method has authorised the verifier, the same post saves and reports
        ' success.
        Assert.Contains("ShowError('Info','Data saved successfully');ShowButtonDiv();", anna.Html)
        Assert.Matches("^\d+$", anna.Field("hidReqNo"))
        Assert.True(anna.Listed("Give ORS 200 ml"))
    End Sub

    <Fact>
    Sub DoubleVerificationAuthorisesAnotherNurseWithPermission()
        ' The page method answers XML that carries the verifier's code, an Auth flag and an error
        ' message.
        Dim xml = Browser.SignedIn("anna", "anna123").PageMethod("GetDVUserAuth", BellasLogin)
        Assert.Contains("<UserCode>U002</UserCode>", xml)
        Assert.Contains("<Auth>Y</Auth>", xml)
    End Sub

    <Fact>
    Sub EyewitnessVerifiesAnOrderOfAnEyewitnessStation()
        Dim clara = Browser.SignedIn("clara", "clara123")
        ' At an eyewitness station, Save asks for eyewitness verification instead of double
        ' verification.
        clara.PostBack(OrderFields("Nebulise with salbutamol"))
        Assert.Contains("EyewitnessVerification();", clara.Html)
        Dim xml = clara.PageMethod("GetEyeWitnessUserAuth", BellasLogin)
        Assert.Contains("<Auth>Y</Auth>", xml)
        clara.PostBack("hdnEyeWitnessVerified", "Y", "hdnEyeWitnessNurseCode", "U002", "btnSave", "Save")
        Assert.Contains("ShowError('Info','Data saved successfully')", clara.Html)
        Dim view = clara.ViewOrder(clara.Field("hidReqNo"))
        ' The eyewitness's name must appear in the order's view, proving the code was stored as
        ' the eyewitness user.
        Assert.Contains("title='Eyewitness'>Bella Varghese", view)
    End Sub

    <Fact>
    Sub EditsOwnRecentOrder()
        Dim anna = Browser.SignedIn("anna", "anna123")
        ' The ampersand checks encoding both ways: the list shows &amp;, and the textarea carries
        ' it back on the edit.
        Dim number = SaveVerified(anna, "Check BP hourly & chart")
        anna.Open(Browser.PatientPage)
        ' Posts the edit image's target as __EVENTTARGET, as its __doPostBack link would, which
        ' loads the order and its number into the form.
        anna.PostBack("__EVENTTARGET", anna.EditTarget("Check BP hourly &amp; chart"))
        Assert.Equal(number, anna.Field("hidReqNo"))
        Assert.Contains(">Check BP hourly &amp; chart</textarea>", anna.Html)
        anna.PageMethod("GetDVUserAuth", BellasLogin)
        ' The edited text must replace the old one in the list, proving the save updated the order
        ' rather than inserting a new one.
        anna.PostBack("txtinstructions", "Check BP every 2 hours", "hdnDblVerified", "Y", "hdnDblVerifyUserCode", "U002", "btnSave", "Save")
        Assert.Contains("ShowError('Info','Data edited successfully')", anna.Html)
        Assert.True(anna.Listed("Check BP every 2 hours"))
        Assert.False(anna.Listed("Check BP hourly &amp; chart"))
    End Sub

    <Fact>
    Sub ReloadsAnOrdersPrescriptionsAndInvestigations()
        Dim anna = Browser.SignedIn("anna", "anna123")
        ' Order 1 comes from the seed data. Loading it must show the edit section along with that
        ' order's prescription and investigation.
        anna.PostBack("__EVENTTARGET", "BtnLoadPrev", "hidReqNo", "1")
        Assert.Contains("$('#DivEditData').show();", anna.Html)
        Assert.Contains("Paracetamol (Dolo 650)", anna.Html)
        Assert.Contains("Complete Blood Count", anna.Html)
    End Sub

    <Fact>
    Sub ViewsAnOrderWithItsPrescriptionsAndInvestigations()
        Dim anna = Browser.SignedIn("anna", "anna123")
        ' ViewOrder answers the view as an HTML string, not as a whole page.
        Dim html = anna.ViewOrder("1")
        For Each shown In {"Mary Joseph", "12 Rose Villa, MG Road, Kochi", "01/12/2026 09:30:00 AM", "B-204-1", "02/12/2026 10:15:00 AM", "Dr. John Mathew",
                          "Anna George", "Start paracetamol and check blood count", "Bella Varghese", "Paracetamol (Dolo 650)", "Continue", "10:30:00 AM", "Complete Blood Count"}
            Assert.Contains(shown, html)
        Next
        ' Angle brackets and ampersands in the instructions must come back HTML-encoded in the
        ' view, so they are never read as markup.
        Dim number = SaveVerified(anna, "Call if K+ <3.5 & Na+ >145")
        html = anna.ViewOrder(number)
        Assert.Contains(">Call if K+ &lt;3.5 &amp; Na+ &gt;145</td>", html)
    End Sub
End Class
