Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Globalization


''' <summary>
''' Records and edits verbal orders for one in-patient admission. On the first request it fills the
''' patient header from the Pt_No, IpNo and AdmitDate query values and business-layer lookups, binds
''' the admission's existing orders, and resets verification state. A save validates the form, then
''' requires a second user's verification before it fills an IPVerbalOrderDto and passes it to
''' IPVerbalOrderBLL. The verification is either double verification or eyewitness, chosen from the
''' nurse station parameter. The verifier's code travels from the shared web methods GetDVUserAuth
''' and GetEyeWitnessUserAuth to the save through session keys. Hidden inputs such as hdnMode and
''' hidReqNo carry edit state between postbacks, and LoadPrecInvgst and LoadVerbalOrder build HTML
''' for the prescriptions and investigations linked to an order.
''' </summary>
Public Class NS_VerbalOrder
    Inherits System.Web.UI.Page

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents divLoadMessage As Global.System.Web.UI.UpdateProgress
    Protected WithEvents Div_Patient_ID As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div_Patient_Name As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div_Doctor_Name As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div_IP_Number As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div_Admission_Date As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div_Nursing_Station As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div_Room_Type As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div_Room As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div_Bed_Number As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtEntDate As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents hidDefentryDate As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDocList As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents hiddoccode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents ChkVerified As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents Div2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Div3 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtinstructions As Global.System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents hiddivstat As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents RptVerbalOrders As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents DivEditData As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtEyewitnessNurseUserName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEyewitnessNursePassword As Global.System.Web.UI.HtmlControls.HtmlInputPassword
    ''' <summary>
    ''' Set to 'btnSave' when SaveVerbalOrder opens a verification dialog, so the client side can
    ''' tell which action raised the dialog.
    ''' </summary>
    Protected WithEvents hdnVerifCalledBy As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnEyeWitnessVerified As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnEyeWitnessNurseCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' 'E' marks edit mode. Empty or any other value means a new order. SaveVerbalOrder also forces
    ''' 'E' whenever hidReqNo holds a number.
    ''' </summary>
    Protected WithEvents hdnMode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Serial number of the order being edited or just created. It is empty for a new order, and
    ''' SaveVerbalOrder passes it on as VON_SLNO when editing.
    ''' </summary>
    Protected WithEvents hidReqNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' SaveVerbalOrder treats only the value '1' as meaning the new order has prescriptions
    ''' (hidPrescent) or investigations (hidInvent). ValidatePage only tests them for emptiness.
    ''' </summary>
    Protected WithEvents hidPrescent As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidInvent As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Existence flags of the order loaded by the EditRow command. In edit mode they replace the
    ''' flags derived from hidPrescent and hidInvent.
    ''' </summary>
    Protected WithEvents HidprescEntry As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents HidInvestEntry As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' 'E' for eyewitness or 'D' for double verification, written by PageSettings on the first load
    ''' and read by SaveVerbalOrder on each save.
    ''' </summary>
    Protected WithEvents hdnVerifReq As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Must equal 'Y', together with the DblVerifUser session key, before a double-verified save
    ''' goes through.
    ''' </summary>
    Protected WithEvents hdnDblVerified As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnDblVerifyUserCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtUserName As Global.System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtPassword As Global.System.Web.UI.HtmlControls.HtmlInputPassword
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents BtnLoadPrev As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' The page object is rebuilt on every request, so these instances keep nothing between
    ''' postbacks. State that must survive lives in hidden inputs and session.
    ''' </summary>
    Dim _genFun As New GenFunction
    Dim _IPVerbalBll As New IPVerbalOrderBLL
    ''' <summary>
    ''' Filled field by field in SaveVerbalOrder and handed whole to the BLL's SaveVerbalOrder.
    ''' </summary>
    Dim _IpverbalDto As New IPVerbalOrderDto
    ''' <summary>
    ''' Holds the order list that LoadVerbalOrders binds to the repeater, after adding a computed
    ''' VerifFlag column.
    ''' </summary>
    Dim _DtVerbal As New DataTable

    ''' <summary>
    ''' Fills the header from the first row of the patient lookup and the first row of the bed
    ''' lookup. Any exception, such as an empty result table or a missing query value, is caught and
    ''' logged, and header fields not yet written stay blank.
    ''' </summary>
    Sub LoadPatient()
        Dim docName, patientName, genderAge, Admitdate, Ptid, IPNo As String
        Dim bedNo As String = ""
        Dim bll As New PatientBLL
        Dim IPbll As New InPatientBLL
        Dim dt As New DataTable
        Dim dtBed As New DataTable
        Ptid = Request("Pt_No")
        IPNo = Request("IpNo")
        Admitdate = Request("AdmitDate")
        Try
            If Ptid.Length > 0 Then
                dt = bll.GetPatientById(Ptid, "", "", "", "")
                Div_Patient_ID.InnerText = Ptid
                ' Doubled dots in the stored name collapse to one before proper-casing, e.g.
                ' 'A..B' becomes 'A.B'.
                patientName = StrConv(dt.Rows(0)("PTC_PTNAME").ToString.Replace("..", "."), VbStrConv.ProperCase)
                Div_Admission_Date.InnerText = Admitdate
                Div_IP_Number.InnerText = IPNo
                ' Each age part is appended only when its column is non-null and above zero. A
                ' Gender of 'F' with 0 years, 0 months and 5 days gives 'F/ 5D'.
                genderAge = dt.Rows(0)("Gender") + "/ "
                If Not IsDBNull(dt.Rows(0)("PTN_YEARAGE")) AndAlso dt.Rows(0)("PTN_YEARAGE") > 0 Then
                    genderAge = genderAge & dt.Rows(0)("PTN_YEARAGE") & "Y "
                End If
                If Not IsDBNull(dt.Rows(0)("PTN_MONTHAGE")) AndAlso dt.Rows(0)("PTN_MONTHAGE") > 0 Then
                    genderAge = genderAge & dt.Rows(0)("PTN_MONTHAGE") & "M "
                End If
                If Not IsDBNull(dt.Rows(0)("PTN_DAYAGE")) AndAlso dt.Rows(0)("PTN_DAYAGE") > 0 Then
                    genderAge = genderAge & dt.Rows(0)("PTN_DAYAGE") & "D"
                End If
                ' Written as InnerHtml rather than text so that the non-breaking spaces and the
                ' span around the age render as markup.
                Div_Patient_Name.InnerHtml = patientName & "&nbsp;,&nbsp;  <span>" & genderAge & "</span>"
            End If
            Dim nursingStation, RoomType As String
            ' The bed lookup's admission date overwrites the AdmitDate query value written a few
            ' lines above, so the date shown comes from stored data whenever IpNo is present.
            If IPNo.Length > 0 Then
                dtBed = IPbll.GetPatientBedInfoById(IPNo, "")
                Div_Admission_Date.InnerText = _genFun.GetDateString(dtBed.Rows(0)("Admission_Date"), "dd/MM/yyyy hh:mm:ss tt")
                docName = dtBed.Rows(0)("Doctor_Name")
                Div_Doctor_Name.InnerText = "Dr. " & docName
                nursingStation = dtBed.Rows(0)("Nursing_Station")
                Div_Nursing_Station.InnerText = nursingStation
                bedNo = dtBed.Rows(0)("Bed_Number")

                Div_Bed_Number.InnerText = bedNo

                RoomType = dtBed.Rows(0)("Room_Type")

                Div_Room_Type.InnerText = RoomType
                ' Only the room description is null-checked. When it is null, a blank is shown
                ' instead.
                If Not IsDBNull(dtBed.Rows(0)("RMC_DESC")) Then
                    Div_Room.InnerText = dtBed.Rows(0)("RMC_DESC")
                Else
                    Div_Room.InnerText = ""
                End If
            End If

        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")


        End Try
    End Sub

    ''' <summary>
    ''' Checks the form in a fixed order and stops at the first failure, showing a client warning
    ''' and returning False. The checks are: calling date present, doctor code chosen, some content
    ''' for a re-checked new order, and calling date not earlier than the admission date.
    ''' </summary>
    Function ValidatePage() As Boolean
        Dim CalDate, patAdmitDate As DateTime
        Dim calladate As String
        If txtEntDate.Value = "" Then
            _genFun.RunScript(Me, "ShowError('Warning','Please enter calling date')", False)
            txtEntDate.Focus()
            ValidatePage = False
            Exit Function
        End If

        ' The check is on the hidden doctor code, not the visible txtDocList text, so a typed name
        ' with no code behind it still fails.
        If hiddoccode.Value = "" Then
            _genFun.RunScript(Me, "ShowError('Warning','Please select a doctor')", False)
            txtDocList.Focus()
            ValidatePage = False
            Exit Function
        End If
        ' The content rule applies only to new orders; in edit mode (hdnMode 'E') it is skipped.
        ' Any one of prescription flag, investigation flag or instruction text satisfies it.
        If ChkVerified.Checked = True And hdnMode.Value <> "E" Then
            If hidPrescent.Value = "" And hidInvent.Value = "" And txtinstructions.Value = "" Then
                _genFun.RunScript(Me, "ShowError('Warning','Prescription or investigation or instructions is mandatory')", False)
                ValidatePage = False
                Exit Function
            End If
        End If


        ' Both dates are compared as whole days. The calling date is parsed with its time,
        ' reformatted as dd/MM/yyyy with the invariant culture, and parsed again, which drops the
        ' time. A call at 11:30 PM on the admission day therefore equals the admission date and
        ' passes, while a call on the previous day fails.
        _genFun.ConvertToDate(Request("AdmitDate"), patAdmitDate, "dd/MM/yyyy")
        _genFun.ConvertToDate(txtEntDate.Value, CalDate, "dd/MM/yyyy hh:mm:ss tt")
        calladate = CalDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        _genFun.ConvertToDate(calladate, CalDate, "dd/MM/yyyy")

        If CalDate < patAdmitDate Then
            _genFun.RunScript(Me, "ShowError('Warning','Called date should be greater than admission date')", False)

            ValidatePage = False
            Exit Function
        End If
        ValidatePage = True
    End Function

    Sub ClearControls()
        txtinstructions.Value = String.Empty
        hiddoccode.Value = String.Empty
        hdnMode.Value = String.Empty
        txtDocList.Value = String.Empty
    End Sub
    ''' <summary>
    ''' The save runs in stages, and each stage can end the postback without saving: validation,
    ''' then the re-checked box, then the second-user verification selected by hdnVerifReq. When
    ''' verification is still missing, the client is asked to open the matching dialog, and this
    ''' postback stores nothing. The order is saved only on a later postback, once both the hidden
    ''' flag and the session key are present.
    ''' </summary>
    Sub SaveVerbalOrder()
        If ValidatePage() = True Then
            ' An order is never stored unless the re-checked box is ticked.
            If ChkVerified.Checked = False Then
                _genFun.RunScript(Me, "ShowError('Warning','Please mark re-checked with doctor')", False)
                ChkVerified.Focus()
                Exit Sub
            Else
                If hdnVerifReq.Value = "D" Then
                    ' Both the hidden 'verified' flag and the DblVerifUser session key written by
                    ' GetDVUserAuth are required. If either is missing, the user is sent back to
                    ' the dialog.
                    If String.IsNullOrEmpty(hdnDblVerified.Value.Trim) Or String.IsNullOrEmpty(Session("DblVerifUser")) Then
                        _genFun.RunScript(Me, "DoubleVerification();", False)
                        hdnVerifCalledBy.Value = "btnSave"
                        Exit Sub
                    End If
                ElseIf hdnVerifReq.Value = "E" Then
                    If String.IsNullOrEmpty(hdnEyeWitnessVerified.Value) Or String.IsNullOrEmpty(Session("EyeWitnessUser")) Then
                        _genFun.RunScript(Me, "EyewitnessVerification();", False)
                        hdnVerifCalledBy.Value = "btnSave"
                        Exit Sub
                    End If
                End If
                ' Appending an empty string turns a missing session value into '' rather than
                ' Nothing. Each flag is True only when its hidden value is exactly 'Y' and the
                ' session holds a user code.
                _IpverbalDto.dblVerifUser = Session("DblVerifUser") & ""
                _IpverbalDto.dblVerifChk = IIf(hdnDblVerified.Value = "Y" And _IpverbalDto.dblVerifUser <> "", True, False)
                _IpverbalDto.EyeWitnessChk = IIf(hdnEyeWitnessVerified.Value = "Y" And Session("EyeWitnessUser") & "" <> "", True, False)
                _IpverbalDto.EyeWitnessUser = Session("EyeWitnessUser") & ""
                ' A stored request number means the order already exists, so the save switches to
                ' edit mode even if hdnMode was cleared.
                If hidReqNo.Value <> "" Then
                    hdnMode.Value = "E"
                End If
                ' The IP number is taken from the header div filled by LoadPatient. The admitting
                ' doctor comes from the DoCode query value, and the calling user comes from
                ' session UserCode.
                _IpverbalDto.IP_NO = Div_IP_Number.InnerText
                _IpverbalDto.UserCode = Session("UserCode")
                _IpverbalDto.VOC_ADMDOCODE = Request("DoCode")
                _IpverbalDto.VOC_CALLDOCODE = hiddoccode.Value
                _IpverbalDto.VOC_CALLUSCODE = Session("UserCode")
                _IpverbalDto.VOC_INSTRCTIONS = txtinstructions.Value
                Dim strVOC_VERIFYINSTR As String = ""

                If ChkVerified.Checked = True Then
                    strVOC_VERIFYINSTR = "Y"
                Else
                    strVOC_VERIFYINSTR = "N"
                End If
                _IpverbalDto.VOC_VERIFYINSTR = strVOC_VERIFYINSTR
                ' Parsed with the full date-time pattern straight into the DTO field, so the
                ' stored calling date keeps the time that ValidatePage dropped for its comparison.
                _genFun.ConvertToDate(txtEntDate.Value, _IpverbalDto.VOD_CALLDATE, "dd/MM/yyyy hh:mm:ss tt")
                ' Only '1' counts as existing. Any other value, including empty, stores 'N'.
                If hidPrescent.Value = "1" Then
                    _IpverbalDto.VOC_PRESCEXIST = "Y"
                Else
                    _IpverbalDto.VOC_PRESCEXIST = "N"
                End If
                If hidInvent.Value = "1" Then
                    _IpverbalDto.VOC_INVGSTEXIST = "Y"
                Else
                    _IpverbalDto.VOC_INVGSTEXIST = "N"
                End If
                ' When editing, the serial number and both existence flags come from hidden fields
                ' loaded by EditRow. They overwrite the flags computed just above.
                If hdnMode.Value = "E" Then
                    _IpverbalDto.EditMode = "E"
                    _IpverbalDto.VON_SLNO = hidReqNo.Value
                    _IpverbalDto.VOC_INVGSTEXIST = HidInvestEntry.Value
                    _IpverbalDto.VOC_PRESCEXIST = HidprescEntry.Value
                End If
                _IpverbalDto.MultiHospitalCode = Session("HoCode").ToString.Trim

                Dim ReqSlno As String = ""
                ' The BLL returns the request serial number, or the text 'False' on failure. Any
                ' other string is taken as success.
                ReqSlno = _IPVerbalBll.SaveVerbalOrder(_IpverbalDto)
                If ReqSlno <> "False" Then
                    ' For a new order the returned number is kept in hidReqNo. The next save of
                    ' the same form is then treated as an edit of this order rather than a second
                    ' insert.
                    If hdnMode.Value <> "E" Then
                        hidReqNo.Value = ReqSlno
                        If ChkVerified.Checked = False Then
                            _genFun.RunScript(Me, "ShowError('Warning','Data saved successfully, Please verify the order')", False)
                        Else
                            _genFun.RunScript(Me, "ShowError('Info','Data saved successfully');", False)
                        End If
                        _genFun.RunScript(Me, "ShowButtonDiv();", False)
                    Else
                        _genFun.RunScript(Me, "ShowError('Info','Data edited successfully');", False)
                        _genFun.RunScript(Me, "ShowButtonDiv();", False)

                    End If
                    ' After any successful save, the order list is rebound, the prescriptions and
                    ' investigations linked to hidReqNo are redrawn, and the form stays in edit
                    ' mode.
                    LoadVerbalOrders()
                    LoadPrecInvgst(hidReqNo.Value)
                    hdnMode.Value = "E"
                Else
                    _genFun.RunScript(Me, "ShowError('Error','Error on save')", False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds every verbal order for the IpNo query value to the repeater. When rows exist,
    ''' VerifFlag gets a constant expression, so every row shows the same icon: eyewitness or
    ''' double-verified, according to the nurse station parameter for the session's outlet.
    ''' </summary>
    Sub LoadVerbalOrders()
        _DtVerbal = _IPVerbalBll.LoadVerbalOrders(Request("IpNo").Trim)
        _DtVerbal.Columns.Add("VerifFlag")
        If _DtVerbal.Rows.Count > 0 Then
            Dim stationBll As NurseStationBLL
            Dim StationDetails As New NurseStationDto
            stationBll = New NurseStationBLL
            StationDetails = stationBll.GetNurseParam(Session("OutletCode"))
            If StationDetails.VERBALORDEREYEWITNESS = True Then
                ' Inside a DataColumn expression, a doubled single quote stands for one quote.
                ' Each row therefore receives the literal img tag with single-quoted attributes.
                _DtVerbal.Columns("VerifFlag").Expression = "'<img src=''../Img/Eye16.png'' style=''width:16px;height:16px'' title=''Eyewitness''>'"
            Else
                _DtVerbal.Columns("VerifFlag").Expression = "'<img src=''../img/Priority01.png'' style=''width:16px;height:16px'' title=''Double Verified''>'"
            End If
        End If
        RptVerbalOrders.DataSource = _DtVerbal
        RptVerbalOrders.DataBind()
    End Sub

    ''' <summary>
    ''' Resets verification for a fresh form. It clears the hidden verification fields and removes
    ''' the DblVerifUser and EyeWitnessUser session keys, so a verifier stored by an earlier visit
    ''' is not reused. It then sets hdnVerifReq to 'E' when the outlet requires an eyewitness and to
    ''' 'D' otherwise. Because it runs only on the first load, a verifier stored during this visit
    ''' stays valid for later saves on the same page.
    ''' </summary>
    Sub PageSettings()
        Try
            hdnEyeWitnessVerified.Value = ""
            hdnDblVerified.Value = ""
            hdnDblVerifyUserCode.Value = ""
            hdnEyeWitnessNurseCode.Value = ""
            Session.Remove("DblVerifUser")
            Session.Remove("EyeWitnessUser")
            Dim StationDetails As New NurseStationDto
            Dim stationBll As NurseStationBLL
            stationBll = New NurseStationBLL
            StationDetails = stationBll.GetNurseParam(Session("OutletCode"))
            If StationDetails.VERBALORDEREYEWITNESS = True Then
                hdnVerifReq.Value = "E"

            Else
                hdnVerifReq.Value = "D"
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try

    End Sub

    ''' <summary>
    ''' CheckSession runs on every request before anything else. Patient header, order list and
    ''' verification settings load only on the first request, and postbacks rely on control state
    ''' and hidden inputs. The DrawPicker script is requested on every request, not only the first.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _genFun.CheckSession()
        If Not IsPostBack Then
            LoadPatient()
            LoadVerbalOrders()
            PageSettings()
        End If
        _genFun.RunScript(Me, " DrawPicker();", False)

    End Sub


    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        SaveVerbalOrder()

    End Sub

    ''' <summary>
    ''' EditRow copies the clicked order's stored values from the repeater item's hidden fields and
    ''' labels into the entry form. It switches to edit mode and keeps the CommandArgument order
    ''' number in hidReqNo, where SaveVerbalOrder reads it as VON_SLNO.
    ''' </summary>
    Protected Sub RptVerbalOrders_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles RptVerbalOrders.ItemCommand
        Select Case e.CommandName
            Case "EditRow"
                hdnMode.Value = "E"
                txtEntDate.Value = CType(e.Item.FindControl("hidEntryDate"), HtmlInputHidden).Value
                txtDocList.Value = CType(e.Item.FindControl("LblDocName"), Label).Text
                hiddoccode.Value = CType(e.Item.FindControl("hidCalledDoctor"), HtmlInputHidden).Value
                ' The label holds HTML-encoded text, so it is decoded to put the literal
                ' characters back into the textarea.
                txtinstructions.Value = HttpUtility.HtmlDecode(CType(e.Item.FindControl("LblInstructions"), Label).Text)
                hidReqNo.Value = e.CommandArgument.ToString
                Dim ChkVerify As String = CType(e.Item.FindControl("hidverified"), HtmlInputHidden).Value
                ' Values other than 'N' or 'Y' leave the checkbox as it was.
                Select Case ChkVerify
                    Case "N"
                        ChkVerified.Checked = False
                    Case "Y"
                        ChkVerified.Checked = True
                End Select
                HidprescEntry.Value = CType(e.Item.FindControl("hidPrescription"), HtmlInputHidden).Value
                HidInvestEntry.Value = CType(e.Item.FindControl("hidInvestigation"), HtmlInputHidden).Value

                ' Val turns the argument into a number, and non-numeric text gives 0. With 0,
                ' LoadPrecInvgst skips the prescription lookup.
                LoadPrecInvgst(Val(e.CommandArgument.ToString))

                txtinstructions.Focus()
                _genFun.RunScript(Me, "ShowButtonDiv();", False)

        End Select

    End Sub

    ''' <summary>
    ''' Hides the edit image unless the order was called by the current session user and its edit
    ''' time falls within the last HospitalTime hours. With HospitalTime 24, an order edited 23
    ''' hours ago keeps its edit image, while one edited 25 hours ago loses it.
    ''' </summary>
    Protected Sub RptVerbalOrders_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles RptVerbalOrders.ItemDataBound
        Dim timeExp As DateTime

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Session keys are case-insensitive, so 'usercode' reads the same entry as 'UserCode'
            ' used elsewhere.
            If CType(e.Item.FindControl("hidCalledNurse"), HtmlInputHidden).Value = Session("usercode") Then
                ' The stored edit date is cast to DateTime, formatted with the invariant culture,
                ' and parsed back by ConvertToDate into timeExp.
                Dim ordtime As String = CType(CType(e.Item.FindControl("hideditdate"), HtmlInputHidden).Value, DateTime).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
                _genFun.ConvertToDate(ordtime, timeExp, "dd/MM/yyyy hh:mm:ss tt")
                ' The empty Then branch keeps the image visible. Only orders older than the window
                ' reach the Else branch.
                If timeExp >= DateTime.Now.AddHours(-Session("HospitalTime")) Then
                Else
                    e.Item.FindControl("imgEdit").Visible = False
                End If
            Else
                e.Item.FindControl("imgEdit").Visible = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds one HTML fragment describing a single verbal order for client-side display. It
    ''' contains a patient header, the order details with the verifier, and the prescription and
    ''' investigation tables. paramData must carry the keys IPNO, ptno, Docode and VONkey. A missing
    ''' key throws KeyNotFoundException, which the Catch logs before returning Nothing.
    ''' </summary>
    <Web.Services.WebMethod()> _
    Public Shared Function LoadVerbalOrder(ByVal paramData As Dictionary(Of String, String)) As String
        Dim ipbll As New InPatientBLL
        Dim dt_Details As New DataTable
        Dim strdata As String = ""
        Dim _genFun As New GenFunction
        Dim dt_Other As New DataTable
        Dim Age As String = ""
        Dim verbalBll As New IPVerbalOrderBLL
        Dim dt_Orders As New DataTable

        Try
            dt_Orders = ipbll.GetPatientDataForAdmissionPrint(paramData("IPNO"))

            strdata = ""
            strdata &= "<div width='100%' class='LGBorder' style='background-color:rgb(240,240,240);margin-left: 27px;margin-top: 10px;color:black;'>"
            strdata &= "<table width='100%'  style='margin-top: 0px;'>"
            strdata &= "<tbody><tr>"
            strdata &= "<td>Patient ID</td>"
            strdata &= "<td><strong>" & paramData("ptno") & "</strong></td>"
            strdata &= "<td>Gender / Age</td>"
            ' Age follows the same rule as the page header: each part appears only when above
            ' zero. Val reads null, which becomes empty text, or non-numeric text as 0.
            If dt_Orders.Rows.Count > 0 Then
                Age = dt_Orders.Rows(0)("PTC_SEX").ToString() & "/"
                If Val(dt_Orders.Rows(0)("PTN_YEARAGE").ToString()) > 0 Then
                    Age = Age & dt_Orders.Rows(0)("PTN_YEARAGE").ToString() & "Y "
                End If
                If Val(dt_Orders.Rows(0)("PTN_MONTHAGE").ToString()) > 0 Then
                    Age = Age & dt_Orders.Rows(0)("PTN_MONTHAGE").ToString() & "M "
                End If
                If Val(dt_Orders.Rows(0)("PTN_DAYAGE").ToString()) > 0 Then
                    Age = Age & dt_Orders.Rows(0)("PTN_DAYAGE").ToString() & "D"
                End If
                strdata &= "<td><strong> " & Age & "</strong></td>"
                strdata &= "</tr>"
                strdata &= "<tr>"
                strdata &= "<td>Patient Name</td>"
                If Not IsDBNull(dt_Orders.Rows(0)("PatientName")) Then
                    strdata &= "<td width='37%'><strong>" & StrConv(dt_Orders.Rows(0)("PatientName").ToString(), VbStrConv.ProperCase) & "</strong></td>"
                Else
                    strdata &= "<td width='37%'><strong></strong></td>"
                End If

                strdata &= "<td>DOB</td>"

                If Not IsDBNull(dt_Orders.Rows(0)("PTD_DOB")) Then
                    strdata &= " <td><strong>" & _genFun.GetDateString(dt_Orders.Rows(0)("PTD_DOB").ToString(), "dd/MM/yyyy") & "</strong></td>"
                Else
                    strdata &= " <td><strong></strong></td>"
                End If
            End If
            strdata &= "</tr>"

            strdata &= " <tr>"
            strdata &= "<td>Address</td>"
            ' Address parts are joined with ', ' and null parts are skipped, so no leading or
            ' doubled separators appear. address1 'A', a null address2 and address3 'C' give 'A,
            ' C'.
            dt_Other = ipbll.GetInPatientInfo(paramData("IPNO"))
            Dim strAddress As String = ""
            If dt_Other.Rows.Count > 0 Then
                If Not IsDBNull(dt_Other.Rows(0)("address1")) Then
                    strAddress = strAddress & dt_Other.Rows(0)("address1")
                End If
                If Not IsDBNull(dt_Other.Rows(0)("address2")) Then
                    If strAddress <> "" Then
                        strAddress &= ", "
                    End If
                    strAddress = strAddress & dt_Other.Rows(0)("address2")
                End If
                If Not IsDBNull(dt_Other.Rows(0)("address3")) Then
                    If strAddress <> "" Then
                        strAddress &= ", "
                    End If
                    strAddress = strAddress & dt_Other.Rows(0)("address3")
                End If
                If strAddress <> "" Then
                    strdata = strdata & " <td><strong>" & strAddress & "</strong></td>"
                Else
                    strdata = strdata & " <td><strong></strong></td>"
                End If
            Else
                strdata = strdata & " <td><strong></strong></td>"
            End If

            strdata = strdata & "<td>Admit Date</td>"
            If dt_Orders.Rows.Count > 0 Then
                If Not IsDBNull(dt_Orders.Rows(0)("AdmitDate")) Then
                    strdata = strdata & "<td><strong>" & _genFun.GetDateString(dt_Orders.Rows(0)("AdmitDate"), "dd/MM/yyyy hh:mm:ss tt") & "</strong></td>"
                Else
                    strdata = strdata & "<td><strong></strong></td>"
                End If
                strdata = strdata & "</tr>"
                strdata = strdata & " <tr>"
                strdata = strdata & "<td>Bed</td>"
                If Not IsDBNull(dt_Orders.Rows(0)("BedNo")) Then
                    strdata = strdata & " <td colspan='3'><strong>" & dt_Orders.Rows(0)("BedNo") & "</strong></td>"
                Else
                    strdata = strdata & " <td><strong></strong></td>"
                End If
            End If

            strdata = strdata & "</tr>"
            strdata = strdata & "</tbody></table></div>"

            ' Only the first returned row is shown, looked up by doctor code, numeric VONkey and
            ' IP number.
            dt_Details = verbalBll.Load_VerbalOrder(paramData("Docode"), Val(paramData("VONkey")), paramData("IPNO"), Nothing, "VO", "N")
            If dt_Details.Rows.Count > 0 Then

                strdata &= "<div width='100%'class='LGBorder' style='margin-left: 27px;margin-top: 10px;'>"
                strdata &= "<table width='100%' class='TableData'>"
                strdata &= "<tr>"
                strdata &= "<td>Called Date </td>"
                strdata &= "<td>:</td>"
                strdata &= "<td style='font-weight: bold;'>" & CType(dt_Details.Rows(0)("VOD_CALLDATE"), DateTime).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " </td>"

                strdata = strdata & "<td style='width: 8%;'>Informed Doctor </td>"
                strdata = strdata & "<td>:</td>"
                strdata = strdata & "<td style='font-weight: bold;'>Dr. " & dt_Details.Rows(0)("CALLEDDOCTOR") & " </td>"
                strdata = strdata & "<td style='width: 14%;'>Requested By </td>"
                strdata = strdata & "<td>:</td>"
                strdata = strdata & "<td style='font-weight: bold;'>" & dt_Details.Rows(0)("CALLEDNURSE") & " </td>"
                strdata = strdata & "</tr>"
                If Not IsDBNull(dt_Details.Rows(0)("VOC_INSTRCTIONS")) Then
                    strdata = strdata & "<tr>"
                    strdata = strdata & "<td>Instructions</td>"
                    strdata = strdata & "<td>:</td>"
                    ' Instructions are HTML-encoded before insertion, so markup typed into them
                    ' displays as text.
                    strdata = strdata & "<td colspan='7' style='word-break:break-word;'>" & HttpUtility.HtmlEncode(dt_Details.Rows(0)("VOC_INSTRCTIONS")) & "</td>"
                    strdata = strdata & "</tr>"
                End If

                strdata = strdata & "</table>"

                ' The verifier line appears only when DblVerified is 'Y' and a verifier name
                ' exists. Its icon follows the outlet's current setting, as in LoadVerbalOrders.
                If dt_Details.Rows(0)("DblVerified").ToString.Trim = "Y" Then
                    If Not IsDBNull(dt_Details.Rows(0)("DblVerifUserName")) Then
                        strdata = strdata & "<div class='Clear'></div>"
                        strdata = strdata & "<table width='50%'>"
                        strdata = strdata & "<tr>"
                        strdata = strdata & "<td style='width:15%;color:black;'>Verified By</td>"
                        Dim StationDetails As NurseStationDto
                        Dim stationBll As NurseStationBLL
                        Dim VerifImage As String
                        StationDetails = New NurseStationDto
                        stationBll = New NurseStationBLL
                        StationDetails = stationBll.GetNurseParam(HttpContext.Current.Session("OutletCode"))
                        If StationDetails.VERBALORDEREYEWITNESS = True Then
                            VerifImage = "<img src='../img/Eye16.png' style='width:16px;height:16px' title='Eyewitness'>"

                        Else
                            VerifImage = "<img src='../img/Priority01.png' style='width:16px;height:16px' title='Double Verified'>"
                        End If
                        strdata = strdata & "<td style='color:black;'>" & VerifImage & dt_Details.Rows(0)("DblVerifUserName") & "</td>"
                        strdata = strdata & "</tr>"
                        strdata = strdata & "</table>"
                    End If
                End If
            End If

            Dim Prsc_bll As New IPPrescriptionBLL
            Dim sln As Integer
            Dim Dosage As Double
            Dim Status As String
            sln = 0
            Dosage = 0
            Status = ""
            ' Prescriptions are queried only for a positive VONkey.
            If Val(paramData("VONkey")) > 0 Then
                dt_Details = Prsc_bll.LoadPrescription(0, paramData("IPNO"), "", "", paramData("VONkey"), "N", "N")
            End If

            If Not dt_Details Is Nothing AndAlso dt_Details.Rows.Count > 0 Then

                strdata &= "<div style='width: 100%;' class='TSDashBoard SixtyPerW LGBorder LGShadow '>"
                strdata &= "<h4>Prescription</h4>"
                strdata &= "<div class='DashContent' style='margin-bottom: 0px;' >"
                strdata &= "<table  class='CommonTable' style='width: 100%;'>"
                strdata &= "<tr>"
                strdata &= "<th>Sl#</th>"
                strdata &= "<th>Medicine</th>"
                strdata &= "<th>Dosage</th>"
                strdata &= "<th>Frequency</th>"
                strdata &= "<th>Route</th>"
                strdata &= "<th>Period</th>"
                strdata &= "<th>Remarks</th>"
                strdata &= "<th>Status</th>"
                strdata &= "</tr>"

                sln = 0
                For Each dRow As DataRow In dt_Details.Rows
                    sln = sln + 1


                    If Not IsDBNull(dRow("Dosage")) Then
                        ' Val reads the leading number of the dosage text, so '2.5 ml' shows as
                        ' 2.5.
                        Dosage = Val(dRow("Dosage"))
                    Else
                        Dosage = 0
                    End If

                    strdata = strdata & "<tr>"
                    strdata = strdata & "<td>" & sln & "</td>"
                    strdata = strdata & "<td style='text-align:left'>" & StrConv(dRow("GenericName"), VbStrConv.ProperCase) & " (" & StrConv(dRow("MedicineName"), VbStrConv.ProperCase) & ")</td>"
                    strdata = strdata & "<td style='text-align:left'>" & Dosage & " </td>"
                    strdata = strdata & "<td style='text-align:left'>" & IIf(IsDBNull(dRow("Frequency")), "", dRow("Frequency")) & "</td>"
                    strdata = strdata & "<td style='text-align:left'>" & IIf(IsDBNull(dRow("Route")), "", dRow("Route")) & "</td>"
                    ' ' day(s)' is always appended, even when Period is null and shows as empty.
                    strdata = strdata & "<td style='text-align:left'>" & IIf(IsDBNull(dRow("Period")), "", dRow("Period")) & " day(s)" & "</td>"
                    strdata = strdata & "<td style='text-align:left'>" & IIf(IsDBNull(dRow("Remarks")), "", dRow("Remarks")) & "</td>"
                    ' Codes 1, 2 and 3 give Stop, Continue and Stop After Course. For any other
                    ' code, Status keeps its earlier value.
                    If dRow("Status") = 1 Then
                        Status = "Stop"
                    ElseIf dRow("Status") = 2 Then
                        Status = "Continue"
                    ElseIf dRow("Status") = 3 Then
                        Status = "Stop After Course"
                    End If

                    strdata = strdata & "<td>" & Status & "</td>"
                    strdata = strdata & "</tr>"
                Next
                strdata = strdata & "</table></div></div>"
            End If


            Dim INVbll As New IPInvestigationBLL
            Dim dt_Investigations As New DataTable
            dt_Investigations = INVbll.LoadInvestigationsForVerbalOrder(Val(paramData("VONkey")), paramData("IPNO"), "")

            If dt_Investigations.Rows.Count > 0 Then
                strdata = strdata & "<div style='width: 100%;' class='TSDashBoard LGBorder LGShadow'>"
                strdata = strdata & "<h4>Investigation Orders</h4>"
                strdata = strdata & "<div class='DashContent' style='margin-bottom: 0px;' >"
                strdata = strdata & "<br/>"
                strdata = strdata & "<table class='TableData' style='width:100%;'>"
                strdata = strdata & "<tr>"
                strdata = strdata & "<th class='TableHead' align='left' style='width:5px;'>Sl#</th>"
                strdata = strdata & "<th class='TableHead' align='left;'  style='text-align:left;' >Time</th>"
                strdata = strdata & "<th class='TableHead' align='left;'  style='text-align:left;' >Description</th>"
                strdata = strdata & "<th class='TableHead' align='left' style='' >Remarks</th>"
                strdata = strdata & "</tr>"
            End If

            Dim cnt As Integer
            Dim CallDate As DateTime

            ' The empty filter keeps all rows. The sort lists procedures by name, then the newest
            ' request first, and only the time of day of each request is shown.
            For Each dr As DataRow In dt_Investigations.Select("", "PROCNAME Asc,ReqDate desc")
                cnt = cnt + 1
                strdata = strdata & "<tr>"
                strdata = strdata & "<td class='TableData'>" & cnt & "</td>"
                _genFun.ConvertToDate(dr("ReqDate"), CallDate, "dd/MM/yyyy hh:mm:ss tt")
                strdata = strdata & "<td class='TableData' style='text-align:left;'>" & CallDate.ToString("hh:mm:ss tt", CultureInfo.InvariantCulture) & "</td>"
                strdata = strdata & "<td class='TableData' style='text-align:left;'>" & StrConv(dr("Description"), VbStrConv.ProperCase) & "</td>"
                strdata = strdata & "<td class='TableData' style='word-break:break-word;'>" & IIf(IsDBNull(dr("Remarks")), "", dr("Remarks")) & "</td>"

                strdata = strdata & "</tr>"
            Next
            ' The table and its two wrapper divs are closed only when rows exist, matching the
            ' tags opened above under the same condition.
            If dt_Investigations.Rows.Count > 0 Then
                strdata = strdata & "</table>"
            End If

            If dt_Investigations.Rows.Count > 0 Then
                strdata = strdata & "</div>"
                strdata = strdata & "</div>"
            End If

            strdata = strdata & "</div>"

            Return strdata
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Renders the prescriptions and investigations linked to one verbal order into DivEditData.
    ''' When there is content, the client is asked to show the div, run SetDatatableDetails and
    ''' shrink the instructions box to 50px. With nothing to show, the div is hidden and the box
    ''' goes back to 100px. It is called after a save, from EditRow, and from BtnLoadPrev, and any
    ''' exception is only logged.
    ''' </summary>
    Private Sub LoadPrecInvgst(ByVal vonslno As Long)
        Dim dt_Details As New DataTable
        Dim strdata As String = ""

        Try
            Dim Prsc_bll As New IPPrescriptionBLL
            Dim sln As Integer
            Dim Dosage As Double
            Dim Status As String
            sln = 0
            Dosage = 0
            Status = ""
            ' A vonslno of 0, as for an order not yet saved, skips the prescription query. Request
            ' lookups are case-insensitive, so 'IPNO' finds the IpNo query value.
            If vonslno > 0 Then
                dt_Details = Prsc_bll.LoadPrescription(0, Request("IPNO"), "", "", vonslno, "N", "N")
            End If

            If Not dt_Details Is Nothing AndAlso dt_Details.Rows.Count > 0 Then
                strdata &= "<div class='SubText' style='margin-bottom: 10px;'>Prescription</div>"
                strdata &= "<div class='DashContent' style='margin-bottom: 0px;width: 100%;' >"
                strdata &= "<table class='CommonTable' style='width:100%; margin-top:1px;padding:0px;'  cellspacing='0' cellpadding='0' id='tblPrescription'>"
                strdata &= "<thead>"
                strdata &= "<th style='text-align:left;'>Sl#</th>"
                strdata &= "<th style='text-align:left;width:20%;'>Medicine</th>"
                strdata &= "<th style='text-align:left;'>Dosage</th>"
                strdata &= "<th style='text-align:left;'>Frequency</th>"
                strdata &= "<th style='text-align:left;'>Route</th>"
                strdata &= "<th style='text-align:left;'>Period</th>"
                strdata &= "<th style='text-align:left;width:20%;'>Remarks</th>"
                strdata &= "<th style='text-align:left;'>Status</th>"
                strdata &= "</thead>"
                strdata &= "<tbody>"

                sln = 0


                For Each dRow As DataRow In dt_Details.Rows
                    sln = sln + 1


                    If Not IsDBNull(dRow("Dosage")) Then
                        Dosage = Val(dRow("Dosage"))
                    Else
                        Dosage = 0
                    End If

                    strdata = strdata & "<tr>"
                    strdata = strdata & "<td style='text-align:left;'>" & sln & "</td>"
                    strdata = strdata & "<td style='text-align:left;white-space:normal;width:20%;'>" & StrConv(dRow("GenericName"), VbStrConv.ProperCase) & " (" & StrConv(dRow("MedicineName"), VbStrConv.ProperCase) & ")</td>"
                    strdata = strdata & "<td style='text-align:left;'>" & Dosage & " </td>"
                    strdata = strdata & "<td style='text-align:left;'>" & IIf(IsDBNull(dRow("Frequency")), "", dRow("Frequency")) & "</td>"
                    strdata = strdata & "<td style='text-align:left;'>" & IIf(IsDBNull(dRow("Route")), "", dRow("Route")) & "</td>"
                    strdata = strdata & "<td style='text-align:left;'>" & IIf(IsDBNull(dRow("Period")), "", dRow("Period")) & " day(s)" & "</td>"
                    strdata = strdata & "<td style='text-align:left;white-space:normal;width:20%;'>" & IIf(IsDBNull(dRow("Remarks")), "", dRow("Remarks")) & "</td>"
                    ' Same status mapping as in LoadVerbalOrder: 1 Stop, 2 Continue, 3 Stop After
                    ' Course.
                    If dRow("Status") = 1 Then
                        Status = "Stop"
                    ElseIf dRow("Status") = 2 Then
                        Status = "Continue"
                    ElseIf dRow("Status") = 3 Then
                        Status = "Stop After Course"
                    End If
                    strdata = strdata & "<td style='text-align:left;'>" & Status & "</td>"
                    strdata = strdata & "</tr>"
                Next
                strdata = strdata & "</tbody>"
                strdata = strdata & "</table></div>"
            End If

            Dim INVbll As New IPInvestigationBLL
            Dim dt_Investigations As New DataTable
            ' Unlike the prescription query, the investigation query runs even when vonslno is 0.
            dt_Investigations = INVbll.LoadInvestigationsForVerbalOrder(vonslno, Request("IPNO"), "")

            If dt_Investigations.Rows.Count > 0 Then
                strdata &= "<div class='SubText' style='margin-bottom: 2px;'>Investigations</div>"
                strdata &= "<div class='DashContent' style='margin-bottom: 0px;width: 100%;' >"
                strdata &= "<br/>"
                strdata &= "<table class='CommonTable' style='width:100%; margin-top:1px;padding:0px;'  cellspacing='0' cellpadding='0' id='tblInvestigation'>"
                strdata &= "<thead>"
                strdata = strdata & "<th>Sl#</th>"
                strdata = strdata & "<th>Time</th>"
                strdata = strdata & "<th style='text-align:left;width:20%;'>Description</th>"
                strdata = strdata & "<th style='text-align:left;width:20%;'>Remarks</th>"
                strdata = strdata & "</thead>"
            End If

            Dim cnt As Integer
            Dim CallDate As DateTime
            ' Sorted by procedure name, then newest request first. Only the time part of each
            ' request date is shown.
            For Each dr As DataRow In dt_Investigations.Select("", "PROCNAME Asc,ReqDate desc")
                cnt = cnt + 1
                strdata = strdata & "<tr>"
                strdata = strdata & "<td>" & cnt & "</td>"
                _genFun.ConvertToDate(dr("ReqDate"), CallDate, "dd/MM/yyyy hh:mm:ss tt")
                strdata = strdata & "<td>" & CallDate.ToString("hh:mm:ss tt", CultureInfo.InvariantCulture) & "</td>"
                strdata = strdata & "<td style='text-align:left;width:20%;'>" & StrConv(dr("Description"), VbStrConv.ProperCase) & "</td>"
                strdata = strdata & "<td style='text-align:left;width:20%;'>" & IIf(IsDBNull(dr("Remarks")), "", dr("Remarks")) & "</td>"
                strdata = strdata & "</tr>"
            Next
            If dt_Investigations.Rows.Count > 0 Then
                strdata = strdata & "</table>"
            End If

            If dt_Investigations.Rows.Count > 0 Then
                strdata = strdata & "</div>"
            End If

            ' strdata stays empty only when both queries returned no rows.
            If strdata <> "" Then
                DivEditData.InnerHtml = strdata
                _genFun.RunScript(Me, "$('#DivEditData').show();", False)
                _genFun.RunScript(Me, "SetDatatableDetails();", False)
                _genFun.RunScript(Me, "$('#txtinstructions').css('height','50px');", False)
            Else
                _genFun.RunScript(Me, "$('#DivEditData').hide();", False)
                _genFun.RunScript(Me, "$('#txtinstructions').css('height','100px');", False)
            End If

        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the prescriptions and investigations for the order number currently kept in
    ''' hidReqNo.
    ''' </summary>
    Protected Sub BtnLoadPrev_ServerClick(sender As Object, e As EventArgs) Handles BtnLoadPrev.ServerClick
        LoadPrecInvgst(hidReqNo.Value)
    End Sub

    ''' <summary>
    ''' Checks a second user's credentials for double verification. The result is returned as
    ''' DataSet XML holding one row with UserCode, Auth ('Y' or 'N') and ErrMsg. Success requires
    ''' valid credentials, a user other than the logged-in one, and the DBLVERIFVERBAL permission.
    ''' Only then is the code stored in session DblVerifUser, which SaveVerbalOrder requires. Every
    ''' failure, including an exception, is reported as Auth 'N' with a message rather than raised.
    ''' </summary>
    <Web.Services.WebMethod()> _
    Public Shared Function GetDVUserAuth(ByVal UserName As String, ByVal Pwd As String) As String
        Dim UserBLL As New UserProfileBLL
        Dim UserDto As New UserProfileDto
        Dim userSettings As New SettingsBLL
        Dim ds As New DataSet
        Dim userListDT As New DataTable
        userListDT.Columns.Add("UserCode")
        userListDT.Columns.Add("Auth")
        userListDT.Columns.Add("ErrMsg")
        Try
            Dim dr = userListDT.NewRow
            UserDto = UserBLL.ValidateUser(UserName, Pwd)
            If Not String.IsNullOrEmpty(UserDto.UserCode) Then
                Dim LoginUser As String = HttpContext.Current.Session("UserCode")
                ' Codes are compared trimmed and upper-cased, so a logged-in ' nurse1' and a
                ' verifier 'NURSE1 ' match and self-verification is refused.
                If LoginUser.Trim.ToUpper = UserDto.UserCode.Trim.ToUpper Then
                    dr("UserCode") = ""
                    dr("Auth") = "N"
                    dr("ErrMsg") = "Loged In User cannot Authenticate"
                ElseIf userSettings.ChkUserPermission(UserDto.UserCode, "DBLVERIFVERBAL") = True Then
                    dr("UserCode") = UserDto.UserCode
                    dr("Auth") = "Y"
                    dr("ErrMsg") = ""
                    HttpContext.Current.Session("DblVerifUser") = UserDto.UserCode
                Else
                    dr("UserCode") = ""
                    dr("Auth") = "N"
                    dr("ErrMsg") = "Permission Denied"
                End If
                userListDT.Rows.Add(dr)
                ds.Tables.Add(userListDT)
                ' The client receives the serialised XML of the one-table DataSet as a string and
                ' reads Auth and ErrMsg from it.
                Return ds.GetXml
            Else
                dr("UserCode") = ""
                dr("Auth") = "N"
                dr("ErrMsg") = "Invalid User"
                userListDT.Rows.Add(dr)
                ds.Tables.Add(userListDT)
                Return ds.GetXml
            End If
        Catch ex As Exception
            Dim dr = userListDT.NewRow
            dr("UserCode") = ""
            dr("Auth") = "N"
            ' The exception message goes back to the client in ErrMsg. This Catch does not log.
            dr("ErrMsg") = ex.Message
            userListDT.Rows.Add(dr)
            ds.Tables.Add(userListDT)
            Return ds.GetXml
        End Try

    End Function


    ''' <summary>
    ''' Same credential check as GetDVUserAuth and the same DBLVERIFVERBAL permission, but for
    ''' eyewitness mode. Success stores the code in session EyeWitnessUser, and exceptions are
    ''' logged before being reported as Auth 'N'.
    ''' </summary>
    <Web.Services.WebMethod()> _
    Public Shared Function GetEyeWitnessUserAuth(ByVal UserName As String, ByVal Pwd As String) As String
        Dim UserBLL As New UserProfileBLL
        Dim UserDto As New UserProfileDto
        Dim userSettings As New SettingsBLL
        Dim _genFun As New GenFunction
        Dim ds As New DataSet
        Dim userListDT As New DataTable
        userListDT.Columns.Add("UserCode")
        userListDT.Columns.Add("Auth")
        userListDT.Columns.Add("ErrMsg")
        Try
            Dim dr = userListDT.NewRow
            UserDto = UserBLL.ValidateUser(UserName, Pwd)
            If Not String.IsNullOrEmpty(UserDto.UserCode) Then
                Dim LoginUser As String = HttpContext.Current.Session("UserCode")
                ' A user cannot act as eyewitness for their own session. Codes are compared
                ' trimmed and case-insensitively.
                If LoginUser.Trim.ToUpper = UserDto.UserCode.Trim.ToUpper Then
                    dr("UserCode") = ""
                    dr("Auth") = "N"
                    dr("ErrMsg") = "Loged In User cannot Authenticate"
                ElseIf UserDto.UserCode.Trim.ToUpper <> UserDto.UserCode.Trim.ToUpper Then
                    dr("UserCode") = ""
                    dr("Auth") = "N"
                    dr("ErrMsg") = "User Name/Password does not belong to the present Eye Witness"
                ElseIf userSettings.ChkUserPermission(UserDto.UserCode, "DBLVERIFVERBAL") = True Then
                    dr("UserCode") = UserDto.UserCode
                    dr("Auth") = "Y"
                    dr("ErrMsg") = ""
                    HttpContext.Current.Session("EyeWitnessUser") = UserDto.UserCode
                Else
                    dr("UserCode") = ""
                    dr("Auth") = "N"
                    dr("ErrMsg") = "Permission Denied"
                End If
                userListDT.Rows.Add(dr)
                ds.Tables.Add(userListDT)
                Return ds.GetXml
            Else
                dr("UserCode") = ""
                dr("Auth") = "N"
                ' An empty UserCode from ValidateUser is treated as failed credentials, and the
                ' caller gets Auth 'N'.
                dr("ErrMsg") = "Invalid User Name/Passowrd"
                userListDT.Rows.Add(dr)
                ds.Tables.Add(userListDT)
                Return ds.GetXml
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim dr = userListDT.NewRow
            dr("UserCode") = ""
            dr("Auth") = "N"
            dr("ErrMsg") = ex.Message
            userListDT.Rows.Add(dr)
            ds.Tables.Add(userListDT)

            Return ds.GetXml
        End Try

    End Function

End Class
