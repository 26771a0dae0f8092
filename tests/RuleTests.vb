' The rules, branches and error paths that the jobs rest on.
Public Class RuleTests
    ''' <summary>
    ''' Each row blanks or replaces one field of an otherwise valid order. A calling time earlier on
    ''' the admission's own day still passes to verification while the day before fails, so the
    ''' check compares calendar days. Nothing for ChkVerified leaves the box out, as an unticked
    ''' checkbox is.
    ''' </summary>
    <Theory>
    <InlineData("ShowError('Warning','Please enter calling date')", "txtEntDate", "")>
    <InlineData("ShowError('Warning','Please select a doctor')", "hiddoccode", "")>
    <InlineData("ShowError('Warning','Prescription or investigation or instructions is mandatory')", "txtinstructions", "")>
    <InlineData("ShowError('Warning','Called date should be greater than admission date')", "txtEntDate", "30/11/2026 11:59:59 PM")>
    <InlineData("DoubleVerification();", "txtEntDate", "01/12/2026 08:00:00 AM")>
    <InlineData("ShowError('Warning','Please mark re-checked with doctor')", "ChkVerified", Nothing)>
    Sub SaveChecksTheOrderBeforeAskingForVerification(expected As String, field As String, value As String)
        Dim anna = Browser.SignedIn("anna", "anna123")
        anna.PostBack(JobTests.OrderFields("Give ORS", field, value))
        Assert.Contains(expected, anna.Html)
        ' A warning must stop the save before the verification dialog appears.
        If expected <> "DoubleVerification();" Then Assert.DoesNotContain("DoubleVerification();", anna.Html)
    End Sub

    <Theory>
    <InlineData("GetDVUserAuth", "anna", "anna", "anna123", "Loged In User cannot Authenticate")>
    <InlineData("GetDVUserAuth", "anna", "clara", "clara123", "Permission Denied")>
    <InlineData("GetDVUserAuth", "anna", "bella", "wrong", "Invalid User")>
    <InlineData("GetEyeWitnessUserAuth", "clara", "clara", "clara123", "Loged In User cannot Authenticate")>
    <InlineData("GetEyeWitnessUserAuth", "clara", "anna", "anna123", "Permission Denied")>
    <InlineData("GetEyeWitnessUserAuth", "clara", "bella", "wrong", "Invalid User Name/Passowrd")>
    Sub VerificationRefusesWhoMayNotVerify(method As String, signedIn As String, user As String, password As String, message As String)
        ' Each refusal must answer an empty code, Auth N and its own message. The wrong-password
        ' message differs between the two methods, spelled as the page returns it.
        Dim xml = Browser.SignedIn(signedIn, signedIn & "123").PageMethod(method, "{""UserName"":""" & user & """,""Pwd"":""" & password & """}")
        ' "<UserCode />" is how an empty element appears in the XML.
        Assert.Contains("<UserCode />", xml)
        Assert.Contains("<Auth>N</Auth>", xml)
        Assert.Contains("<ErrMsg>" & message & "</ErrMsg>", xml)
    End Sub

    <Fact>
    Sub EditShowsOnlyForTheCallingNurseWithinHospitalTime()
        Dim anna = Browser.SignedIn("anna", "anna123")
        Dim number = JobTests.SaveVerified(anna, "Edit window order")
        ' Another user sees no edit control on an order they did not call.
        Assert.Equal("", Browser.SignedIn("bella", "bella123").EditTarget("Edit window order"))
        ' Connects straight to the test database to age edit_date, because waiting out the edit
        ' window is not possible in a test.
        Using connection As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Port=5433;Database=verbalorder;Username=postgres")
            connection.Open()
            For Each age In {23, 25}
                Using command As New Npgsql.NpgsqlCommand("UPDATE verbal_order SET edit_date = now() - make_interval(hours => @age) WHERE von_slno = @number", connection)
                    command.Parameters.AddWithValue("age", age)
                    command.Parameters.AddWithValue("number", CInt(number))
                    command.ExecuteNonQuery()
                End Using
                anna.Open(Browser.PatientPage)
                ' An edit_date 23 hours old still shows the edit control and one 25 hours old does
                ' not, bracketing a 24-hour limit.
                Assert.Equal(age < 24, anna.EditTarget("Edit window order") <> "")
            Next
        End Using
    End Sub

    <Fact>
    Sub SignInRefusesAWrongPassword()
        Dim browser As New Browser
        browser.Open(Browser.PatientPage)
        browser.PostBack("txtUserName", "anna", "txtPassword", "anna124", "btnLogin", "Sign in")
        ' A failed sign-in stays on the sign-in page with its message.
        Assert.StartsWith("/login.aspx", browser.Url)
        Assert.Contains("Invalid user name or password", browser.Html)
        ' The session stays empty after a failed sign-in, so opening the patient page redirects
        ' again.
        browser.Open(Browser.PatientPage)
        Assert.StartsWith("/login.aspx", browser.Url)
    End Sub

    <Fact>
    Sub AFailedSaveSaysSoAndIsLogged()
        ' The log path climbs from the test output folder to the site's App_Data. Only text
        ' written after this length is checked, so earlier runs cannot satisfy the assertion.
        Dim logFile = IO.Path.Combine(AppContext.BaseDirectory, "../../../../src/App_Data/verbalorder.log")
        Dim before = If(IO.File.Exists(logFile), IO.File.ReadAllText(logFile).Length, 0)
        Dim anna = Browser.SignedIn("anna", "anna123")
        anna.PageMethod("GetDVUserAuth", JobTests.BellasLogin)
        ' D999 is a doctor code the seed data lacks. The save fails inside SaveVerbalOrder, which
        ' logs the error and answers "False", so the page shows its error message.
        anna.PostBack(JobTests.OrderFields("Order for an unknown doctor", "hiddoccode", "D999", "hdnDblVerified", "Y"))
        Assert.Contains("ShowError('Error','Error on save')", anna.Html)
        Assert.Contains("Method : SaveVerbalOrder", IO.File.ReadAllText(logFile).Substring(before))
    End Sub
End Class
