Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' The settings the classes share, read from the program's config file (appSettings, one key each),
''' and the small helpers they call.
''' </summary>
Module sqlservermodul
    ''' <summary>
    ''' These stay empty until ayarlarioku runs, and the classes read them, so it must be called
    ''' before anything connects.
    ''' </summary>
    Public Sqlserver As String = ""
    Public SqlKullanıcı As String = ""
    Public SqlSifre As String = ""
    Public RSqldatabase As String = ""
    Public firmadatabase As String = ""
    Public sorgufirmalı As String = ""
    Public sorgufirmalıdonemlı As String = ""
    Public sorgufirmalıdonemlıwiev As String = ""
    Public paramcariozkod As String = ""
    Public paramcariozkodno As String = ""
    Public Rstfirma As String = ""
    Public firmasec As String = ""
    Public doviztablosecimi As String = ""
    Public ServisPort As Integer = 0
    ' Connection strings made from the settings: ERP database, store database, server alone.
    Public Lfiscon As String = ""
    Public rcon As String = ""
    Public maincon As String = ""
    Public rstyazmavarmi As Integer = 0

    ''' <summary>
    ''' It reads the config file beside the running assembly. A missing key gives Nothing from the
    ''' collection, .Value then throws, and nothing here catches it.
    ''' </summary>
    Sub ayarlarioku()
        Dim ayarlar = ConfigurationManager.OpenExeConfiguration(Reflection.Assembly.GetExecutingAssembly().Location).AppSettings.Settings
        Sqlserver = ayarlar("Sqlserver").Value
        SqlKullanıcı = ayarlar("SqlKullanıcı").Value
        SqlSifre = ayarlar("SqlSifre").Value
        RSqldatabase = ayarlar("RSqldatabase").Value
        firmadatabase = ayarlar("firmadatabase").Value
        sorgufirmalı = ayarlar("sorgufirmalı").Value
        sorgufirmalıdonemlı = ayarlar("sorgufirmalıdonemlı").Value
        sorgufirmalıdonemlıwiev = ayarlar("sorgufirmalıdonemlıwiev").Value
        paramcariozkod = ayarlar("paramcariozkod").Value
        paramcariozkodno = ayarlar("paramcariozkodno").Value
        Rstfirma = ayarlar("Rstfirma").Value
        firmasec = ayarlar("firmasec").Value
        doviztablosecimi = ayarlar("doviztablosecimi").Value
        ' The text value is converted to Integer on assignment, so a port that is not a number
        ' throws InvalidCastException.
        ServisPort = ayarlar("ServisPort").Value
        ' With no Database part in maincon, the login's default database is used.
        maincon = "Server=" & Sqlserver & ";User ID=" & SqlKullanıcı & ";Password=" & SqlSifre
        Lfiscon = maincon & ";Database=" & firmadatabase
        rcon = maincon & ";Database=" & RSqldatabase
    End Sub

    Function ApplicationPath() As String
        Return IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    ''' <summary>
    ''' Appends one line per call and creates the ServisLog folder when it is missing. Any failure
    ''' while logging is swallowed, so callers can log from their own Catch blocks without raising a
    ''' new exception.
    ''' </summary>
    Sub hatayaz(hatatex As String)
        Try
            If IO.Directory.Exists(ApplicationPath() + "\ServisLog") = False Then
                IO.Directory.CreateDirectory(ApplicationPath() + "\ServisLog")
            End If
            IO.File.AppendAllText(ApplicationPath() + "\ServisLog\HataLog.txt", Now + ":|  " + hatatex + vbNewLine)
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Opens and at once disposes a store connection just to test it, and the error text goes to
    ''' the log.
    ''' </summary>
    Function sqlbaglantikontrol() As Boolean
        Try
            Using baglanti As New SqlConnection(rcon)
                baglanti.Open()
            End Using
            Return True
        Catch
            hatayaz("Sql Bağlantısı Kurulamadı. " + Err.Description)
            Return False
        End Try
    End Function

    ''' <summary>Doubles single quotes, so the text can stand inside a SQL string literal.</summary>
    Function sqltirnak(metin As String) As String
        ' For example, O'Neil becomes O''Neil. It is meant only for values inside quotes, not for
        ' names.
        Return Replace(metin, "'", "''")
    End Function

    ''' <summary>A number as SQL reads it: decimal comma to point, empty to 0.</summary>
    Function rakamvn(rakam As String) As String
        ' In VB a Nothing string equals "", so Nothing also gives "0"; "12,5" becomes "12.5".
        If rakam = "" Then Return "0"
        Return Replace(rakam, ",", ".")
    End Function
End Module
