Imports System.Configuration

Namespace My
    ''' <summary>
    ''' The service's settings (My.MySettings.Default), read from appSettings of the site's web.config.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Public Shared ReadOnly Property [Default] As New MySettings

        ''' <summary>URL of the hosting sign-in and accounts service that the BQOHostWebServices proxy calls.</summary>
        Public ReadOnly Property BQOHostWebServices As String = ConfigurationManager.AppSettings("BQOHostWebServices")
        ''' <summary>Template database and views script that a new company database is filled from.</summary>
        Public ReadOnly Property TemplateDB As String = ConfigurationManager.AppSettings("TemplateDB")
        Public ReadOnly Property BQViews As String = ConfigurationManager.AppSettings("BQViews")
        ''' <summary>Folder of uploaded attachments when the request names no base URL.</summary>
        Public ReadOnly Property UploadPath As String = ConfigurationManager.AppSettings("UploadPath")
        ''' <summary>Most rows a list call returns.</summary>
        Public ReadOnly Property NumberOfRecords As Integer = CInt(ConfigurationManager.AppSettings("NumberOfRecords"))
    End Class
End Namespace
