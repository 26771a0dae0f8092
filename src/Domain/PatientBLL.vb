Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' AgeColumns is shared with InPatientBLL. In PostgreSQL, age(dob) is the interval from dob to
    ''' today, and date_part splits it into whole years, months and days. A birth 10 years, 2 months
    ''' and 5 days ago yields 10, 2 and 5, and a null dob yields nulls.
    ''' </summary>
    Public Class PatientBLL
        ' The patient's age today in years, months and days, as the page reads it.
        Friend Const AgeColumns As String = "date_part('year', age(dob))::int AS PTN_YEARAGE, date_part('month', age(dob))::int AS PTN_MONTHAGE, " &
            "date_part('day', age(dob))::int AS PTN_DAYAGE"

        Public Function GetPatientById(ByVal ptNo As String, ByVal ipNo As String, ByVal opNo As String, ByVal name As String, ByVal phone As String) As DataTable
            ' Only ptNo filters the patient; the other arguments do not reach the query.
            Return Query("SELECT pt_name AS PTC_PTNAME, sex AS Gender, " & AgeColumns & " FROM patient WHERE pt_no = @p0", ptNo)
        End Function
    End Class

    Public Class InPatientBLL
        Public Function GetPatientBedInfoById(ByVal ipNo As String, ByVal ptNo As String) As DataTable
            ' The nursing station is joined through the admission's outlet code. Inner joins mean
            ' an admission with no matching doctor or station returns no row, and ptNo plays no
            ' part in the filter.
            Return Query("SELECT a.admit_date AS Admission_Date, d.doctor_name AS Doctor_Name, s.station_name AS Nursing_Station, a.bed_no AS Bed_Number, " &
                         "a.room_type AS Room_Type, a.room_desc AS RMC_DESC FROM admission a JOIN doctor d ON d.do_code = a.do_code " &
                         "JOIN nurse_station s ON s.outlet_code = a.outlet_code WHERE a.ip_no = @p0", ipNo)
        End Function

        Public Function GetPatientDataForAdmissionPrint(ByVal ipNo As String) As DataTable
            ' The shared age columns name dob without a table alias, so the query needs exactly
            ' one of the joined tables to have that column.
            Return Query("SELECT p.sex AS PTC_SEX, " & PatientBLL.AgeColumns & ", p.pt_name AS PatientName, p.dob AS PTD_DOB, a.admit_date AS AdmitDate, a.bed_no AS BedNo " &
                         "FROM admission a JOIN patient p ON p.pt_no = a.pt_no WHERE a.ip_no = @p0", ipNo)
        End Function

        Public Function GetInPatientInfo(ByVal ipNo As String) As DataTable
            ' The three address lines come back as separate columns, and combining them is left to
            ' the caller.
            Return Query("SELECT p.address1, p.address2, p.address3 FROM admission a JOIN patient p ON p.pt_no = a.pt_no WHERE a.ip_no = @p0", ipNo)
        End Function
    End Class
End Namespace
