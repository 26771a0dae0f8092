Namespace Cylaza.Mediware.CAS.Domain
    Public Class IPVerbalOrderDto
        Public dblVerifUser, EyeWitnessUser, IP_NO, UserCode, VOC_ADMDOCODE, VOC_CALLDOCODE, VOC_CALLUSCODE As String
        Public VOC_INSTRCTIONS, VOC_VERIFYINSTR, VOC_PRESCEXIST, VOC_INVGSTEXIST, EditMode, MultiHospitalCode As String
        Public dblVerifChk, EyeWitnessChk As Boolean
        Public VOD_CALLDATE As DateTime
        Public VON_SLNO As Long
    End Class

    ''' <summary>
    ''' VERBALORDEREYEWITNESS stays False when GetNurseParam finds no row for the outlet.
    ''' </summary>
    Public Class NurseStationDto
        Public VERBALORDEREYEWITNESS As Boolean
    End Class

    Public Class UserProfileDto
        Public UserCode, HoCode, OutletCode As String
    End Class
End Namespace
