' Loads the service's shared configuration and offers logging and mail sending built on it. The
' constructor first decrypts the connection string from the first line of bms_conn.cfg, then
' LoadSettings reads intervals, log target, mail and notification limits from bms_settings.xml;
' both files are looked up in the application base directory, and any failure propagates out of
' New. The Log overloads funnel into the four-argument version, which writes either to a Windows
' event log or through the CreateEventLogEntry stored procedure. SendMail passes a message plus
' the loaded mail settings to the SendMailMessage stored procedure, and read-only properties
' expose the settings.
Imports ZpCryptography
Imports System.Data.SqlClient
Imports System.Xml

Public Class Common
    ' Deklarationsteil

    ' Konstanter
    Public Const SERVICE_DISPLAY_NAME As String = "EDKB10"
    Public Const DLL_DISPLAY_NAME As String = "EDKB10 Library"
    ''' <summary>
    ''' Key used to decrypt the connection string line from bms_conn.cfg.
    ''' </summary>
    Private Const DSN_DECRYPT_PASSWORD As String = "DSN_DECRYPT_PASSWORD_PLACEHOLDER"

    ' Modul- und Klassenvariable

    ' Allgemeine Einstellungen
    '   DSN
    Private m_DSN As String

    '   Das Intervall in dem der Starter loslegt (in Millisekunden)
    Private m_StartJobInterval As Integer

    '   Das Intervall in dem der WatchJob loslegt (in Millisekunden)
    Private m_WatchJobInterval As Integer

    '   Die Zeit in Minuten nach der, bei überfälligem Jobplan, StartJob
    '   annimmt, dass etwas schiefgelaufen ist.
    Private m_MaximalStartDuration As Integer

    '   Name der Log Datei
    Private m_EventLogName As String

    '   Gibt an, ob beim Log in die Datenbank oder in das Windows EventLog
    '   geloggt werden soll.
    Private m_LogTarget As LogTarget

    ' Mail Einstellungen
    '   Namen des SMTP Servers
    Private m_MailServer As String

    '   Senderadresse
    Private m_MailFrom As String

    '   Das Authentifizierungsverfahren, dass zwischen Service und
    '   Mailserver benutzt werden soll
    Private m_MailServerAuthMethod As MailServerAuthMethod

    '   Username bei Basic Authentication
    Private m_MailServerAuthUser As String

    '   Passwort bei Basic Authentication
    Private m_MailServerAuthPassword As String

    ' Benachrichtigungseinstellungen
    '   Anzahl Notifications, die maximal in 24 Stunden versendet werden,
    '   Notifications über wiederholte Starts 
    Private m_MaxStarterNotifications As Integer

    '   Anzahl Notifications, die maximal in 24 Stunden versendet werden, 
    '   Notifications StartJob/WatchJob 
    Private m_MaxWatcherNotifications As Integer

    '   Log Einstellungen
    '   Klasseninterne Referenz auf das System Event Log
    Private m_EventLog As EventLog

    ''' <summary>
    ''' The numeric values match the 1 or 2 stored in the LogTarget node of bms_settings.xml, which
    ''' is converted straight to this enum.
    ''' </summary>
    Public Enum LogTarget
        SystemEventLog = 1
        Database = 2
    End Enum

    Public Enum LastRun
        Start = 1
        [End] = 2
    End Enum

#Region "Enumerations"

    Public Enum JobType
        WatchJob = 1
        StartJob = 2
    End Enum

    Public Enum JournalEntryType
        Information = 1
        Warning = 2
        [Error] = 3
    End Enum

    Public Enum JobStartType
        Executable = 1
        WindowsService = 2
        SqlQuery = 3
    End Enum

    Public Enum MailServerAuthMethod
        ''' <summary>
        ''' No explicit values, so cdoAnonymous is 0 and cdoBasic is 1; the MailServerAuth/Method
        ''' node must hold one of these numbers, while SendMail passes the name text to the
        ''' database.
        ''' </summary>
        cdoAnonymous
        cdoBasic
    End Enum

    Public Enum NotificationType
        Mail = 1
        File = 2
    End Enum

    Public Enum StartParameterType
        Username = 1
        Password = 2
        ServerName = 3
        FilePath = 4
        ServiceName = 5
        ConnectionString = 6
        SQLQuery = 7
    End Enum
