Imports System.Data.SqlClient
Imports SuperWebSocket

''' <summary>
''' The program's start: loads the settings, creates the store database's missing tables, runs the
''' WebSocket server for the POS terminals and shows Form1. A POS message is "|Command|payload||".
''' </summary>
Module ServisModul
    Private WithEvents sunucu As WebSocketServer
    ''' <summary>One DataHazirlaClass for the whole service; its worker reports to the latest session.</summary>
    Private dataHazirla As New DataHazirlaClass

    Sub Main()
        ayarlarioku()
        If ServisBaslat() = False Then
            hatayaz("WebSocket Servisi " & ServisPort & " Portunda Başlatılamadı.")
        End If
        Application.EnableVisualStyles()
        Application.Run(New Form1)
        ServisDurdur()
    End Sub

    ''' <summary>Creates the missing tables and starts the server; the tests call it without the window.</summary>
    Function ServisBaslat() As Boolean
        Try
            Using rgcon As New SqlConnection(rcon)
                rgcon.Open()
                Using rcomm1 As New SqlCommand(My.Resources.databasetablo, rgcon)
                    rcomm1.ExecuteNonQuery()
                End Using
            End Using
        Catch
            hatayaz("Database Tabloları Oluşturulamadı. " + Err.Description)
        End Try
        Try
            sunucu = New WebSocketServer
            Return sunucu.Setup(ServisPort) AndAlso sunucu.Start()
        Catch
            hatayaz("WebSocket Servisi Başlatılamadı. " + Err.Description)
            Return False
        End Try
    End Function

    Sub ServisDurdur()
        If sunucu IsNot Nothing Then sunucu.Stop()
    End Sub

    Private Sub sunucu_NewMessageReceived(session As WebSocketSession, value As String) Handles sunucu.NewMessageReceived
        Try
            Dim komut As String = Split(value, "|")(1)
            Dim datasettex As String = Mid(value, komut.Length + 3)
            If datasettex.EndsWith("||") Then datasettex = datasettex.Substring(0, datasettex.Length - 2)
            Select Case komut
                Case "AmbarToplam"
                    Using AmbarToplam_ As New AmbarToplamCass
                        AmbarToplam_.Start(session, datasettex)
                    End Using
                Case "degisimurunyukle"
                    Using DegisimUrun_ As New DegisimUrunClass
                        DegisimUrun_.Getcariharaket(session, datasettex)
                    End Using
                Case "DataHazirla"
                    dataHazirla.DataHazirla(session, datasettex)
                Case "FaturaGonder", "TahsilatGonder", "GunsonuGonder", "DegisimGonder"
                    rstdataisle(session, komut, datasettex)
            End Select
        Catch
            hatayaz("Mesaj İşlenirken Hata Oluştu. " + Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' The uploads: the payload is the POS name between KASA tags, then the DataSet XML. Replies
    ''' "|Xok|...||" or "|Xerr|...||"; the receipts' ok frame carries DATAYAZ (ESKIID/YENIID) as XML.
    ''' </summary>
    Private Sub rstdataisle(session As WebSocketSession, komut As String, datasettex As String)
        Dim parcalar() As String = Split(datasettex, "<KASA>", 3)
        Dim kasaadi As String = parcalar(1)
        Dim data As String = parcalar(2)
        Using RstDataisle_ As New RstDataisleClass
            Dim sonuc As Boolean
            Select Case komut
                Case "FaturaGonder" : sonuc = RstDataisle_.Start(kasaadi, data)
                Case "TahsilatGonder" : sonuc = RstDataisle_.FaturasizTahsilatStart(kasaadi, data)
                Case "GunsonuGonder" : sonuc = RstDataisle_.gunsonuStart(kasaadi, data)
                Case "DegisimGonder" : sonuc = RstDataisle_.degisimStart(kasaadi, data)
            End Select
            If sonuc = False Then
                session.Send("|" & komut & "err|" & kasaadi & " Verileri İşlenemedi||")
                Return
            End If
            Dim mystr As New IO.StringWriter
            If komut = "FaturaGonder" Then RstDataisle_.datayazoklist.WriteXml(mystr, XmlWriteMode.WriteSchema)
            session.Send("|" & komut & "ok|" & mystr.ToString & "||")
        End Using
    End Sub
End Module
