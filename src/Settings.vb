Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml

''' <summary>
''' Works on settings.xml, a different file from the bms_settings.xml read by Common.
''' </summary>
Public Class Settings
    ' Deklarationsteil

    ' Konstanten
    Private Const DSN_DECRYPT_PASSWORD As String = "DSN_DECRYPT_PASSWORD_PLACEHOLDER"

    ' Die Einstellungen als privater Modulvariable
    Private _settings As XmlDocument


    Public Sub New()
        ' Konstruktor
        ' Die Einstellungen einlesen
        Try
            ' Einstellungen einlesen
            _settings = New XmlDocument()
            _settings.Load(AppDomain.CurrentDomain.BaseDirectory + "settings.xml")
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The xpath must match a node, or an exception is thrown before saving. Each call rewrites the
    ''' whole file.
    ''' </summary>
    Public Sub SetSettingsValue(ByVal xpath As String, ByVal value As String)
        ' Überschreibt die Einstellungsdatei mit neuen Einstellungen
        Try
            ' Den angegebenen Node überschreiben
            _settings.SelectSingleNode(xpath).InnerText = value
            ' Und speichern
            _settings.Save(AppDomain.CurrentDomain.BaseDirectory + "settings.xml")

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Matches by element name anywhere in the document and takes the first match. A missing
    ''' setting returns "", the same as an empty one.
    ''' </summary>
    Public Function GetSettingValue(ByVal propertyName As String) As String
        ' Einstellung auslesen
        ' Ueberpruefen ob die Einstellung gelesen werden konnte
        ' Wenn ja, zurückliefern
        ' Wenn nein, leeren String zurückliefern
        Try
            Dim elements As XmlNodeList = _settings.GetElementsByTagName(propertyName)
            If elements.Count > 0 Then
                Return elements(0).InnerText
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Reads the same file with the same key as the Common constructor, anew on every call.
    ''' </summary>
    Public Function GetDecryptedDSN() As String
        ' Decrypt encrypted DSN from bms_conn.cfg
        Try
            Dim reader As StreamReader
            reader = File.OpenText(AppDomain.CurrentDomain.BaseDirectory + "bms_conn.cfg")
            Dim strDSN As String = reader.ReadLine
            reader.Close()
            Return ZpCryptography.DsnCrypto.Decrypt(strDSN, DSN_DECRYPT_PASSWORD)
        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