#End Region

    ''' <summary>
    ''' Order matters: m_DSN must be set before any database log or mail call, and LoadSettings must
    ''' run before Log because it sets m_EventLogName and m_EventLog.
    ''' </summary>
    Public Sub New()
        Try
            ' Decrypt encrypted DSN from bms_conn.cfg
            Dim reader As IO.StreamReader
            ' Only the first line of the file is read; anything after it is ignored.
            reader = IO.File.OpenText(AppDomain.CurrentDomain.BaseDirectory + "bms_conn.cfg")
            Dim strDSN As String = reader.ReadLine
            reader.Close()
            ' The decrypted result is the connection string used by every SqlConnection in this
            ' class.
            m_DSN = ZpCryptography.DsnCrypto.Decrypt(strDSN, Common.DSN_DECRYPT_PASSWORD)

            LoadSettings()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Each value is read by absolute XPath; a missing node makes SelectSingleNode return Nothing
    ''' so InnerText throws, and text that cannot convert to a numeric field throws on assignment,
    ''' either way failing construction.
    ''' </summary>
    Private Sub LoadSettings()
        Try

            Dim xml_doc As New XmlDocument()
            xml_doc.Load(AppDomain.CurrentDomain.BaseDirectory + "bms_settings.xml")


            ' Die Einstellung von XML auslesen (in Minuten)
            m_MaximalStartDuration = xml_doc.SelectSingleNode("/root/config/MaximumStartDuration").InnerText

            ' Die Einstellung von XML auslesen und in Millisekunden umrechnen
            m_StartJobInterval = xml_doc.SelectSingleNode("/root/config/StartJobInterval").InnerText * 1000 * 60

            ' Die Einstellung von XML auslesen und in Millisekunden umrechnen
            m_WatchJobInterval = xml_doc.SelectSingleNode("/root/config/WatchJobInterval").InnerText * 1000 * 60

            ' Der Name des Windows EventLog
            m_EventLogName = xml_doc.SelectSingleNode("/root/config/EventLogName").InnerText
            ' Bestimmen ob in die Datenbank oder das Windows EventLog gelogt werden soll
            ' (1 = EventLog, 2 = Datenbank)
            m_LogTarget = xml_doc.SelectSingleNode("/root/config/LogTarget").InnerText

            ' Mail Einstellungen
            m_MailServer = xml_doc.SelectSingleNode("/root/config/MailServer").InnerText
            m_MailFrom = xml_doc.SelectSingleNode("/root/config/MailFrom").InnerText
            ' The node text is converted to the enum's number, so "1" selects cdoBasic.
            m_MailServerAuthMethod = xml_doc.SelectSingleNode("/root/config/MailServerAuth/Method").InnerText
            m_MailServerAuthUser = xml_doc.SelectSingleNode("/root/config/MailServerAuth/UserName").InnerText
            m_MailServerAuthPassword = xml_doc.SelectSingleNode("/root/config/MailServerAuth/Password").InnerText

            ' Benachrichtigungseinstellungen
            ' Anzahl Notifications, die maximal in 24 Stunden versendet werden,
            ' Notifications über wiederholte Starts
            m_MaxStarterNotifications = _
                xml_doc.SelectSingleNode("/root/config/MaxStarterNotifications").InnerText
            ' Anzahl Notifications, die maximal in 24 Stunden versendet werden,
            ' Notifications StartJob/WatchJob
            m_MaxWatcherNotifications = _
                xml_doc.SelectSingleNode("/root/config/MaxWatcherNotifications").InnerText

            ' Setzen des EventLogs
            m_EventLog = New EventLog(m_EventLogName)
            ' This instance is the last-resort writer used when the four-argument Log fails; its
            ' entries go to the configured log under the source "Service".
            m_EventLog.Source = "Service"
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Logs as Information to whatever target LoadSettings configured.
    ''' </summary>
    Public Sub Log(ByVal source As String, ByVal message As String)
        Try
            Me.Log(source, message, System.Diagnostics.EventLogEntryType.Information)
        Catch ex As Exception
            ' Runs only if the inner call throws; it retries on the Windows event log with the
            ' exception details, and is itself unguarded, so a second failure reaches the caller.
            Me.Log(Common.SERVICE_DISPLAY_NAME, _
                "Catastrophical error while writing to EventLog " + _
                Me.m_LogTarget.ToString() + System.Environment.NewLine + _
                ex.Message + System.Environment.NewLine + _
                ex.StackTrace, EventLogEntryType.Error, LogTarget.SystemEventLog)
        End Try
    End Sub

    ''' <summary>
    ''' Records only the exception's Source and Message as an Error entry; the stack trace is not
    ''' logged.
    ''' </summary>
    Public Sub Log(ByVal ex As Exception)
        Try
            Me.Log(ex.Source, _
                ex.Message, _
                EventLogEntryType.Error)
        Catch exInLog As Exception
            Me.Log(Common.SERVICE_DISPLAY_NAME, _
                "Catastrophical error while writing to EventLog " + _
                Me.m_LogTarget.ToString() + System.Environment.NewLine + _
                exInLog.Message + System.Environment.NewLine + _
                exInLog.StackTrace, EventLogEntryType.Error, LogTarget.SystemEventLog)
        End Try
    End Sub

    Public Sub Log(ByVal source As String, _
                   ByVal message As String, _
                   ByVal eventLogType As EventLogEntryType)
        Try
            Me.Log(source, message, eventLogType, Me.m_LogTarget)
        Catch ex As Exception
            Me.Log(Common.SERVICE_DISPLAY_NAME, _
                "Catastrophical error while writing to EventLog " + _
                Me.m_LogTarget.ToString() + System.Environment.NewLine + _
                ex.Message + System.Environment.NewLine + _
                ex.StackTrace, EventLogEntryType.Error, LogTarget.SystemEventLog)
        End Try
    End Sub

    ''' <summary>
    ''' Catches every exception itself and writes it to m_EventLog, so the catch blocks of the other
    ''' overloads run only when that fallback write throws. A logTarget other than 1 or 2 matches no
    ''' Case and nothing is written.
    ''' </summary>
    Public Sub Log(ByVal source As String, _
            ByVal message As String, _
            ByVal eventLogType As EventLogEntryType, _
            ByVal logTarget As LogTarget)
        Try
            Select Case logTarget
                Case Common.LogTarget.SystemEventLog
                    ' The event source is registered under the log's own name; the source
                    ' parameter is not used in this branch, so entries carry m_EventLogName as
                    ' their source.
                    If Not EventLog.SourceExists(m_EventLogName) Then
                        EventLog.CreateEventSource(m_EventLogName, m_EventLogName)
                    End If
                    EventLog.WriteEntry(m_EventLogName, message, eventLogType)

                Case Common.LogTarget.Database
                    Using localConn As New SqlConnection(m_DSN)
                        Dim localCommand As New SqlCommand

                        localConn.Open()
                        localCommand.CommandType = CommandType.StoredProcedure
                        localCommand.Connection = localConn
                        localCommand.CommandText = "CreateEventLogEntry"
                        ' CInt yields the EventLogEntryType number (Error 1, Warning 2,
                        ' Information 4), so Log(ex) stores TypeId 1 and Log(source, message)
                        ' stores 4.
                        localCommand.Parameters.Add(New SqlParameter("@TypeId", CInt(eventLogType)))
                        localCommand.Parameters.Add(New SqlParameter("@Source", source))
                        localCommand.Parameters.Add(New SqlParameter("@Computer", Environment.MachineName))
                        localCommand.Parameters.Add(New SqlParameter("@EventDesc", message))
                        localCommand.ExecuteNonQuery()
                        localConn.Close()
                    End Using
            End Select
        Catch ex As Exception
            ' Only the exception text is recorded here; the original message that failed to log is
            ' lost.
            m_EventLog.WriteEntry("EXCEPTION ON Common.Log: " + ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sends through the database rather than SMTP directly; the stored procedure receives the
    ''' server, sender and credentials loaded from bms_settings.xml alongside receiver, subject and
    ''' body.
    ''' </summary>
    Public Sub SendMail(ByVal receiver As String, ByVal subject As String, ByVal message As String)
        ' Tatsaechliches Versenden einer Nachricht per Mail
        Dim localConn As New SqlConnection(m_DSN)
        Try
            Dim localCommand As New SqlCommand
            Dim localDA As New SqlDataAdapter
            Dim localDS As New DataSet

            localConn.Open()

            localCommand.CommandType = CommandType.StoredProcedure
            localCommand.Connection = localConn
            localCommand.CommandText = "SendMailMessage"


            localCommand.Parameters.Add(New SqlParameter("@MailServer", m_MailServer))
            localCommand.Parameters.Add(New SqlParameter("@From", Me.m_MailFrom))
            ' ToString sends the enum name, for example "cdoBasic", not its number.
            localCommand.Parameters.Add(New SqlParameter("@AuthMethod", m_MailServerAuthMethod.ToString))
            localCommand.Parameters.Add(New SqlParameter("@Username", m_MailServerAuthUser))
            localCommand.Parameters.Add(New SqlParameter("@Password", m_MailServerAuthPassword))
            localCommand.Parameters.Add(New SqlParameter("@To", receiver))
            localCommand.Parameters.Add(New SqlParameter("@Subject", subject))
            localCommand.Parameters.Add(New SqlParameter("@Body", message))

            localDA.SelectCommand = localCommand
            ' Fill rather than ExecuteNonQuery so a result set returned by the procedure can be
            ' inspected below.
            localDA.Fill(localDS)
            localConn.Close()

            ' Any row in the first result table counts as failure: its first three columns are
            ' joined with spaces into the exception message; no table or no rows means the mail
            ' was accepted.
            If (Not localDS.Tables Is Nothing) AndAlso (localDS.Tables.Count > 0) Then
                If localDS.Tables(0).Rows.Count > 0 Then
                    Throw New Exception("Mail konnte nicht versendet werden. " + localDS.Tables(0).Rows(0).Item(0).ToString() + " " + localDS.Tables(0).Rows(0).Item(1).ToString() + " " + localDS.Tables(0).Rows(0).Item(2).ToString())
                End If
            End If

        Catch ex As Exception
            ' Aufraeumen
            If localConn.State = ConnectionState.Open Then
                ' The success path already closed the connection, so the state check covers
                ' failures thrown before that Close.
                localConn.Close()
            End If
            ' Rethrown so callers see that sending failed.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' In milliseconds: a StartJobInterval of 5 in the XML gives 5 * 1000 * 60 = 300000.
    ''' </summary>
    Public ReadOnly Property StartJobInterval() As Integer
        Get
            Return m_StartJobInterval
        End Get
    End Property

    Public ReadOnly Property WatchJobInterval() As Integer
        Get
            Return m_WatchJobInterval
        End Get
    End Property

    ''' <summary>
    ''' Stays in minutes; unlike the two intervals it is not converted.
    ''' </summary>
    Public ReadOnly Property MaximalStartDuration() As Integer
        Get
            Return m_MaximalStartDuration
        End Get
    End Property

    ''' <summary>
    ''' The decrypted, plain connection string.
    ''' </summary>
    Public ReadOnly Property DSN() As String
        Get
            Return m_DSN
        End Get
    End Property

    Public ReadOnly Property EventLogName() As String
        Get
            Return m_EventLogName
        End Get
    End Property

    Public ReadOnly Property MailServer() As String
        Get
            Return m_MailServer
        End Get
    End Property

    Public ReadOnly Property MailFrom() As String
        Get
            Return m_MailFrom
        End Get
    End Property

    ''' <summary>
    ''' The integer limit read from MaxStarterNotifications, returned as text.
    ''' </summary>
    Public ReadOnly Property MaxStarterNotifications() As String
        Get
            Return CStr(m_MaxStarterNotifications)
        End Get
    End Property

    Public ReadOnly Property MaxWatcherNotifications() As String
        Get
            Return CStr(m_MaxWatcherNotifications)
        End Get
    End Property
End Class
