' Answers a websocket request with the stock balance of one item in each warehouse. Start reads
' the item reference and the firm, division and factory numbers from tagged request text, and
' loads the matching warehouses into an in-memory table. It then fills each warehouse's balance
' from on-hand totals summed per warehouse number and sends everything back as one tagged string,
' or sends an error reply on any exception. The command, connection and reader fields are reused
' across these steps, so each reader is closed before the command runs again.
Imports System.Data.SqlClient
Imports SuperWebSocket

Public Class AmbarToplamCass
    Implements IDisposable

    Private disposedValue As Boolean
    Dim lcomm1 As New SqlClient.SqlCommand
    Dim lgcon As New SqlClient.SqlConnection
    Dim lrecset As SqlDataReader

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

            End If

            Me.disposedValue = True
        End If
    End Sub

    ''' <summary>
    ''' Marks the object disposed, suppresses finalization and forces a garbage collection; the SQL
    ''' fields are not touched here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Me.Dispose(True)
        GC.SuppressFinalize(Me)
        GC.Collect()
    End Sub
    Sub Start(ByVal session As WebSocketSession, ByVal datasettex As String)
        Try
            Dim gelendata As String = ""
            Dim satislistesonstokliste As New DataTable
            Dim stokref As String = "0"
            Dim divisnr As String = "0"
            Dim factnr As String = "0"
            Dim firmnr As String = "0"

            satislistesonstokliste.Columns.Add("no")
            satislistesonstokliste.Columns.Add("ambar")
            satislistesonstokliste.Columns.Add("fstok")

            ' Split(...)(1) takes the text between the first and second occurrence of a tag, for
            ' example "<FIRMNR>5<FIRMNR>" gives "5". A missing tag makes index 1 throw, which
            ' leads to the error reply.
            stokref = Split(datasettex, "<LOGICALREF>")(1)
            divisnr = Split(datasettex, "<DIVISNR>")(1)
            factnr = Split(datasettex, "<FACTNR>")(1)
            firmnr = Split(datasettex, "<FIRMNR>")(1)

            ''''''''''''''''''''SQL KISMI'''''''''''''
            lgcon.ConnectionString = "Server=" & sqlservermodul.Sqlserver & ";Database=" & sqlservermodul.firmadatabase & ";User ID=" & sqlservermodul.SqlKullanıcı & ";Password=" & sqlservermodul.SqlSifre & ""
            lgcon.Open()
            If lgcon.State = ConnectionState.Open Then
                lcomm1.Connection = lgcon
                ' Makes the session read date literals as day-month-year, which is how the date
                ' strings in the totals query are interpreted.
                lcomm1.CommandText = "Set DateFormat dmy"
                lcomm1.ExecuteNonQuery()
            End If

            Dim ambarno As Double

            lcomm1.Connection = lgcon
            lcomm1.CommandText = "SELECT * FROM L_CAPIWHOUSE Where FIRMNR=@firmnr AND DIVISNR=@divisnr AND FACTNR=@factnr ORDER BY LOGICALREF ASC"
            lcomm1.Parameters.Clear()
            lcomm1.Parameters.AddWithValue("@firmnr", firmnr)
            lcomm1.Parameters.AddWithValue("@divisnr", divisnr)
            lcomm1.Parameters.AddWithValue("@factnr", factnr)
            lrecset = lcomm1.ExecuteReader()

            ' Each warehouse row starts with an empty balance, so a warehouse with no totals row
            ' is sent with an empty balance.
            While lrecset.Read()
                ambarno = lrecset("NR")
                Dim dt1 As Data.DataRow
                dt1 = satislistesonstokliste.NewRow()
                dt1("no") = lrecset("NR")
                dt1("ambar") = lrecset("NAME")
                dt1("fstok") = ""
                satislistesonstokliste.Rows.Add(dt1)
            End While
            lrecset.Close()

            ' toplamları oku
            lcomm1.Connection = lgcon
            ' Sums on-hand quantities per warehouse for the requested item, over dates after the
            ' fixed start literal and up to today. The view name prefix comes from sqlservermodul.
            lcomm1.CommandText = "SELECT STITOTS.INVENNO, " & _
                                     "SUM(STITOTS.ONHAND) AS TOPLAM FROM " & sqlservermodul.sorgufirmalıdonemlıwiev & "_STINVTOT STITOTS WITH(NOLOCK) " & _
                                 "WHERE (STITOTS.INVENNO <> -1) " & _
                                 "AND (STITOTS.STOCKREF = @stokref) AND (STITOTS.DATE_ > '19.05.1919') AND (STITOTS.DATE_ <= '" & Date.Now.Date & "') " & _
                                 "GROUP BY STOCKREF, INVENNO"
            lcomm1.Parameters.Clear()
            lcomm1.Parameters.AddWithValue("@stokref", stokref)

            lrecset = lcomm1.ExecuteReader()
            Dim dmat As String = ""
            Dim dmat2 As Double = 0
            While lrecset.Read()
                dmat = lrecset("TOPLAM")
                ' When the text form of the sum contains "E" (scientific notation, such as 1E-05),
                ' the balance is sent as 0 instead of the raw value.
                If InStr(dmat, "E") > 0 Then
                    dmat2 = 0
                Else
                    dmat2 = lrecset("TOPLAM")
                End If
                ' Matches the warehouse number to INVENNO by their text forms and writes the sum
                ' into every matching row.
                For dlo As Integer = 0 To satislistesonstokliste.Rows.Count - 1
                    If satislistesonstokliste.Rows(dlo)("no") = lrecset("INVENNO").ToString Then
                        satislistesonstokliste.Rows(dlo)("fstok") = dmat2
                    End If
                Next

            End While
            lrecset.Close()

            For dlo As Integer = 0 To satislistesonstokliste.Rows.Count - 1
                ' Each warehouse becomes
                ' "<BAKIYE>balance<BAKIYE><AMBARNO>number<AMBARNO><AMBAR>name<AMBAR>#", appended
                ' in the warehouse query's LOGICALREF order.
                gelendata = gelendata & "<BAKIYE>" & satislistesonstokliste.Rows(dlo)("fstok") & "<BAKIYE><AMBARNO>" & satislistesonstokliste.Rows(dlo)("no") & "<AMBARNO><AMBAR>" & satislistesonstokliste.Rows(dlo)("ambar") & "<AMBAR>#"

            Next
            session.Send("|AmbarToplamok|" & gelendata & "||")
            lgcon.Close()
        Catch
            ' Logs the stack trace, sends the error description with the AmbarToplamerr marker,
            ' and then closes the connection.
            hatayaz("AmbarToplamı Okunurken Hata Oluştu. " + Err.GetException.StackTrace)
            session.Send("|AmbarToplamerr|" & Err.Description & "||")
            lgcon.Close()
        End Try

    End Sub

End Class
