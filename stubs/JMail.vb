' Stand-in for the JMail.Message mail component (COM, not on Mono): composes and sends through System.Net.Mail; web.config's mailSettings choose the delivery (a folder here).
Imports System.IO
Imports System.Net
Imports System.Net.Configuration
Imports System.Net.Mail
Imports System.Runtime.InteropServices

Namespace JMail

    <ProgId("JMail.Message")>
    Public Class Message
        Public silent As Boolean
        Public Logging As Boolean
        Public Charset As String = "utf-8"
        Public Encoding As String
        Public ContentTransferEncoding As String
        Public FromName As String
        Public From As String
        Public Subject As String
        Public Body As String
        Public MailServerUserName As String
        Public MailServerPassword As String
        Public Log As String = ""
        Public ReadOnly About As String = "JMail.Message stand-in, sending through System.Net.Mail"
        Private ReadOnly m_to As New List(Of String)

        Public Sub AddRecipient(ByVal address As String)
            m_to.Add(address)
        End Sub

        ''' <summary>Sends to the server named ("host" or "host:port"), unless the site's mail settings deliver into a folder; silent gives False on a failure.</summary>
        Public Function Send(ByVal server As String) As Boolean
            Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(Charset)
            Dim m As New MailMessage With {.From = New MailAddress(From, FromName, enc), .Subject = Subject, .Body = Body,
                .SubjectEncoding = enc, .BodyEncoding = enc}
            For Each a As String In m_to
                m.To.Add(a)
            Next
            Dim hp() As String = server.Split(":"c)
            Dim c As New SmtpClient(hp(0))
            ' Mono's SmtpClient leaves out the delivery method and folder of the mail settings: set them here.
            Dim cfg As SmtpSection = CType(Web.Configuration.WebConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
            c.DeliveryMethod = cfg.DeliveryMethod
            c.PickupDirectoryLocation = cfg.SpecifiedPickupDirectory.PickupDirectoryLocation
            If hp.Length > 1 Then c.Port = CInt(hp(1))
            If c.DeliveryMethod = SmtpDeliveryMethod.Network Then
                c.Credentials = New NetworkCredential(MailServerUserName, MailServerPassword)
            Else
                Directory.CreateDirectory(c.PickupDirectoryLocation)
            End If
            Try
                c.Send(m)
            Catch ex As Exception When silent
                Log &= ex.Message & vbCrLf
                Return False
            End Try
            If Logging Then Log &= "mail to " & String.Join(",", m_to) & " sent by " & c.DeliveryMethod.ToString() & vbCrLf
            Return True
        End Function
    End Class

End Namespace
