Imports System.Data.SqlClient

Namespace LocalDataHazirlama
    ''' <summary>
    ''' Prepares the store's local copy of the ERP data: the BARKOD table of the store database, filled
    ''' from the ERP's item barcodes. Reports through its events and throws nothing out.
    ''' </summary>
    Public Class localdatahazirla
        ''' <summary>
        ''' Every catch in the class logs through hatayaz and then raises this event with the
        ''' exception's message.
        ''' </summary>
        Public Event Error_(Value As String)
        Public Event DataEnd()
        ''' <summary>
        ''' The percentage of rows written, 0 to 100, as text.
        ''' </summary>
        Public Event ProgressWeb(Value As String)
        Public Event ProgressWebTex(Value As String)

        ''' <summary>
        ''' Basla reads this before each insert. Setting it True during a copy ends the run after
        ''' the rows already written, which leaves BARKOD partly filled and DataEnd not raised.
        ''' </summary>
        Public durdur As Boolean = False
        Public con As String = ""
        Public maincon As String = ""
        Public rcon As String = ""
        Public Rstfirma As String = ""
        ''' <summary>
        ''' Basla appends "_UNITBARCODE" to this value and uses the result as the source table in
        ''' the SELECT text.
        ''' </summary>
        Public sorgufirmalı As String = ""
        Public sorgufirmalıdonemlı As String = ""
        Public sorgufirmalıdonemlıwiev As String = ""
        Public firmasec As String = ""
        Public doviztablosecimi As String = ""
        Public istekresimcek As String = "0"

        ''' <summary>
        ''' These connections are kept across calls: Start opens both and Basla's Finally closes
        ''' them, so every Basla needs a Start just before it.
        ''' </summary>
        Dim lgcon As New SqlConnection
        Dim rgcon As New SqlConnection

        ''' <summary>Opens the ERP (con) and store (rcon) connections.</summary>
        Public Sub Start()
            Try
                ' ConnectionString can be set only on a closed connection, and Close on a
                ' connection that is already closed does nothing.
                lgcon.Close()
                rgcon.Close()
                lgcon.ConnectionString = con
                rgcon.ConnectionString = rcon
                lgcon.Open()
                rgcon.Open()
            Catch ex As Exception
                hatayaz("localdatahazirla Start Hata Oluştu. " + ex.Message)
                RaiseEvent Error_(ex.Message)
            End Try
        End Sub

        ''' <summary>Refills BARKOD from the ERP's item barcodes; does nothing when Start failed.</summary>
        Public Sub Basla()
            ' A connection that Start could not open stays Closed, so the run ends here without
            ' raising any event.
            If lgcon.State <> ConnectionState.Open OrElse rgcon.State <> ConnectionState.Open Then Exit Sub
            Try
                RaiseEvent ProgressWebTex("Barkodlar Okunuyor")
                Dim barkodlar As New DataTable
                ' The whole source table is read before the DELETE, so a failing read leaves the
                ' old BARKOD rows in place.
                Using lcomm1 As New SqlCommand("SELECT ITEMREF, UNITLINEREF, BARCODE, TYP FROM " & sorgufirmalı & "_UNITBARCODE", lgcon)
                    barkodlar.Load(lcomm1.ExecuteReader())
                End Using
                RaiseEvent ProgressWebTex("Barkodlar Yazılıyor")
                ' There is no transaction, so an error or a stop after the DELETE leaves only the
                ' rows written so far.
                Using rcomm1 As New SqlCommand("DELETE FROM BARKOD", rgcon)
                    rcomm1.ExecuteNonQuery()
                    rcomm1.CommandText = "INSERT INTO BARKOD (TYP, ITEMREF, UNITLINEREF, BARCODE) VALUES (@typ, @itemref, @unitlineref, @barcode)"
                    ' It starts at -1 so the first row always reports. With 250 rows, index 0
                    ' gives 100\250 = 0, index 2 gives 300\250 = 1 and the last gives 100, and
                    ' each value is sent once.
                    Dim yuzde As Integer = -1
                    For sira As Integer = 0 To barkodlar.Rows.Count - 1
                        If durdur Then
                            RaiseEvent ProgressWebTex("Durduruldu")
                            Exit Sub
                        End If
                        ' The same command serves every row, so its parameters are rebuilt each
                        ' time; ToString turns a DBNull cell into an empty string.
                        rcomm1.Parameters.Clear()
                        rcomm1.Parameters.AddWithValue("@typ", barkodlar.Rows(sira)("TYP").ToString)
                        rcomm1.Parameters.AddWithValue("@itemref", barkodlar.Rows(sira)("ITEMREF").ToString)
                        rcomm1.Parameters.AddWithValue("@unitlineref", barkodlar.Rows(sira)("UNITLINEREF").ToString)
                        rcomm1.Parameters.AddWithValue("@barcode", barkodlar.Rows(sira)("BARCODE").ToString)
                        rcomm1.ExecuteNonQuery()
                        ' With no rows the loop never runs, so nothing divides by zero, and the
                        ' run still ends with DataEnd.
                        If (sira + 1) * 100 \ barkodlar.Rows.Count <> yuzde Then
                            yuzde = (sira + 1) * 100 \ barkodlar.Rows.Count
                            RaiseEvent ProgressWeb(yuzde.ToString)
                        End If
                    Next
                End Using
                RaiseEvent ProgressWebTex(barkodlar.Rows.Count.ToString + " Barkod Yazıldı")
                RaiseEvent DataEnd()
            Catch ex As Exception
                hatayaz("localdatahazirla Basla Hata Oluştu. " + ex.Message)
                RaiseEvent Error_(ex.Message)
            Finally
                ' This also runs on the Exit Sub of a stop.
                lgcon.Close()
                rgcon.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Uses the copy already in the store database. DataHazirlaClass hands no settings over for
        ''' "mevcut", so the store connection comes from the settings module.
        ''' </summary>
        Public Sub MevcutStart(postokencode As String)
            Try
                Using baglanti As New SqlConnection(sqlservermodul.rcon)
                    baglanti.Open()
                    Using rcomm1 As New SqlCommand("SELECT COUNT(*) FROM BARKOD", baglanti)
                        ' Any row at all counts as ready data; postokencode only goes into the
                        ' error text.
                        If CInt(rcomm1.ExecuteScalar()) > 0 Then
                            RaiseEvent DataEnd()
                        Else
                            RaiseEvent Error_(postokencode + " Numaralı Kasa İçin Hazır Data Bulunamadı")
                        End If
                    End Using
                End Using
            Catch ex As Exception
                hatayaz("localdatahazirla MevcutStart Hata Oluştu. " + ex.Message)
                RaiseEvent Error_(ex.Message)
            End Try
        End Sub
    End Class
End Namespace
