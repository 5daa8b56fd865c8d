Imports System.Data.OleDb

Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports System.IO

Imports System.Web
Imports System.Web.UI
Imports System.IO.Compression


Imports CrystalDecisions.ReportSource

Imports System.Data

Partial Public Module mdlReports

  Function gf_BuildAttachments_SWP(ByVal pInvoiceNumber As String) As ArrayList

    Dim mySelect As String = ""
    Dim rdoReportData As IDataReader = Nothing
    Dim Attachments As ArrayList = Nothing
    Dim lngRecordID As Long
    Dim blnValidID As Boolean = Long.TryParse(pInvoiceNumber, lngRecordID)

    ' Only the parsed Long goes into the SQL, never the raw invoice text.
    mySelect = "SELECT FileUrl FROM LinkedFiles WHERE LinkedRecordID=" & lngRecordID & ";"

    ' The link text is cleared before the ID check, so links from an earlier invoice never carry
    ' over, even when this call returns early.
    HttpContext.Current.Session("UrlEmail_SWP") = ""

    ' Returns Nothing, not an empty list. The same holds when there are no rows or every row is a
    ' web link, so callers must test for Nothing.
    If Not blnValidID Then Return Attachments

    Try

      rdoReportData = gf_ExecuteReader(mySelect, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

      ' This first Read consumes a row, so the reader is reopened to let the loop see every row
      ' again.
      If rdoReportData.Read Then
        'Close The ExecuteReader
        gp_CloseReader(rdoReportData)
        rdoReportData = gf_ExecuteReader(mySelect, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

        'read all attachments and push those that are web links to the message body, others are added to the attachments array
        While rdoReportData.Read()

          'check we have a filename to add as an attachment
          If rdoReportData.Item("FileUrl") IsNot DBNull.Value Then

            Dim myName As String = CStr(rdoReportData.Item("FileUrl"))

            'check if it's a weblink or physical file
            If gf_IsWebLink(myName) Then
              HttpContext.Current.Session("UrlEmail_SWP") += vbNewLine & vbNewLine & "Attached URL:" & vbNewLine & myName

            Else
              'make sure we're initailized and add to the attachments
              If Attachments Is Nothing Then Attachments = New ArrayList
              Attachments.Add(myName)
            End If

          End If

        End While

        'Close The ExecuteReader
        gp_CloseReader(rdoReportData)

      End If

    Catch ex As Exception

      ' After a failure, any attachments gathered so far are still returned.
      gp_LogExceptionHandler(ex, False)

    Finally

      gp_CloseReader(rdoReportData)

    End Try

    Return Attachments
  End Function

  ''' <summary>
  ''' pMailArray needs at least four entries: To, CC, Subject and an RTF message body.
  ''' </summary>
  Function gf_SendReportMail_NO_UI(pRpt As ArrayList, pFormat As String, pMailArray() As String, Optional ByRef pUserAttachment As ArrayList = Nothing, Optional ByRef pAttachmentName As String = "", Optional pInvNum As String = "") As Boolean
    Dim MailOptions As MicrosoftMailDestinationOptions
    Dim strUseSMTP As String
    Dim strAuthenticate As String
    Dim mailSent As Boolean
    Dim rpt As ReportDocument

    Try

      MailOptions = New MicrosoftMailDestinationOptions
      MailOptions.MailToList = pMailArray(0)
      MailOptions.MailCCList = pMailArray(1)
      MailOptions.MailSubject = pMailArray(2)
      MailOptions.MailMessage = CRTF2Text(pMailArray(3))

      strUseSMTP = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "SMTPOUTGOINGMAILSERVER", "", False, "", False)

      ' If the configured SMTP send fails, execution falls through to the SMTPAUTHTYPE path
      ' instead of returning.
      If strUseSMTP <> "" Then
        'SMTP HARDCODED SERVER BUT STILL AUTHENTICATING
        mailSent = fp_SendSMTPMail(pRpt, pFormat, pMailArray, pUserAttachment, True, pAttachmentName, pInvNum)
        If mailSent = True Then
          gf_SendReportMail_NO_UI = True
          Exit Function
        End If
      End If

      '*************************************************************************************
      'GET 'SMTPAUTHTYPE from Setup
      '      1: indicates SMTP SERVER AUTHENTICATES
      '      0: indicates SMTP SERVER DOES NOT AUTHENTIC
      '      nothing: GET THE SMTP SERVER FROM THE NETWORK
      strAuthenticate = gf_GetSettings(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), "SMTPAUTHTYPE", "", False, "", False)

      If strAuthenticate <> Nothing Then
        ' The string converts implicitly to Boolean, so "0" is False and "1" is True. Other text
        ' throws and ends in the Catch, which returns False.
        If strAuthenticate Then
          'SMTP AUTHENTIFICATION USING A SPECIFIC SERVER WITH ACCOUNT AND PASSWORD
          '   PROVIDED BY THE COMPANY
          gf_SendReportMail_NO_UI = fp_SendSMTPMail(pRpt, pFormat, pMailArray, pUserAttachment, False, pAttachmentName, "")
          '*************************************************************************************

          Exit Function
        End If
      End If

      'TRY TO BUILD THE ARRAY TO SEND ATTACHMENTS BUT YOU ARE EXPECTING JUST 1
      For Each rpt In pRpt

        ' An unknown format exports nothing and leaves the result False, but still disposes the
        ' report.
        Select Case pFormat
          Case "PDF"
            rpt.ExportOptions.DestinationOptions = MailOptions
            rpt.ExportOptions.ExportFormatType = ExportFormatType.PortableDocFormat
            rpt.ExportOptions.ExportDestinationType = ExportDestinationType.MicrosoftMail
            rpt.Export()
            gf_SendReportMail_NO_UI = True
            Alert.Show("Mail Sent Successfully.", "alert", False, "MID", "Alert Panel")
          Case "EXCEL"
            rpt.ExportOptions.DestinationOptions = MailOptions
            rpt.ExportOptions.ExportFormatType = ExportFormatType.Excel
            rpt.ExportOptions.ExportDestinationType = ExportDestinationType.MicrosoftMail
            rpt.Export()
            gf_SendReportMail_NO_UI = True
            Alert.Show("Mail Sent Successfully.", "alert", False, "MID", "Alert Panel")
          Case "WORD"
            rpt.ExportOptions.DestinationOptions = MailOptions
            rpt.ExportOptions.ExportFormatType = ExportFormatType.WordForWindows
            rpt.ExportOptions.ExportDestinationType = ExportDestinationType.MicrosoftMail
            rpt.Export()
            gf_SendReportMail_NO_UI = True
            Alert.Show("Mail Sent Successfully.", "alert", False, "MID", "Alert Panel")
        End Select

        rpt.Close()
        rpt.Dispose()

      Next

    Catch ex As Exception
      Alert.Show(ex.Message, "alert", False, "MID", "Alert Panel")
      gf_SendReportMail_NO_UI = False
    End Try
  End Function

  Function IsFileLocked(ByVal filename As String) As Boolean

    IsFileLocked = False

    Try
      'Open the file with FileShare.None to get exclusive access
      Dim FS As FileStream = File.Open(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)

      'Close the file still active with the following command
      FS.Close()

    Catch ex As FileNotFoundException
      ' A file that does not exist is not locked.
      IsFileLocked = False

    Catch ex As IOException
      ' Only IOException counts as locked. Other errors, such as denied access, reach the caller.
      IsFileLocked = True
    End Try

  End Function

  Function gf_PrepareArchive(ByVal zipPath As String) As ZipArchive
    Dim archive As ZipArchive = Nothing

    Try

      ' ZipArchiveMode.Create fails on an existing file, so any old archive is removed first.
      If System.IO.File.Exists(zipPath) Then
        System.IO.File.Delete(zipPath)
      End If

      archive = ZipFile.Open(zipPath, ZipArchiveMode.Create)

    Catch ex As Exception
      gp_LogExceptionHandler(ex, False)
    End Try

    ' Nothing on failure. The caller must dispose the archive to finish writing it.
    Return archive

  End Function

End Module
