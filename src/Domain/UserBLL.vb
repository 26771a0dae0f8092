Namespace Cylaza.Mediware.CAS.Domain
    Public Class UserProfileBLL
        ' UserCode stays empty when the name or the password is wrong.
        Public Function ValidateUser(ByVal userName As String, ByVal pwd As String) As UserProfileDto
            Dim user As New UserProfileDto
            ' PostgreSQL does the password check: crypt rehashes the given password with the salt
            ' held in the stored hash, so the two match only for the right password. User names
            ' are compared case-insensitively.
            Dim rows = Query("SELECT user_code, ho_code, outlet_code FROM app_user WHERE lower(user_name) = lower(@p0) AND password_hash = crypt(@p1, password_hash)", userName, pwd).Rows
            If rows.Count > 0 Then
                user.UserCode = rows(0)("user_code")
                user.HoCode = rows(0)("ho_code")
                user.OutletCode = rows(0)("outlet_code")
            End If
            ' A user object is always returned, never Nothing, so callers check UserCode to see
            ' whether sign-in succeeded.
            Return user
        End Function
    End Class

    Public Class SettingsBLL
        Public Function ChkUserPermission(ByVal userCode As String, ByVal permission As String) As Boolean
            ' True only when a row exists for this exact pair of user and permission.
            Return Query("SELECT 1 FROM user_permission WHERE user_code = @p0 AND permission = @p1", userCode, permission).Rows.Count > 0
        End Function
    End Class

    Public Class NurseStationBLL
        Public Function GetNurseParam(ByVal outletCode As String) As NurseStationDto
            Dim station As New NurseStationDto
            Dim rows = Query("SELECT verbalordereyewitness FROM nurse_station WHERE outlet_code = @p0", outletCode).Rows
            ' The first row's flag is used, and with no row the default False stays.
            If rows.Count > 0 Then station.VERBALORDEREYEWITNESS = rows(0)(0)
            Return station
        End Function
    End Class
End Namespace
