Namespace Cylaza.Mediware.CAS.Domain
    Public Class IPVerbalOrderBLL
        Const SelectOrders As String = "SELECT v.von_slno AS VON_SLNO, v.call_date AS VOD_CALLDATE, v.calldocode AS VOC_CALLDOCODE, d.doctor_name AS CALLEDDOCTOR, " &
            "v.instructions AS VOC_INSTRCTIONS, v.verifyinstr AS VOC_VERIFYINSTR, v.prescexist AS VOC_PRESCEXIST, v.invgstexist AS VOC_INVGSTEXIST, " &
            "v.calluscode AS VOC_CALLUSCODE, u.full_name AS CALLEDNURSE, v.edit_date AS EDITDATE, " &
            "CASE WHEN v.dblverif OR v.eyewitness THEN 'Y' ELSE 'N' END AS DblVerified, vu.full_name AS DblVerifUserName " &
            "FROM verbal_order v JOIN doctor d ON d.do_code = v.calldocode JOIN app_user u ON u.user_code = v.calluscode " &
            "LEFT JOIN app_user vu ON vu.user_code = coalesce(v.dblverifuser, v.eyewitnessuser) WHERE v.ip_no = @p0 "

        ' Inserts the order, or with EditMode "E" updates order VON_SLNO; answers the order's number, "False" on failure.
        Public Function SaveVerbalOrder(ByVal dto As IPVerbalOrderDto) As String
            ' Any exception from building or running the query is logged and becomes "False", so
            ' callers test for that single value.
            Try
                Dim sql As String
                If dto.EditMode = "E" Then
                    ' The update matches on both the order number (@p14) and the admission (@p0).
                    ' A number from another admission matches nothing, RETURNING yields no row,
                    ' and the method answers "False". The calling nurse, the admitting doctor and
                    ' ho_code are never changed here.
                    sql = "UPDATE verbal_order SET calldocode = @p1, instructions = @p3, verifyinstr = @p4, call_date = @p5, prescexist = @p6, invgstexist = @p7, " &
                          "dblverif = @p8, dblverifuser = NULLIF(@p9, ''), eyewitness = @p10, eyewitnessuser = NULLIF(@p11, ''), edit_date = now() " &
                          "WHERE von_slno = @p14 AND ip_no = @p0 RETURNING von_slno"
                Else
                    ' The database assigns von_slno and hands it back through RETURNING. NULLIF
                    ' stores an empty verifier code as NULL, and Query already sends Nothing as
                    ' DBNull.
                    sql = "INSERT INTO verbal_order (ip_no, calldocode, calluscode, instructions, verifyinstr, call_date, prescexist, invgstexist, " &
                          "dblverif, dblverifuser, eyewitness, eyewitnessuser, admdocode, ho_code) " &
                          "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, NULLIF(@p9, ''), @p10, NULLIF(@p11, ''), @p12, @p13) RETURNING von_slno"
                End If
                ' The argument order defines the parameter names, from IP_NO as @p0 to VON_SLNO as
                ' @p14. Reordering these arguments would shift values into the wrong columns of
                ' both statements.
                Dim rows = Query(sql, dto.IP_NO, dto.VOC_CALLDOCODE, dto.VOC_CALLUSCODE, dto.VOC_INSTRCTIONS, dto.VOC_VERIFYINSTR, dto.VOD_CALLDATE,
                                 dto.VOC_PRESCEXIST, dto.VOC_INVGSTEXIST, dto.dblVerifChk, dto.dblVerifUser, dto.EyeWitnessChk, dto.EyeWitnessUser,
                                 dto.VOC_ADMDOCODE, dto.MultiHospitalCode, dto.VON_SLNO).Rows
                ' No row means the update matched no order.
                If rows.Count = 0 Then Return "False"
                Return rows(0)(0).ToString()
            Catch ex As Exception
                ' The log line holds the message, the user code and this module name, with the
                ' full exception on the following lines.
                Call New Core.GenFunction().AddToLogFile("Method : SaveVerbalOrder , Exception: " & ex.Message, ex, dto.UserCode, "IPVerbalOrderBLL")
                Return "False"
            End Try
        End Function

        ''' <summary>
        ''' Newest orders come first, since von_slno is ordered descending.
        ''' </summary>
        Public Function LoadVerbalOrders(ByVal ipNo As String) As DataTable
            Return Query(SelectOrders & "ORDER BY v.von_slno DESC", ipNo)
        End Function

        Public Function Load_VerbalOrder(ByVal docode As String, ByVal vonKey As Long, ByVal ipNo As String, ByVal fromDate As Object, ByVal orderType As String, ByVal cancelled As String) As DataTable
            Return Query(SelectOrders & "AND v.von_slno = @p1", ipNo, vonKey)
        End Function
    End Class

    Public Class IPPrescriptionBLL
        ''' <summary>
        ''' Rows belong to one order within one admission and are ordered by id. Only ipNo and
        ''' vonSlNo reach the query.
        ''' </summary>
        Public Function LoadPrescription(ByVal prescriptionNo As Long, ByVal ipNo As String, ByVal fromDate As String, ByVal toDate As String, ByVal vonSlNo As Long, ByVal stopped As String, ByVal cancelled As String) As DataTable
            Return Query("SELECT generic_name AS GenericName, medicine_name AS MedicineName, dosage AS Dosage, frequency AS Frequency, route AS Route, " &
                         "period AS Period, remarks AS Remarks, status AS Status FROM prescription WHERE ip_no = @p0 AND von_slno = @p1 ORDER BY id", ipNo, vonSlNo)
        End Function
    End Class

    Public Class IPInvestigationBLL
        Public Function LoadInvestigationsForVerbalOrder(ByVal vonSlNo As Long, ByVal ipNo As String, ByVal userCode As String) As DataTable
            ' The database formats req_date as day/month/year on a 12-hour clock, so the page
            ' shows that text as it is. With no ORDER BY, the database decides the row order.
            Return Query("SELECT procname AS PROCNAME, to_char(req_date, 'DD/MM/YYYY HH12:MI:SS AM') AS ReqDate, description AS Description, remarks AS Remarks " &
                         "FROM investigation WHERE ip_no = @p0 AND von_slno = @p1", ipNo, vonSlNo)
        End Function
    End Class
End Namespace
