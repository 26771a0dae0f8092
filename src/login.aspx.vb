Imports Cylaza.Mediware.CAS.Domain

' The sign-in page that GenFunction.CheckSession sends a browser to; it fills the session and returns to the page asked for.
Public Class NS_Login
    Inherits System.Web.UI.Page

    Protected WithEvents txtUserName As HtmlInputText
    Protected WithEvents txtPassword As HtmlInputPassword
    Protected WithEvents btnLogin As Button
    Protected WithEvents lblMessage As Label

    Protected Sub btnLogin_Click(sender As Object, e As EventArgs) Handles btnLogin.Click
        Dim user = New UserProfileBLL().ValidateUser(txtUserName.Value, txtPassword.Value)
        If String.IsNullOrEmpty(user.UserCode) Then
            lblMessage.Text = "Invalid user name or password"
            Exit Sub
        End If
        Session("UserCode") = user.UserCode
        Session("HoCode") = user.HoCode
        Session("OutletCode") = user.OutletCode
        Session("HospitalTime") = ConfigurationManager.AppSettings("HospitalTime")
        Response.Redirect(If(Request("ReturnUrl"), "verbalorder.aspx"))
    End Sub
End Class
