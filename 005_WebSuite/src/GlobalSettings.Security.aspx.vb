' Handles security on the global settings page: it reads the user's permissions into session
' flags, applies those flags to the page's update controls, labels the password links by whether a
' password is stored, and attaches client-side script to the form's controls.
' fp_GetSettingSecurity must run before fp_ImplementSettingSecurity and lnkSave_Click, because
' both read the AllowUpdate_Setting flag it writes. fp_ControlAttributes calls fp_GetLogLinkPath,
' which fills the log and attachment path boxes and builds their browse links. Saving checks the
' same flag, then stores the settings, rebuilds views and rebinds the controls.
#Region "    << Namespace Information >>"
Imports System
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.IO.Directory
Imports System.IO.DirectoryInfo
Imports System.IO.File
Imports System.String
#End Region

#Region "    << File Information >>"
Partial Public Class GlobalSettings
    Inherits BasePage
#Region " Private Sub fp_ChangePasswordLabels() "

    ''' <summary>
    ''' Sets the wording of the two password links from the stored settings. An empty result for a
    ''' key is treated as "no password yet" and gives the "Set" wording; any other value gives the
    ''' "Change" wording.
    ''' </summary>
    Private Sub fp_ChangePasswordLabels()
        ' Step 1: To check whether DCAAPASSWORD is set or not
        Dim lsPassword As String = ""
        Dim lcnOleDBConnection As OleDbConnection
        ' The connection is taken from session state, so a connection must already be stored under
        ' "cnGlobal" before this runs.
        lcnOleDBConnection = Session("cnGlobal")
        lsPassword = gf_GetSettings(lcnOleDBConnection, "GENERAL_DCAAPASSWORD", "", False, "", False)
        If lsPassword = String.Empty Then
            lnkChangeDCAAPassword.Text = "Set DCAA Password"
        Else
            lnkChangeDCAAPassword.Text = "Change DCAA Password"
        End If

        ' Step 2: To check whether CLOSINGPASSWORD is set or not
        lsPassword = String.Empty
        ' The same session connection is fetched again. The second lookup is independent of the
        ' first and only changes the closing-date link.
        lcnOleDBConnection = Session("cnGlobal")
        lsPassword = gf_GetSettings(lcnOleDBConnection, "GENERAL_CLOSINGPASSWORD", "", False, "", False)
        If lsPassword = String.Empty Then
            lnkSetClosingDatePassword.Text = "Set Closing Date Password"
        Else
            lnkSetClosingDatePassword.Text = "Change Closing Date Password"
        End If
    End Sub
#End Region

#Region " ImplementSettingSecurity "
    ''' <summary>
    ''' Enables or disables every update control with the single AllowUpdate_Setting flag, so
    ''' fp_GetSettingSecurity must have set that flag first. The session value is an Object
    ''' converted to Boolean, and a missing entry (Nothing) converts to False, which disables the
    ''' controls.
    ''' </summary>
    Public Sub fp_ImplementSettingSecurity()
        lnkSave.Enabled = Session("AllowUpdate_Setting")
        cmdApplyTaxes.Enabled = Session("AllowUpdate_Setting")
        cmdApplyRates.Enabled = Session("AllowUpdate_Setting")
        cmdTnEentryEval.Enabled = Session("AllowUpdate_Setting")
        cmdTEMemoRequired.Enabled = Session("AllowUpdate_Setting")
        cmdAutoApproveTEEmp.Enabled = Session("AllowUpdate_Setting")
        cmdELMemoRequired.Enabled = Session("AllowUpdate_Setting")
        cmdAutoApproveELEmp.Enabled = Session("AllowUpdate_Setting")
        lnkChangeDCAAPassword.Enabled = Session("AllowUpdate_Setting")
        cmdUseRatesInActivityCodes.Enabled = Session("AllowUpdate_Setting")
        cmdApplyAutoApproveTE.Enabled = Session("AllowUpdate_Setting")

        'Ticket#2016052410000113-Enhancement
        cmdApplyAutoApproveEL.Enabled = Session("AllowUpdate_Setting")
    End Sub
#End Region

#Region " GetSettingSecurity "
    ''' <summary>
    ''' Builds the read, update and delete flags for the settings module. Everything starts as
    ''' allowed and is narrowed only when security is on. UID is used only in that branch. If read
    ''' access is denied, the request ends here.
    ''' </summary>
    Private Sub fp_GetSettingSecurity(ByVal UID As String)
        'Getting Permission
        Session("AllowRead_Class") = gf_GetSingleSecuritySetting(SecurityModuleID.Classes, 0)

        Dim lnCtr As Short
        ' Five slots are indexed 0 to 4. Only slots 0, 1 and 2 (read, update, delete) are checked
        ' afterwards.
        Dim laryPermission(4) As Byte

        Dim strTemp As String
        Dim iCount As Short
        ' Every flag defaults to True, so when security is off the user gets full access to
        ' settings.
        Session("AllowRead_Setting") = True
        Session("AllowUpdate_Setting") = True
        Session("AllowDelete_Setting") = True

        For lnCtr = 0 To 4
            ' The string "1" is converted to the Byte 1, which marks each slot as allowed until
            ' the security string says otherwise.
            laryPermission(lnCtr) = "1"
        Next

        If Session.Item("gb_SecurityOn") = True Then
            strTemp = gf_GetSecuritySettings(SecurityModuleID.Settings, UID, Session("cnGlobal"), True, False)

            ' Each empty field between two pipes becomes "1", so a missing permission counts as
            ' allowed. One Replace pass skips overlapping runs: "|||" becomes "|1||" after the
            ' first pass and "|1|1|" after the second. The repeated calls handle up to three empty
            ' fields in a row.
            strTemp = strTemp.Replace("||", "|1|")
            strTemp = strTemp.Replace("||", "|1|")
            strTemp = strTemp.Replace("||", "|1|")

            ' When the string starts with a pipe, Mid drops the first and the last character. For
            ' example, "|1|1|0|" (7 characters) becomes "1|1|0".
            If Left(strTemp, 1) = "|" Then strTemp = Mid(strTemp, 2, strTemp.Length - 2)
            iCount = 0
            ' The loop steps by 2, so it reads only the characters at even positions, which are
            ' the one-character fields between pipes. For "1|1|0" it reads positions 0, 2 and 4,
            ' giving "1", "1" and "0" in slots 0, 1 and 2.
            For lnCtr = iCount To Len(Strings.Trim(strTemp)) - 1 Step 2
                Try
                    ' The slot is set back to 1 first. If the next conversion throws on a
                    ' non-digit character, the slot stays allowed. When iCount runs past 4, both
                    ' writes throw and the exceptions are swallowed.
                    laryPermission(iCount) = "1"
                Catch
                End Try
                Try
                    laryPermission(iCount) = strTemp.Substring(lnCtr, 1)
                Catch
                End Try
                iCount = iCount + 1
            Next

            ' A slot holding 0 denies the right. Any other digit leaves the default True in place.
            If laryPermission(0) = 0 Then Session("AllowRead_Setting") = False
            If Session("AllowRead_Setting") = False Then
                ' Response.Write sends the permission message as the whole response, and
                ' Response.End stops the page before any settings controls are rendered.
                Me.MaintainScrollPositionOnPostBack = False
                Response.Write(mdlGProc.gs_SecurityPermissionMessageRoot)
                Response.End()
            End If

            ' Update and delete are checked only after read passed, because a denied read has
            ' already ended the request.
            If laryPermission(1) = 0 Then Session("AllowUpdate_Setting") = False
            If laryPermission(2) = 0 Then Session("AllowDelete_Setting") = False
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Attaches browser-side handlers to the page's controls. Every handler is a script string, so
    ''' the named functions and element ids must exist in the page markup. Template browse buttons
    ''' pass the target textbox id, so the chosen file is written back into that box.
    ''' </summary>
    Private Sub fp_ControlAttributes()
        Dim lsFunctionCall As String
        ' The upload popup URL is built in pieces. The window features string must stay inside its
        ' own single quotes for the window.open call to parse.
        lsFunctionCall = "JavaScript:var Nwnd= window.open('../FileAttach/UploadFile.aspx?Source=GlobalSettings&Type=" & CStr(22) & "'"
        lsFunctionCall = lsFunctionCall & ",'FileUpload',"
        lsFunctionCall = lsFunctionCall & "'status=0,top=200,left=300,toolbar=0,scrollbars=0,resizable=0,width=465, "
        lsFunctionCall = lsFunctionCall & "Height = 225 '); Nwnd.focus();return false;"
        lnkAddInvoice.Attributes.Add("onclick", lsFunctionCall)
        cmdBrowseFixed.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtDIFixed');")
        cmdBrowseHourly.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtDIHourly');")
        cmdBrowseHnte.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtDIHnte');")
        cmdBrowseMarketing.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtDIMarketing');")
        cmdBrowseOverhead.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtDIOverhead');")
        cmdBrowsePercent.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtDIPercent');")
        cmdBrowseRecurring.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtRecurring');")
        cmdBrowseRecurrHourly.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtRecurringHourly');")
        cmdBrowseTnte.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtDITnte');")
        cmdBrowseManual.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtDIManual');")
        cmdBrowseJoint.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtDIJoin');")
        cmdBrowseCostPlus.Attributes.Add("onclick", "javascript:openInvoiceTemplate('txtCostPlus');")

        'Statement Template
        cmdBrowseSFixed.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtDSFixed&RootFolder=Reports&FileType=rpt&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        ' Statement template buttons open the folder list rooted at Reports, limited to rpt files
        ' and file selection. The txtBox value names the textbox that receives the chosen path.
        cmdBrowseSHourly.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtDSHourly&RootFolder=Reports&FileType=rpt&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseSHnte.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtDSHnte&RootFolder=Reports&FileType=rpt&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseSMarketing.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtDSMarketing&RootFolder=Reports&FileType=rpt&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseSOverhead.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtDSOverhead&RootFolder=Reports&FileType=rpt&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseSPercent.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtDSPercent&RootFolder=Reports&FileType=rpt&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseSRecurring.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtDSRecurring&RootFolder=Reports&FileType=rpt&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseSRnte.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtDSRnte&RootFolder=Reports&FileType=rpt&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseSManual.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtDSManual&RootFolder=Reports&FileType=rpt&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        cmdBrowseRetainer.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtDSRetainer&RootFolder=Reports&FileType=rpt&SelMode=File&IsAbsolutePath=False','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")
        'Tab Panel
        pnlTabTimeExp.Attributes.Add("onclick", "javascript: showPanel('pnlTE','pnlTabTimeExp');setTextValue('1');return false;")
        ' Each main tab passes its panel id, its own id, and a number from 1 to 10 to
        ' setTextValue. The number is distinct per tab, so a new tab needs a number that is not
        ' already taken.
        pnlTabActivity.Attributes.Add("onclick", "javascript: showPanel('pnlActivity','pnlTabActivity');setTextValue('2');return false;")
        pnlTabTemplate.Attributes.Add("onclick", "javascript: showPanel('pnlTemplate','pnlTabTemplate');setTextValue('3');return false;")
        pnlTabOptions.Attributes.Add("onclick", "javascript: showPanel('pnlOptions','pnlTabOptions');setTextValue('4');return false;")
        pnlTabMisc.Attributes.Add("onclick", "javascript: showPanel('pnlMisc','pnlTabMisc');setTextValue('5');return false;")
        pnlTabMore.Attributes.Add("onclick", "javascript: showPanel('pnlMore','pnlTabMore');setTextValue('6');return false;")
        pnlTabMailSettings.Attributes.Add("onclick", "javascript: showPanel('pnlMail','pnlTabMailSettings');setTextValue('7');return false;")
        pnlTabSecurity.Attributes.Add("onclick", "javascript: showPanel('pnlSecurity','pnlTabSecurity');setTextValue('8');return false;")
        pnlTabAccounting.Attributes.Add("onclick", "javascript: showPanel('pnlAccounting','pnlTabAccounting');setTextValue('9');return false;")
        pnlCalendarSettings.Attributes.Add("onclick", "javascript: showPanel('pnlCalendar','pnlCalendarSettings');setTextValue('10');return false;") 'CALENDAR Enhancements
        ' The accounting and email sub-tabs call their own panel switchers and do not call
        ' setTextValue.
        pnlTabOtherAccounts.Attributes.Add("onclick", "javascript: showPanelAccounting('pnlOtherAccounts','pnlTabOtherAccounts');return false;")
        pnlTabSystemAccounts.Attributes.Add("onclick", "javascript: showPanelAccounting('pnlSystemAccounts','pnlTabSystemAccounts');return false;")
        pnlTabTaxAccounts.Attributes.Add("onclick", "javascript: showPanelAccounting('pnlTaxAccounts','pnlTabTaxAccounts');return false;")
        pnlTabInvoices.Attributes.Add("onclick", "javascript: showPanelEmail('pnlInvoices','pnlTabInvoices');return false;")
        pnlTabStatements.Attributes.Add("onclick", "javascript: showPanelEmail('pnlStatements','pnlTabStatements');return false;")
        pnlTabReports.Attributes.Add("onclick", "javascript: showPanelEmail('pnlReports','pnlTabReports');return false;")
        pnlTabPaymentR.Attributes.Add("onclick", "javascript: showPanelEmail('pnlPaymentR','pnlTabPaymentR');return false;")

        ' These boxes are validated when focus leaves them, not on each key press.
        itxtMaxRecords.Attributes.Add("onblur", "javascript:IsValidNo(this)")
        itxtDateEntOlder.Attributes.Add("onblur", "javascript:IsNumeric2(this)")
        itxtDateEntGreater.Attributes.Add("onblur", "javascript:IsNumeric2(this)")

        lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/global_settings.htm',false)")
        ichkShowAHrs.Attributes.Add("onclick", "javascript:return chkHrs()")   'Ticket#2018121510000096-Add Option to Show or Hide A and B Hours Columns
        ichkShowBHrs.Attributes.Add("onclick", "javascript:return chkHrs()")   'Ticket#2018121510000096-Add Option to Show or Hide A and B Hours Columns
        ddVacationTime.Attributes.Add("onclick", "javascript:return VacVal()")
        ddSickTime.Attributes.Add("onclick", "javascript:return SickVal()")
        ddHolidayTime.Attributes.Add("onclick", "javascript:return HoliVal()")
        ddCompTime.Attributes.Add("onclick", "javascript:return CompVal()")

        ' The minimum time increment box filters keys while typing and applies a default value on
        ' blur.
        txtMinTIncVal.Attributes.Add("onblur", "javascript:SetDefaltValue(this.value);")
        txtMinTIncVal.Attributes.Add("onKeyPress", "javascript:return MinTimeFormat(event);")
        txtRate1.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtRate1.Attributes.Add("onblur", "javascript:RatesEdited('txtRate1');")
        txtRate2.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtRate2.Attributes.Add("onblur", "javascript:RatesEdited('txtRate2');")
        txtRate3.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtRate3.Attributes.Add("onblur", "javascript:RatesEdited('txtRate3');")
        txtEmpStndHrsWeek.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtEmpStndHrsWeek.Attributes.Add("onblur", "javascript:RatesEdited('txtEmpStndHrsWeek');")
        txtEmpStndHrsDay.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtEmpStndHrsDay.Attributes.Add("onblur", "javascript:RatesEdited('txtEmpStndHrsDay');")

        ' Some numeric boxes use NumericPhoneOnly and others NumericOnly. They are different
        ' script filters, so moving a box between them changes which keys it accepts.
        txtRetainerInvoiceNumber.Attributes.Add("onkeypress", "javascript:return NumericPhoneOnly(event)")
        txtIntrestDays.Attributes.Add("onkeypress", "javascript:return NumericPhoneOnly(event)")
        txtInterestRate.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtAgingPeriod.Attributes.Add("onkeypress", "javascript:return NumericPhoneOnly(event)")
        txtMinBillAmt.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtMainServiceTax.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtMainExpenseTax.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtMainServiceTaxCT.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtMainExpenseTaxCT.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")

        'Log folder path
        fp_GetLogLinkPath()
        ' Typing is blocked in both path boxes, so they change only through the browse popups that
        ' fp_GetLogLinkPath wires up.
        txtLogPath.Attributes.Add("onKeyDown", "javascript:return false;")
        txtLinkFilePath.Attributes.Add("onKeyDown", "javascript:return false;")
        ' The exchange-rate URL box validates on double-click and on blur, and hands key presses
        ' to OpenURL.
        txtCurrencyExRatesURL.Attributes.Add("ondblclick", "javascript:ValidateUrl(this,true)")
        txtCurrencyExRatesURL.Attributes.Add("onblur", "javascript:ValidateUrlOnly(this,true)")
        txtCurrencyExRatesURL.Attributes.Add("onkeypress", "javascript:return OpenURL(this,event)")
        txtCurrencyExRatesURL.Attributes.Add("onmouseover", "this.style.cursor='hand'")
        txtCurrencyExRatesURL.Attributes.Add("onmouseout", "this.style.cursor='default'")
        txtOutGoingEmailAdd.Attributes.Add("onblur", "javascript:validateEmail(this,true,false)")

        chkTEAuto.Attributes.Add("onclick", "javascript:return chkTEAutoConfirmation('TIME');")
        chkAppExpLog.Attributes.Add("onclick", "javascript:return chkTEAutoConfirmation('EXPENSE');")

        'TR: 15: Ticket #  20150428000110 - Added the onKeyPress with AlphaNumericOnly() function for Credit Memo textbox.
        txtRIPrefix.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")
        txtRISuffix.Attributes.Add("onkeypress", "javascript:return AlphaNumericOnly(event)")

        'TR: 17: Ticket #  20140918160047 - When we click on optimize Time Entry and expense tables, display the confirmation check message
        Dim lsConfirmMsg As String = ""
        ' The message is placed inside a single-quoted script string, so it must not contain an
        ' apostrophe.
        lsConfirmMsg = "Prior to optimizing your data, please make sure no one else is using your company file. Click OK to begin."
        LnkOptimizeOtherTables.Attributes.Add("onclick", "javascript:return confirm('" & lsConfirmMsg & "');")
        LnkOptimizeTimeEntryTable.Attributes.Add("onclick", "javascript:return confirm('" & lsConfirmMsg & "');")
        LnkOptimizeExpLogTable.Attributes.Add("onclick", "javascript:return confirm('" & lsConfirmMsg & "');")
        LnkOptimizeViews.Attributes.Add("onclick", "javascript:return confirm('" & lsConfirmMsg & "');")

        ' The accounts receivable rebuild link gets its own stronger confirmation. Cancelling the
        ' dialog returns false and stops the click.
        lsConfirmMsg = "It is highly recommended that you make a backup copy of your company file prior to running this command. Are you sure you want to rebuild Accounts Receivable data tables?"
        LnkOptimizeARViews.Attributes.Add("onclick", "javascript:return confirm('" & lsConfirmMsg & "');")

        'Ticket#20141027000103 Days Spin Button value Validation
        txtResetDays.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")

        ' The sender, CC and BCC boxes use the same email check on blur as the outgoing address
        ' box.
        txtEmlFrom.Attributes.Add("onblur", "javascript:validateEmail(this,true,false)")
        txtMailCC.Attributes.Add("onblur", "javascript:validateEmail(this,true,false)")
        txtMailBCC.Attributes.Add("onblur", "javascript:validateEmail(this,true,false)")

    End Sub

    ''' <summary>
    ''' Fills the log and attachment path boxes from the settings file. A path that is not set falls
    ''' back to the page's physical folder. Each box gets a browse link rooted at the parent folder
    ''' of its path. Any failure is logged rather than raised, so a bad path leaves the later steps
    ''' unrun.
    ''' </summary>
    Private Sub fp_GetLogLinkPath()
        Dim lsFolderPath As String
        Dim lsTempPath As String
        Dim i As Integer
        Try
            'Configure log events from UI
            txtLogPath.Text = ff_GetSettings("APPSETTINGS", "LogPath", Session("gs_SettingPath"))
            If txtLogPath.Text = "" Then
                txtLogPath.Text = Server.MapPath(".")
            Else
                txtLogPath.Text = txtLogPath.Text
            End If
            ' The stored text is converted to Boolean. If the conversion throws, it is logged
            ' and the box is left unchecked.
            Try
                ' The inner Try keeps a bad LogEvents value from skipping the attachment path
                ' setup below.
                Me.chkLogPath.Checked = ff_GetSettings("APPSETTINGS", "LogEvents", Session("gs_SettingPath"))
            Catch exLogEvents As Exception
                Me.chkLogPath.Checked = False
                gp_LogExceptionHandler(exLogEvents, False, "")
            End Try
            lsFolderPath = ""
            ' Everything up to and including the first backslash is removed, which drops a leading
            ' drive. For example, "C:\Data\Logs\app" becomes "Data\Logs\app" and then
            ' "Data/Logs/app". With no backslash, IndexOf returns -1, so the whole string is kept.
            lsTempPath = txtLogPath.Text.Substring(txtLogPath.Text.IndexOf("\") + 1)
            lsTempPath = lsTempPath.Replace("\", "/")
            ' CInt(True) is -1 in Visual Basic, so i is nonzero exactly when a slash is present.
            i = CInt(lsTempPath.Contains("/"))
            If i <> 0 Then
                ' The last segment is dropped: "Data/Logs/app" gives "Data/Logs". A path with no
                ' slash is used whole as the root folder.
                lsFolderPath = lsTempPath.Substring(0, lsTempPath.LastIndexOf("/"))
            Else
                lsFolderPath = lsTempPath
            End If
            ' The folder is escaped for the query string, and any remaining apostrophe becomes %27
            ' so it cannot end the single-quoted URL inside window.open. The popup selects folders
            ' with absolute paths.
            cmdBrowseLogPath.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtLogPath&RootFolder=" & Uri.EscapeDataString(lsFolderPath).Replace("'", "%27") & "&FileType=mdb&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")

            'Link file Path
            txtLinkFilePath.Text = ff_GetSettings("APPSETTINGS", "FileAttachmentPath", Session("gs_SettingPath"))
            If txtLinkFilePath.Text = "" Then
                txtLinkFilePath.Text = Server.MapPath(".")
            Else
                txtLinkFilePath.Text = txtLinkFilePath.Text
            End If

            '--Get the folder path of the link file
            lsTempPath = txtLinkFilePath.Text.Substring(txtLinkFilePath.Text.IndexOf("\") + 1)
            lsTempPath = lsTempPath.Replace("\", "/")
            i = CInt(lsTempPath.Contains("/"))
            If i <> 0 Then
                lsFolderPath = lsTempPath.Substring(0, lsTempPath.LastIndexOf("/"))
            Else
                lsFolderPath = lsTempPath
            End If

            ' Ticket-2020111310000164-Open UI of Network Folder Selection with the folderlist.aspx wherein "*.*" FileType replaced with "txt"
            cmdBrowseLinkFilePath.Attributes.Add("onClick", "javascript:var Nwnd= window.open('../folderlist.aspx?frm=GlobalSettings&txtBox=txtLinkFilePath&RootFolder=" & Uri.EscapeDataString(lsFolderPath).Replace("'", "%27") & "&FileType=txt&SelMode=Folder&IsAbsolutePath=True','List_Form','status=0,top=20,left=70,toolbar=0,width=580,height=600,scrollbars=1,resizable=1');Nwnd.focus();")

        Catch ex As Exception
            ' Passing False to the handler logs the error here without raising it to the caller.
            gp_LogExceptionHandler(ex, False, "")
        Finally
        End Try
    End Sub

#Region " Save Settings "
    ''' <summary>
    ''' Refuses the save when update permission is not set, and shows an alert instead of raising an
    ''' error. Otherwise it saves the settings, rebuilds the views, and then rebinds the controls,
    ''' each step running only after the one before it returns.
    ''' </summary>
    Protected Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        ' Permission is checked again on the server because the disabled button is only a
        ' client-side state. A missing session value compares equal to False, so it also blocks
        ' the save.
        If Session("AllowUpdate_Setting") = False Then
            Alert.Show("You do not have permission to use it.", "alert", False, "MID", "Security Alert")
            Exit Sub
        End If
        fp_SaveSettings()
        gp_RebuildEPDViews(Nothing)
        fp_BindControlsToPage()
    End Sub
#End Region

End Class
#End Region
