Imports System.Configuration
Imports System.Net.Configuration
Imports System.Net.Mail
Imports System.Web

Namespace MinoLix.Framework.Diagnostics

    ''' <summary>Diagnostics of the current request: its trace, and the mail sent when it fails.</summary>
    Public Class CurrentContext

        Public Shared Property PageName() As String
            Get
                Return CStr(HttpContext.Current.Items("PageName"))
            End Get
            Set(ByVal value As String)
                HttpContext.Current.Items("PageName") = value
            End Set
        End Property

        Public Shared Sub AddTraceInfo(ByVal category As String, ByVal method As String, ByVal info As String)
            HttpContext.Current.Trace.Write(category, method & " " & info)
        End Sub

        ''' <summary>Mails the error to the appSetting ErrorEmailTo, through system.net/mailSettings.</summary>
        Public Shared Sub SendErrorEmail(ByVal ex As Exception)
            ' Mono's SmtpClient reads no delivery method or pickup folder from the settings, so they are applied here.
            Dim smtp As SmtpSection = CType(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
            Using client As New SmtpClient(), message As New MailMessage()
                client.DeliveryMethod = smtp.DeliveryMethod
                client.PickupDirectoryLocation = smtp.SpecifiedPickupDirectory.PickupDirectoryLocation
                message.To.Add(ConfigurationManager.AppSettings("ErrorEmailTo"))
                message.Subject = "Error on " & PageName
                message.Body = PageName & Environment.NewLine & ex.ToString()
                client.Send(message)
            End Using
        End Sub

    End Class

End Namespace
