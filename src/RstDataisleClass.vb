Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.IO

Public Class RstDataisleClass

    Implements IDisposable
    Dim rcomm1 As New SqlCommand
    Dim rcomm2 As New SqlCommand
    Dim rcomm3 As New SqlCommand
    Dim transaction As SqlTransaction
    Dim rtransaction As SqlTransaction
    Dim rgcon As New SqlConnection
    Dim recset As SqlDataReader
    Dim RDcon As New SqlConnection
    Public datayazoklist As New DataTable
    Dim datayazoklistrow As DataRow
    Public logkayitdurum As String = ""
    'IDisposable
    Private disposedValue As Boolean ' Dazla fazlalık algılamak için
    ' IDisposable 
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Kullanacak bir Dispose işlemi bu kod Dazla tarafından eklendi
    Public Sub Dispose() Implements IDisposable.Dispose
        ' bu kodu değiştirmeyin. Temizleme kodunuzu yukarıdaki Dispose(ByVal disposing As Boolean) içine yerleştirin. 
        Dispose(True)
        GC.SuppressFinalize(Me)
        GC.Collect()
    End Sub
    'IDisposable
    Sub connectionkapat()

        Try
            rgcon.Close()    ' Rpos Database Connection close ediliyor
        Catch
        End Try
        Try
            RDcon.Close()    ' Rpos Database Connection close ediliyor
        Catch
        End Try

    End Sub
    Sub tumdatareaderkapat()
        On Error Resume Next
        recset.Close()
    End Sub
    Public Function databasebaglan() As Boolean
        connectionkapat()
        Try
            ' Connection tekrar aktif ediliyor.
            rgcon.ConnectionString = "Server=" + Sqlserver + ";Database=" + RSqldatabase + ";User ID=" + SqlKullanıcı + ";Password=" + SqlSifre
            rgcon.Open()
            If (rgcon.State = ConnectionState.Open) Then
                ' Rpos Commandlar Belirleniyor.
                rcomm1.Connection = rgcon
                rcomm1.CommandText = "Set DateFormat dmy"
                rcomm1.ExecuteNonQuery()
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''********************************************************************************************

    Public Function Start(ByVal kasaadi As String, ByVal data As String) As Boolean

        tumdatareaderkapat()
        Try
            ' DATAYAZ Datatable nı null liyoruz
            datayazoklist.Columns.Clear()
            datayazoklist.Clear()
            datayazoklist.Rows.Clear()
            datayazoklist.TableName = "DATAYAZ"
            ' DATAYAZ COLUMN Characteristic ayarlanıyor

            datayazoklist.Columns.Add("ESKIID")
            datayazoklist.Columns.Add("YENIID")

        Catch
            RstDataisleLog(kasaadi + ":" + "DataTable" + Microsoft.VisualBasic.Err.Description)
            Return False
        End Try

        ' Database Bağlantısı sağlanıyor.
        If databasebaglan() = False Then
            Return False
        End If
        RstDataisleLog("Fisisle  Start****************************************************************************************")
        rstyazmavarmi = 1
        If fisisle(kasaadi, data) = False Then
            RstDataisleLog("Fisisle  End****************************************************************************************")
            Return False
        Else
            rstyazmavarmi = 0
            RstDataisleLog("Fisisle  End****************************************************************************************")
            Return True
        End If
    End Function


    Public Function FaturasizTahsilatStart(ByVal kasaadi As String, ByVal data As String) As Boolean

        tumdatareaderkapat()
        ' Database Bağlantısı sağlanıyor.
        If databasebaglan() = False Then
            Return False
        Else
            If faturasiztahsilatfisisle(kasaadi, data) = False Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    Public Function gunsonuStart(ByVal kasaadi As String, ByVal data As String) As Boolean

        tumdatareaderkapat()
        ' Database Bağlantısı sağlanıyor.
        If databasebaglan() = False Then
            Return False
        Else
            If Gunsonufisisle(kasaadi, data) = False Then
                Return False
            Else
                Return True
            End If
        End If
    End Function


    Public Function degisimStart(ByVal kasaadi As String, ByVal data As String) As Boolean

        tumdatareaderkapat()
        ' Database Bağlantısı sağlanıyor.
        If databasebaglan() = False Then
            Return False
        Else
            If Degisimfisisle(kasaadi, data) = False Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    Public Function Rakamduzelt(ByVal rakam As String) As String

        Rakamduzelt = "0"
        Try
            Rakamduzelt = rakam
        Catch
        End Try
        Try
            Rakamduzelt = Replace(Rakamduzelt, ",", ".")
        Catch
            Rakamduzelt = "0"
        End Try
        ' Nan ve Sonsuzluğu normal rakam yapıyoruz.
        Try
            If Double.IsNaN(Rakamduzelt) Or (Double.IsInfinity(Rakamduzelt)) = True Then
                Rakamduzelt = 0
            End If
        Catch
            Rakamduzelt = "0"
        End Try
    End Function
    Public Function fisisle(ByVal kasaadi As String, ByVal data As String) As Boolean
        tumdatareaderkapat()
        logisle(kasaadi, data)
        Dim dataSet = New DataSet()
        Try
            Dim txtrdr As TextReader = New StringReader(data)
            dataSet.ReadXml(txtrdr)
        Catch
            dataSet = Nothing
            Return False
        End Try
        Dim kaytoycontrol As Integer = 0
        Dim faturadetaycontrol As Integer = 0
        Dim faturaidrakamalindi As String = ""
        Dim faturadetayidrakamalindi As String = ""
        Dim faturadetayodemeidrakamalindi As String = ""
        Dim carikrfsrtf As Integer = 0
        Dim faturaindirimlerilistesi As New List(Of String)
        Dim faturaindirimlerisatirliistesi As New List(Of String)
        Dim beden As New List(Of String)
        Dim serilot As New List(Of String)
        Dim kayitlist1 As New List(Of String)
        Dim kayitlisty1 As New List(Of String)
        rcomm1.Connection = rgcon

        ''Faturaların rds kontrolü için olan kodlar
        Try

            If dataSet.Tables.Contains("POSSATISGONDER") Then
                Dim myDataRow() = dataSet.Tables("POSSATISGONDER").Select("")
                For Each drow1 As DataRow In myDataRow
                    rcomm1.CommandText = "UPDATE POSSATISGONDER SET AKTIF='0' Where POSREF='" + drow1("POSREF").ToString + "'"
                    rcomm1.ExecuteNonQuery()
                Next
            End If
        Catch
            RstDataisleLog("POSSATISGONDER ERROR: " + Microsoft.VisualBasic.Err.Description)
        End Try

        'Faturaların kontrol edlip tabloya yazıldığı kısım
        Try
            If dataSet.Tables.Contains("FATFIS") Then
                RstDataisleLog(kasaadi + " Fiş Adedi: " + CStr(dataSet.Tables("FATFIS").Rows.Count))
                If dataSet.Tables("FATFIS").Rows.Count = 0 Then
                    Return False

                End If
                Dim myDataRow() = dataSet.Tables("FATFIS").Select("")
                For Each drow As DataRow In myDataRow
                    kaytoycontrol = 0
                    faturadetaycontrol = 0
                    carikrfsrtf = 0
                    rcomm1.Connection = rgcon
                    rcomm1.CommandText = "SELECT * FROM FATFIS WHERE FISNO='" + drow("FISNO").ToString + "' AND POS='" + drow("POS").ToString + "' AND DRM>0"
                    recset = rcomm1.ExecuteReader()
                    While recset.Read
                        kaytoycontrol = 1
                        faturaidrakamalindi = recset("ID").ToString
                    End While
                    recset.Close()
                    If kaytoycontrol = 1 Then
                        rcomm1.Connection = rgcon
                        rcomm1.CommandText = "SELECT * FROM FATDETAY WHERE FATFISREF='" + faturaidrakamalindi + "'"
                        recset = rcomm1.ExecuteReader()
                        While recset.Read
                            faturadetaycontrol = 1

                        End While
                        recset.Close()
                        If faturadetaycontrol = 0 Then
                            RstDataisleLog(kasaadi + ":" + drow("FISNO").ToString + " Numaralı Fatura Satırları Bulunamadı. Fatura Fişi Silindi.")
                            rcomm1.Connection = rgcon
                            rcomm1.CommandText = "DELETE FROM FATFIS WHERE ID='" + faturaidrakamalindi + "'"
                            rcomm1.ExecuteNonQuery()
                        Else
                            RstDataisleLog(kasaadi + ":" + drow("FISNO").ToString + " Numaralı Fatura Fişi Rpos Veritabanında Zaten Var")
                            datayazoklistrow = datayazoklist.NewRow()
                            datayazoklistrow("ESKIID") = drow("ID").ToString
                            datayazoklistrow("YENIID") = faturaidrakamalindi.ToString
                            datayazoklist.Rows.Add(datayazoklistrow)
                        End If
                    Else
                        'beklemede olan faturaları almamak için
                        If drow("FISNO").ToString.ToLower.IndexOf("beklemede".ToLower) > -1 Then
                            RstDataisleLog(kasaadi + ":" + drow("FISNO").ToString + " Beklemede Olan Fiş Atlandı")

                        Else
                            '*********************************************************************************
                            '*********************************************************************************
                            'Yeni Fatura
                            faturadetayidrakamalindi = ""
                            Dim Fzno As String = ""
                            Try
                                Fzno = drow("ZNO").ToString
                            Catch
                            End Try

                            Try

                                rcomm1.CommandText = "SET TRANSACTION ISOLATION LEVEL READ COMMITTED BEGIN TRANSACTION"
                                rcomm1.ExecuteNonQuery()
                                RstDataisleLog("TRANSACTION START")
                            Catch
                                RstDataisleLog("TRANSACTION START: " + Microsoft.VisualBasic.Err.Description)
                                carikrfsrtf = 1
                            End Try
                            Try
                                Try

                                    rcomm1.CommandText = "INSERT INTO FATFIS VALUES(" +
                                    "'" + drow("TIP").ToString + "'," +
                                    "'3'," +
                                    "'" + drow("FIRMNO").ToString + "'," +
                                    "'" + drow("POSREF").ToString + "'," +
                                    "'" + drow("POS").ToString + "'," +
                                    "'" + drow("FISNO").ToString + "'," +
                                    "'" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                    "'" + drow("BELNO").ToString + "'," +
                                    "'" + drow("ISYR").ToString + "'," +
                                    "'" + drow("BLM").ToString + "'," +
                                    "'" + drow("FBR").ToString + "'," +
                                    "'" + drow("AMBAR").ToString + "'," +
                                    "'" + drow("OZKOD").ToString + "'," +
                                    "'" + drow("YETKOD").ToString + "'," +
                                    "'" + drow("SATEL").ToString + "'," +
                                    "'" + drow("SATELREF").ToString + "'," +
                                    "'" + drow("CARIREF").ToString + "'," +
                                    "'" + drow("CKOD").ToString + "'," +
                                    "'" + drow("UNVAN").ToString + "'," +
                                    "'" + drow("ENTEGSET").ToString + "'," +
                                            "'" + drow("LFISREF").ToString + "'," +
                                            "'" + drow("SFISREF").ToString + "'," +
                                            "'" + drow("DH").ToString + "'," +
                                            "'" + drow("PROFILID").ToString + "'," +
                                            "'" + drow("ODMPLREF").ToString + "'," +
                                            "'" + drow("CRINDORAN").ToString + "'," +
                                            "'" + drow("CRINDTIP").ToString + "'," +
                                            "'" + Rakamduzelt(drow("TRCURR").ToString) + "'," +
                                            "'" + Rakamduzelt(drow("TRRATE").ToString) + "'," +
                                            "'" + Rakamduzelt(drow("TRNET").ToString) + "'," +
                                            "'" + Rakamduzelt(drow("REPORTRATE").ToString) + "'," +
                                            "'" + Rakamduzelt(drow("REPOTNET").ToString) + "'," +
                                            "'" + Rakamduzelt(drow("GINDTOP").ToString) + "'," +
                                            "'" + Rakamduzelt(drow("INDTOP").ToString) + "'," +
                                            "'" + Rakamduzelt(drow("INDLITOP").ToString) + "'," +
                                            "'" + Rakamduzelt(drow("KDVTOP").ToString) + "'," +
                                            "'" + Rakamduzelt(drow("GROSTOT").ToString) + "'," +
                                            "'" + Rakamduzelt(drow("NETTOT").ToString) + "'," +
                                            "'" + Rakamduzelt(drow("DNETTOT").ToString) + "'," +
                                                "'" + drow("LFISNO").ToString + "'," +
                                                "'" + drow("THSTIP").ToString + "'," +
                                                "'" + drow("PSR").ToString + "'," +
                                                "'" + drow("UYEKOD").ToString + "'," +
                                                "'0'," +
                                                "'0'," +
                                                "''," +
                                                "'" + drow("ACK1").ToString + "','" + drow("ACK2").ToString + "','" + drow("GUID").ToString + "','" + drow("TASIYICI").ToString + "','" + Fzno + "','" + drow("LSATELREF").ToString + "'); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"

                                    recset = rcomm1.ExecuteReader()
                                    While recset.Read
                                        faturadetayidrakamalindi = recset("SCOPE_ID_COLUMN").ToString
                                    End While
                                    recset.Close()
                                    RstDataisleLog("FATFIS ADD FISNO=" + drow("FISNO").ToString + " OLDREF=" + drow("ID").ToString + " NEWREF =" + faturadetayidrakamalindi)

                                Catch
                                    carikrfsrtf = 1
                                    RstDataisleLog(drow("FISNO").ToString + "//1- Fatura Numaralı Fatura Fişi Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                    GoTo ttc
                                End Try

                                If faturadetayidrakamalindi = "" Then
                                    carikrfsrtf = 1
                                    GoTo ttc
                                End If

                                ' Şimdi Detaylar işleniyor
                                faturadetayodemeidrakamalindi = ""
                                If dataSet.Tables.Contains("FATDETAY") = True Then
                                    Try
                                        Dim myDataRow1() As DataRow = dataSet.Tables("FATDETAY").Select("FATFISREF ='" + drow("ID").ToString + "'")
                                        Dim drow1 As DataRow
                                        For Each drow1 In myDataRow1

                                            If faturaindirimlerilistesi.Contains(drow1("ID").ToString) Then
                                                GoTo kpa
                                            Else
                                                faturaindirimlerilistesi.Add(drow1("ID").ToString)
                                            End If

                                            rcomm1.CommandText = "INSERT INTO FATDETAY VALUES(" +
                                            "'" + drow1("TIP").ToString + "'," +
                                            "'" + faturadetayidrakamalindi + "'," +
                                            "'" + drow1("MREF").ToString + "'," +
                                            "'" + sqltirnak(drow1("MKOD").ToString) + "'," +
                                            "'" + sqltirnak(drow1("MACK").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("MIKTAR").ToString) + "'," +
                                            "'" + drow1("BIRIM").ToString + "'," +
                                            "'" + drow1("BREF").ToString + "'," +
                                            "'" + drow1("BSETREF").ToString + "'," +
                                            "'" + Rakamduzelt(drow1("FACT1").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("FACT2").ToString) + "'," +
                                            "'" + drow1("AMBAR").ToString + "'," +
                                            "'" + Rakamduzelt(drow1("BRFIYAT").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("DBRFIYAT").ToString) + "'," +
                                            "'" + drow1("DNO").ToString + "'," +
                                            "'" + Rakamduzelt(drow1("DKUR").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("KDV").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("KDVDHL").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("TUTAR").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("DTUTAR").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("KDVTUTAR").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("MATRAH").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("NETTUTAR").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("TOPIND").ToString) + "'," +
                                            "'" + drow1("IZLEME").ToString + "'," +
                                            "'" + drow1("LFISREF").ToString + "'," +
                                            "'" + drow1("KREF").ToString + "'," +
                                            "'" + drow1("KTUR").ToString + "'," +
                                            "'" + Rakamduzelt(drow1("ORJBRFIYAT").ToString) + "'," +
                                            "'" + drow1("MANFLAG").ToString + "'," +
                                            "'" + drow1("LINEACK").ToString + "'," +
                                            "'" + drow1("VARYANTREF").ToString + "'," +
                                            "'" + drow1("VARYANTKOD").ToString + "'," +
                                            "'" + drow1("VARYANTACK").ToString + "'," +
                                            "'" + drow1("LINETYPE").ToString + "'," +
                                            "'" + drow1("PREVLINEREF").ToString + "'," +
                                            "'" + drow1("PREVLINENO").ToString + "'," +
                                            "'" + drow1("KAMPANYA_REF_NO").ToString + "'," +
                                            "'" + drow1("ALTSTOK_REF").ToString + "'," +
                                            "'" + drow1("ANASTOK_REF").ToString + "'," +
                                            "'" + drow1("ORDTRANSREF").ToString + "'," +
                                            "'" + drow1("ORDFICHEREF").ToString + "'," +
                                            "'" + drow1("BEDAVA").ToString + "'," +
                                            "'" + drow1("LOCTRACKING").ToString + "'); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"

                                            recset = rcomm1.ExecuteReader()
                                            While recset.Read
                                                faturadetayodemeidrakamalindi = recset("SCOPE_ID_COLUMN").ToString
                                            End While
                                            recset.Close()
                                            RstDataisleLog("FATDETAY ADD FATFISREF=" + drow1("FATFISREF").ToString + " OLDREF=" + drow1("ID").ToString + " NEWREF =" + faturadetayodemeidrakamalindi)

                                            If faturadetayodemeidrakamalindi = "" Then
                                                carikrfsrtf = 1
                                                GoTo ttc
                                            End If
                                            ' FATIND Bölümü işleniyor
                                            If dataSet.Tables.Contains("FATIND") = True Then
                                                Try
                                                    Dim myDataRow3() As DataRow = dataSet.Tables("FATIND").Select("FREF ='" + drow("ID").ToString + "' AND SREF ='" + drow1("ID").ToString + "'")
                                                    Dim drow3 As DataRow
                                                    For Each drow3 In myDataRow3
                                                        If faturaindirimlerisatirliistesi.Contains(drow3("FREF").ToString + drow3("SREF").ToString + drow3("TIP").ToString + drow3("SIRA").ToString + drow3("ITIP").ToString + drow3("IORN").ToString + drow3("ITUT").ToString) Then
                                                            GoTo kpa2
                                                        Else
                                                            faturaindirimlerisatirliistesi.Add((drow3("FREF").ToString + drow3("SREF").ToString + drow3("TIP").ToString + drow3("SIRA").ToString + drow3("ITIP").ToString + drow3("IORN").ToString + drow3("ITUT").ToString))
                                                        End If
                                                        rcomm1.CommandText = "INSERT INTO FATIND VALUES" +
                                                "('" + faturadetayidrakamalindi + "'," +
                                                "'" + faturadetayodemeidrakamalindi + "'," +
                                                "'" + drow3("TIP").ToString + "'," +
                                                "'" + drow3("SIRA").ToString + "'," +
                                                "'" + drow3("ITIP").ToString + "'," +
                                                "'" + Rakamduzelt(drow3("IORN").ToString) + "'," +
                                                "'" + Rakamduzelt(drow3("ITUT").ToString) + "')"
                                                        rcomm1.ExecuteNonQuery()
kpa2:
                                                    Next drow3
                                                Catch
                                                    carikrfsrtf = 1
                                                    RstDataisleLog("FATIND Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                                    GoTo ttc
                                                End Try
                                            End If

                                            '*****************************************************************
                                            ' SERI LOT BAG
                                            '**************************
                                            If dataSet.Tables.Contains("FATSERILOT") = True Then
                                                Try
                                                    Dim myDataRow4() As DataRow = dataSet.Tables("FATSERILOT").Select("FISREF ='" + drow("ID").ToString + "' AND LINEREF ='" + drow1("ID").ToString + "'")
                                                    Dim drow4 As DataRow
                                                    For Each drow4 In myDataRow4
                                                        If serilot.Contains(drow4("FISREF").ToString + drow4("LINEREF").ToString + drow4("TUR").ToString + drow4("KOD").ToString + drow4("MIKTAR").ToString + drow4("MIKTAR").ToString) Then
                                                            GoTo br3
                                                        Else
                                                            serilot.Add(drow4("FISREF").ToString + drow4("LINEREF").ToString + drow4("TUR").ToString + drow4("KOD").ToString + drow4("MIKTAR").ToString + drow4("MIKTAR").ToString)
                                                        End If
                                                        rcomm1.CommandText = "INSERT INTO FATSERILOT VALUES(" +
                                                "'" + drow4("TUR").ToString + "'," +
                                                "'" + sqltirnak(drow4("KOD").ToString) + "'," +
                                                "'" + sqltirnak(drow4("ACK").ToString) + "'," +
                                                "'" + Rakamduzelt(drow4("MIKTAR").ToString) + "'," +
                                                "'" + faturadetayidrakamalindi + "'," +
                                                "'" + faturadetayodemeidrakamalindi + "'," +
                                                "'" + drow4("SLTIP").ToString + "'," +
                                                "'" + drow4("MREF").ToString + "'," +
                                                "'" + drow4("SLREF").ToString + "'," +
                                                "'" + drow4("INTRANSREF").ToString + "'," +
                                                "'" + drow4("INSLTRANSREF").ToString + "'," +
                                                "'" + Date.Parse(drow4("SONKULTAR").ToString.ToString).ToString("dd.MM.yyyy") + "'," +
                                                "'" + drow4("LOCREF").ToString + "'," +
                                                "'" + drow4("LOCCODE").ToString + "')"
                                                        rcomm1.ExecuteNonQuery()
br3:
                                                    Next drow4
                                                Catch
                                                    carikrfsrtf = 1
                                                    RstDataisleLog("FATSERILOT Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                                    GoTo ttc
                                                End Try

                                            End If
kpa:
                                        Next drow1
                                    Catch
                                        carikrfsrtf = 1
                                        RstDataisleLog("FATDETAY Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                        GoTo ttc
                                    End Try

                                    If dataSet.Tables.Contains("FATIND") = True Then
                                        Try
                                            Dim myDataRow1() As DataRow = dataSet.Tables("FATIND").Select("FREF ='" + drow("ID").ToString + "' AND SREF ='0'")
                                            Dim drow1 As DataRow
                                            For Each drow1 In myDataRow1
                                                If beden.Contains(drow1("FREF").ToString + drow1("SREF").ToString + drow1("TIP").ToString + drow1("SIRA").ToString + drow1("ITIP").ToString + drow1("IORN").ToString + drow1("ITUT").ToString) Then
                                                    GoTo br4
                                                Else
                                                    beden.Add(drow1("FREF").ToString + drow1("SREF").ToString + drow1("TIP").ToString + drow1("SIRA").ToString + drow1("ITIP").ToString + drow1("IORN").ToString + drow1("ITUT").ToString)
                                                End If
                                                rcomm1.CommandText = "INSERT INTO FATIND VALUES" +
                                                        "('" + faturadetayidrakamalindi + "'," +
                                                        "'0'," +
                                                        "'" + drow1("TIP").ToString + "'," +
                                                        "'" + drow1("SIRA").ToString + "'," +
                                                        "'" + drow1("ITIP").ToString + "'," +
                                                        "'" + Rakamduzelt(drow1("IORN").ToString) + "'," +
                                                        "'" + Rakamduzelt(drow1("ITUT").ToString) + "')"
                                                rcomm1.ExecuteNonQuery()
br4:
                                            Next drow1
                                        Catch
                                            carikrfsrtf = 1
                                            RstDataisleLog("FATIND_1 Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                            GoTo ttc
                                        End Try

                                    End If
                                End If
                                '*****************************

                                Thread.Sleep(100)
                                If dataSet.Tables.Contains("TAHSILAT") = True Then
                                    Try
                                        Dim myDataRow1() As DataRow = dataSet.Tables("TAHSILAT").Select("FATREF ='" + drow("ID").ToString + "'")
                                        Dim drow1 As DataRow
                                        For Each drow1 In myDataRow1
                                            If kayitlist1.Contains(drow1("ID").ToString + drow1("FISNO").ToString + drow1("FISTIP").ToString + drow1("TIP").ToString + drow1("FATREF").ToString) Then
                                                GoTo br5
                                            Else
                                                kayitlist1.Add(drow1("ID").ToString + drow1("FISNO").ToString + drow1("FISTIP").ToString + drow1("TIP").ToString + drow1("FATREF").ToString)
                                            End If

                                            Dim tahsilatzno As String = ""
                                            Try
                                                tahsilatzno = drow1("ZNO").ToString
                                            Catch
                                            End Try

                                            rcomm1.CommandText = "INSERT INTO TAHSILAT VALUES(" +
                                                    "'0'," +
                                                    "'" + drow1("FIRMNO").ToString + "'," +
                                                    "'" + drow1("FISNO").ToString + "'," +
                                                    "'" + Date.Parse(drow1("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                                    "'" + drow1("FISTIP").ToString + "'," +
                                                    "'" + drow1("TIP").ToString + "'," +
                                                    "'" + drow1("ISYR").ToString + "'," +
                                                    "'" + drow1("BLM").ToString + "'," +
                                                    "'" + drow1("OZKOD").ToString + "'," +
                                                    "'" + drow1("YETKOD").ToString + "'," +
                                                    "'" + drow1("SATEL").ToString + "'," +
                                                    "'" + drow1("CARIREF").ToString + "'," +
                                                    "'" + sqltirnak(drow1("CKOD").ToString) + "'," +
                                                    "'" + sqltirnak(drow1("UNVAN").ToString) + "'," +
                                                    "'" + drow1("KASAREF").ToString + "'," +
                                                    "'" + drow1("KASA").ToString + "'," +
                                                    "'" + drow1("KKBANKREF").ToString + "'," +
                                                    "'" + drow1("KKHSPREF").ToString + "'," +
                                                    "'" + drow1("KKHSP").ToString + "'," +
                                                    "'" + sqltirnak(drow1("ACK").ToString) + "'," +
                                                    "'" + Rakamduzelt(drow1("TUTAR").ToString) + "'," +
                                                    "'" + Rakamduzelt(drow1("DTUTAR").ToString) + "'," +
                                                    "'" + Rakamduzelt(drow1("DKUR").ToString) + "'," +
                                                    "'" + drow1("FATNO").ToString + "'," +
                                                    "'" + faturadetayidrakamalindi + "'," +
                                                    "'" + drow1("LFISNO").ToString + "'," +
                                                    "'" + drow1("LFISREF").ToString + "'," +
                                                    "'" + drow1("POSREF").ToString + "'," +
                                                    "'" + drow1("POSACK").ToString + "'," +
                                                    "'" + drow1("GSN").ToString + "'," +
                                                    "'" + Rakamduzelt(drow1("NKT").ToString) + "'," +
                                                    "'" + Rakamduzelt(drow1("PUSTU").ToString) + "'," +
                                                    "'" + drow1("ODMREF").ToString + "'," +
                                                    "'" + drow1("ODMKOD").ToString + "'," +
                                                    "'" + tahsilatzno + "'," +
                                                    "'" + drow1("ODEMEYEREL").ToString + "'," +
                                                    "'" + drow1("TRCURR").ToString + "'); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"

                                            recset = rcomm1.ExecuteReader()
                                            Dim tahsilat1indralindi As String = ""
                                            While recset.Read
                                                tahsilat1indralindi = recset("SCOPE_ID_COLUMN").ToString
                                            End While
                                            recset.Close()
                                            RstDataisleLog("TAHSILAT ADD FISNO=" + drow1("FISNO").ToString + " OLDREF=" + drow1("ID").ToString + " NEWREF =" + tahsilat1indralindi)
br5:
                                        Next drow1
                                    Catch
                                        carikrfsrtf = 1
                                        RstDataisleLog("TAHSILAT Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                        GoTo ttc
                                    End Try
                                End If
                                '**************************
                                ' PUAN Bölümü işleniyor
                                '********************************************************

                                ' PUAN
                                If dataSet.Tables.Contains("PUAN") = True Then
                                    Try
                                        Dim myDataRow1() As DataRow = dataSet.Tables("PUAN").Select("FATREF ='" + drow("ID").ToString + "'")
                                        Dim drow1 As DataRow
                                        For Each drow1 In myDataRow1
                                            rcomm1.CommandText = "INSERT INTO PUAN VALUES(" +
                                                    "'" + drow1("TIP").ToString + "'," +
                                                    "'" + faturadetayidrakamalindi + "'," +
                                                    "'" + drow1("UMKODU").ToString + "'," +
                                                    "'" + Rakamduzelt(drow1("PUAN").ToString) + "'," +
                                                    "'" + Rakamduzelt(drow1("PTUTAR").ToString) + "'," +
                                                    "'1'," +
                                                    "'" + Date.Parse(drow1("PHTARIH1").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                                    "'" + Date.Parse(drow1("PHTARIH2").ToString).ToString("dd.MM.yyyy HH:mm") + "')"
                                            rcomm1.ExecuteNonQuery()

                                        Next drow1
                                    Catch
                                        RstDataisleLog("3-Puan Fişi Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                    End Try
                                End If


                                '*****************************
                                ' OKCDATA Bölümü işleniyor

                                ' OKCDATA  *************************************************************
                                If dataSet.Tables.Contains("OKCDATA") = True Then
                                    Try
                                        Dim myDataRow1() As DataRow = dataSet.Tables("OKCDATA").Select("FATREF ='" + drow("ID").ToString + "'")
                                        Dim drow1 As DataRow
                                        For Each drow1 In myDataRow1
                                            rcomm1.CommandText = "INSERT INTO OKCDATA VALUES(" +
                                                "'" + drow1("ISLEMTIP").ToString + "'," +
                                                "'" + drow1("ODEMETIP").ToString + "'," +
                                                "'" + drow1("NKTNO").ToString + "'," +
                                                "'" + faturadetayidrakamalindi + "'," +
                                                "'" + drow1("FATNO").ToString + "'," +
                                                "'" + drow1("FISNO").ToString + "'," +
                                                "'" + drow1("ZNO").ToString + "'," +
                                                "'" + drow1("EJNO").ToString + "'," +
                                                "'" + Date.Parse(drow1("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                                "'" + drow1("SAAT").ToString + "'," +
                                                "'" + Rakamduzelt(drow1("TUTAR").ToString) + "'," +
                                                "'" + drow1("BANKNAME").ToString + "'," +
                                                "'" + drow1("KARTNO").ToString + "'," +
                                                "'" + drow1("BKMID").ToString + "'," +
                                                "'" + drow1("BATCHNO").ToString + "'," +
                                                "'" + drow1("STANNO").ToString + "'," +
                                                "'" + drow1("TERMID").ToString + "'," +
                                                "'" + drow1("MERCHID").ToString + "'," +
                                                "'" + drow1("SICIL").ToString + "')"
                                            rcomm1.ExecuteNonQuery()
                                        Next drow1
                                    Catch
                                        RstDataisleLog("3-OKCDATA Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                    End Try
                                End If
                            Catch
                                RstDataisleLog(drow("FISNO").ToString + " Fatura Numaralı Fatura Fişi Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                carikrfsrtf = 1
                            End Try

                            '*********************************************************************************
ttc:
                            If carikrfsrtf = 0 Then
                                If faturadetayidrakamalindi.ToString <> "" Then

                                    RstDataisleLog(drow("FISNO").ToString + " Numaralı Fatura Alındı.")
                                    RstDataisleLog(kasaadi + " Numaralı Kasa Tarafından Gönderildi.")
                                    datayazoklistrow = datayazoklist.NewRow()
                                    datayazoklistrow("ESKIID") = drow("ID").ToString
                                    datayazoklistrow("YENIID") = faturadetayidrakamalindi.ToString
                                    datayazoklist.Rows.Add(datayazoklistrow)
                                    rcomm1.CommandText = "UPDATE FATFIS SET MRKID='" + faturadetayidrakamalindi.ToString + "',POSID='" + drow("ID").ToString + "' WHERE ID='" + faturadetayidrakamalindi.ToString + "'"
                                    rcomm1.ExecuteNonQuery()

                                End If


                                Try
                                    rcomm1.CommandText = "COMMIT TRANSACTION"
                                    rcomm1.ExecuteNonQuery()
                                    RstDataisleLog("COMMIT TRANSACTIONN")
                                Catch
                                    RstDataisleLog("ROLLBACK TRANSACTION ERROR: " + Microsoft.VisualBasic.Err.Description)
                                End Try
                            End If
                            If carikrfsrtf = 1 Then
                                Try
                                    rcomm1.CommandText = "ROLLBACK TRANSACTION"
                                    rcomm1.ExecuteNonQuery()
                                    RstDataisleLog("ROLLBACK TRANSACTION")
                                Catch
                                    RstDataisleLog("ROLLBACK TRANSACTION ERROR: " + Microsoft.VisualBasic.Err.Description)
                                End Try
                            End If
                        End If
                    End If

                    '*********************************************************************************
                    '*********************************************************************************
                Next drow
            Else
                Return False
            End If
            '*************************************
            '*************************************

        Catch
            RstDataisleLog("Fatura:" + Microsoft.VisualBasic.Err.Description)
            Return False
        End Try
        Return True
    End Function

    Public Function faturasiztahsilatfisisle(ByVal kasaadi As String, ByVal data As String) As Boolean
        tumdatareaderkapat()

        Dim dataSet = New DataSet()
        Try
            Dim txtrdr As TextReader = New StringReader(data)
            dataSet.ReadXml(txtrdr)

        Catch
            dataSet = Nothing
            RstDataisleLog(kasaadi + ":" + "1-Faturasız Tahsilatlar Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
            Return False
        End Try


        If sqlbaglantikontrol() = False Then
            RstDataisleLog(kasaadi + ":" + "2-Faturasız Tahsilatlar Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
            Return False
        End If

        Dim kaytoycontrol As Integer = 0
        Dim faturaidrakamalindi As String = ""
        Dim faturadetayidrakamalindi As String = ""
        Dim carikrfsrtf As Integer = 0

        rcomm1.Connection = rgcon
        Try

            If dataSet.Tables.Contains("TAHSILATFATURASIZ") = True Then
                If dataSet.Tables("TAHSILATFATURASIZ").Rows.Count = 0 Then
                    Return False
                End If
                Dim myDataRow() As DataRow = dataSet.Tables("TAHSILATFATURASIZ").Select("")
                Dim drow As DataRow
                For Each drow In myDataRow
                    kaytoycontrol = 0
                    rcomm1.CommandText = "SELECT * FROM TAHSILAT  WITH(NOLOCK) WHERE FISNO='" + drow("FISNO").ToString + "' AND POSACK='" + kasaadi + "'"
                    recset = rcomm1.ExecuteReader()
                    While recset.Read
                        kaytoycontrol = 1
                    End While
                    recset.Close()
                    If kaytoycontrol = 1 Then
                        RstDataisleLog(kasaadi + ":" + drow("FISNO").ToString + " Numaralı Faturasız Tahsilat Rpos Veritabanında Zaten Var")
                        carikrfsrtf = 1
                    Else
                        Thread.Sleep(100)
                        Dim fzno As String = ""

                        Try
                            fzno = drow("ZNO").ToString
                        Catch
                        End Try
                        Try
                            rcomm1.CommandText = "INSERT INTO TAHSILAT VALUES(" +
                                                       "'0'," +
                                                       "'" + drow("FIRMNO").ToString + "'," +
                                                       "'" + drow("FISNO").ToString + "'," +
                                                       "'" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                                       "'" + drow("FISTIP").ToString + "'," +
                                                       "'" + drow("TIP").ToString + "'," +
                                                       "'" + drow("ISYR").ToString + "'," +
                                                       "'" + drow("BLM").ToString + "'," +
                                                       "'" + drow("OZKOD").ToString + "'," +
                                                       "'" + drow("YETKOD").ToString + "'," +
                                                       "'" + drow("SATEL").ToString + "'," +
                                                       "'" + drow("CARIREF").ToString + "'," +
                                                       "'" + sqltirnak(drow("CKOD").ToString) + "'," +
                                                       "'" + sqltirnak(drow("UNVAN").ToString) + "'," +
                                                       "'" + drow("KASAREF").ToString + "'," +
                                                       "'" + drow("KASA").ToString + "'," +
                                                       "'" + drow("KKBANKREF").ToString + "'," +
                                                       "'" + drow("KKHSPREF").ToString + "'," +
                                                       "'" + drow("KKHSP").ToString + "'," +
                                                       "'" + sqltirnak(drow("ACK").ToString) + "'," +
                                                       "'" + Rakamduzelt(drow("TUTAR").ToString) + "'," +
                                                       "'" + Rakamduzelt(drow("DTUTAR").ToString) + "'," +
                                                       "'" + Rakamduzelt(drow("DKUR").ToString) + "'," +
                                                       "'" + drow("FATNO").ToString + "'," +
                                                       "'0'," +
                                                       "'" + drow("LFISNO").ToString + "'," +
                                                       "'" + drow("LFISREF").ToString + "'," +
                                                       "'" + drow("POSREF").ToString + "'," +
                                                       "'" + drow("POSACK").ToString + "'," +
                                                       "'" + drow("GSN").ToString + "'," +
                                                       "'" + Rakamduzelt(drow("NKT").ToString) + "'," +
                                                       "'" + Rakamduzelt(drow("PUSTU").ToString) + "'," +
                                                       "'" + drow("ODMREF").ToString + "'," +
                                                       "'" + drow("ODMKOD").ToString + "'," +
                                                       "'" + fzno + "'," +
                                                       "'" + drow("ODEMEYEREL").ToString + "'," +
                                                       "'" + drow("TRCURR").ToString + "')"

                            rcomm1.ExecuteNonQuery()

                        Catch
                            RstDataisleLog(kasaadi + ":" + "3-Faturasız Tahsilatlar Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                            carikrfsrtf = 1
                        End Try


                    End If
                Next drow
            Else
                Return False
            End If

        Catch
            RstDataisleLog(kasaadi + ":" + "4-Faturasız Tahsilatlar Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
            carikrfsrtf = 1
            Return False
        End Try
        Return True
    End Function


    Public Function Gunsonufisisle(ByVal kasaadi As String, ByVal data As String) As Boolean
        tumdatareaderkapat()
        Dim dataSet = New DataSet()
        Try
            Dim txtrdr As TextReader = New StringReader(data)
            dataSet.ReadXml(txtrdr)
        Catch
            dataSet = Nothing
            Return False
        End Try


        If sqlbaglantikontrol() = False Then
            RstDataisleLog(kasaadi + " " + "GünSonu Aktarımı Yapılırken Sql Bağlanmadı")
            Return False
        End If

        Dim kaytoycontrol As Integer = 0
        Dim faturaidrakamalindi As String = ""
        Dim faturadetayidrakamalindi As String = ""
        Dim carikrfsrtf As Integer = 0

        rcomm1.Connection = rgcon
        Try

            If dataSet.Tables.Contains("GUNSONU") = True Then
                If dataSet.Tables("GUNSONU").Rows.Count = 0 Then
                    Return False
                End If
                Dim myDataRow() As DataRow = dataSet.Tables("GUNSONU").Select("")
                Dim drow As DataRow
                For Each drow In myDataRow
                    kaytoycontrol = 0
                    rcomm1.CommandText = "SELECT * FROM GUNSONU  WITH(NOLOCK) WHERE EID='" + drow("ID").ToString + "' AND POSACK='" + kasaadi + "'"
                    recset = rcomm1.ExecuteReader()
                    While recset.Read
                        kaytoycontrol = 1
                    End While
                    recset.Close()
                    If kaytoycontrol = 1 Then
                        RstDataisleLog(kasaadi + ": EID=" + drow("ID").ToString + " " + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + " Tarihli GünSonu Rpos Veritabanında Zaten Var")
                        carikrfsrtf = 1
                    Else
                        Try
                            rcomm1.CommandText = "INSERT INTO GUNSONU VALUES(" +
                                "'1'," +
                                "'" + drow("FIRMNO").ToString + "'," +
                                "'" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                "'" + drow("ISYR").ToString + "'," +
                                "'" + drow("BLM").ToString + "'," +
                                "'" + drow("SATELREF").ToString + "'," +
                                "'" + drow("SATEL").ToString + "'," +
                                "'" + drow("POSREF").ToString + "'," +
                                "'" + drow("POSACK").ToString + "'," +
                                "'" + drow("BANK1").ToString + "'," +
                                "'" + Rakamduzelt(drow("BANK1TOP").ToString) + "'," +
                                "'" + drow("BANK2").ToString + "'," +
                                "'" + Rakamduzelt(drow("BANK2TOP").ToString) + "'," +
                                "'" + drow("BANK3").ToString + "'," +
                                "'" + Rakamduzelt(drow("BANK3TOP").ToString) + "'," +
                                "'" + Rakamduzelt(drow("BANKTOP").ToString) + "'," +
                                "'" + Rakamduzelt(drow("BANKFILITOP").ToString) + "'," +
                                "'" + drow("KASAREF").ToString + "'," +
                                "'" + drow("KASA").ToString + "'," +
                                "'" + Rakamduzelt(drow("NAKITATUT").ToString) + "'," +
                                "'" + Rakamduzelt(drow("NAKITGTUT").ToString) + "'," +
                                "'" + Rakamduzelt(drow("NAKITCTUT").ToString) + "'," +
                                "'" + Rakamduzelt(drow("NAKITTOP").ToString) + "'," +
                                "'" + Rakamduzelt(drow("NAKITSATUT").ToString) + "'," +
                                "'" + Rakamduzelt(drow("NAKITFILITOP").ToString) + "'," +
                                "'" + drow("ID").ToString + "'); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"
                            Dim yenigunsonuid As String = ""
                            recset = rcomm1.ExecuteReader()
                            While recset.Read
                                yenigunsonuid = recset("SCOPE_ID_COLUMN").ToString
                            End While
                            recset.Close()
                            rcomm1.CommandText = "UPDATE TAHSILAT SET GSN='" + yenigunsonuid + "' WHERE GSN='" + drow("ID").ToString + "'"
                            rcomm1.ExecuteNonQuery()

                        Catch
                            RstDataisleLog(kasaadi + ":" + "GünSonu Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                            carikrfsrtf = 1
                        End Try


                    End If
                Next drow
            Else
                Return False
            End If

        Catch
            RstDataisleLog(kasaadi + ":" + "GünSonu Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
            carikrfsrtf = 1
            Return False
        End Try
        Return True
    End Function


    Public Function Degisimfisisle(ByVal kasaadi As String, ByVal data As String) As Boolean
        tumdatareaderkapat()
        Dim dataSet = New DataSet()
        Try
            Dim txtrdr As TextReader = New StringReader(data)
            dataSet.ReadXml(txtrdr)


        Catch
            dataSet = Nothing
            Return False
        End Try


        If sqlbaglantikontrol() = False Then
            RstDataisleLog(kasaadi + " " + "Değişim Aktarımı Yapılırken Sql Bağlanmadı")
            Return False
        End If

        Dim kaytoycontrol As Integer = 0
        Dim faturaidrakamalindi As String = ""
        Dim faturadetayidrakamalindi As String = ""
        Dim carikrfsrtf As Integer = 0

        rcomm1.Connection = rgcon
        Try

            If dataSet.Tables.Contains("DEGISIM") = True Then
                If dataSet.Tables("DEGISIM").Rows.Count = 0 Then
                    Return False
                End If
                Dim myDataRow() As DataRow = dataSet.Tables("DEGISIM").Select("")
                Dim drow As DataRow
                For Each drow In myDataRow
                    kaytoycontrol = 0
                    rcomm1.CommandText = "SELECT * FROM DEGISIM WHERE FISNO='" + drow("FISNO").ToString + "'"
                    recset = rcomm1.ExecuteReader()
                    While recset.Read
                        kaytoycontrol = 1
                    End While
                    recset.Close()
                    If kaytoycontrol = 1 Then
                        RstDataisleLog(kasaadi + ": FISNO=" + drow("FISNO").ToString + "  Nolu Değişim Fişno Rpos Veritabanında Zaten Var")
                        carikrfsrtf = 1
                    Else
                        Try
                            rcomm1.CommandText = "INSERT INTO DEGISIM VALUES(" +
                                "'" + drow("FISNO").ToString + "'," +
                                "'" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                "'0'," +
                                "'" + drow("FIS_TARIH").ToString + "'," +
                                "'" + drow("FIS_FISNO").ToString + "'," +
                                "'" + drow("MREF").ToString + "'," +
                                "'" + drow("BARKOD").ToString + "'," +
                                "'" + drow("MKOD").ToString + "'," +
                                "'" + drow("MACK").ToString + "'," +
                                "'" + Rakamduzelt(drow("MIKTAR").ToString) + "'," +
                                "'" + drow("BIRIM").ToString + "'," +
                                "'" + Rakamduzelt(drow("KDV").ToString) + "'," +
                                "'" + Rakamduzelt(drow("FIYAT").ToString) + "'," +
                                "'" + drow("BREF").ToString + "'," +
                                "'" + drow("FACT1").ToString + "'," +
                                "'" + drow("FACT2").ToString + "'," +
                                "'" + drow("MREF_2").ToString + "'," +
                                "'" + drow("BARKOD_2").ToString + "'," +
                                "'" + drow("MKOD_2").ToString + "'," +
                                "'" + drow("MACK_2").ToString + "'," +
                                "'" + Rakamduzelt(drow("MIKTAR_2").ToString) + "'," +
                                "'" + drow("BIRIM_2").ToString + "'," +
                                "'" + Rakamduzelt(drow("KDV_2").ToString) + "'," +
                                "'" + Rakamduzelt(drow("FIYAT_2").ToString) + "'," +
                                "'" + drow("BREF_2").ToString + "'," +
                                "'" + Rakamduzelt(drow("FACT1_2").ToString) + "'," +
                                "'" + Rakamduzelt(drow("FACT2_2").ToString) + "'," +
                                "'" + drow("ISYR").ToString + "'," +
                                "'" + drow("BLM").ToString + "'," +
                                "'" + drow("FBR").ToString + "'," +
                                "'" + drow("AMBAR").ToString + "'); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"

                            Dim yeniid As String = ""
                            recset = rcomm1.ExecuteReader()
                            While recset.Read
                                yeniid = recset("SCOPE_ID_COLUMN").ToString
                            End While
                            recset.Close()

                        Catch
                            RstDataisleLog(kasaadi + ":" + "DEGISIM Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                            carikrfsrtf = 1
                        End Try


                    End If
                Next drow
            Else
                Return False
            End If

        Catch
            RstDataisleLog(kasaadi + ":" + "DEGISIM Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
            carikrfsrtf = 1
            Return False
        End Try
        Return True
    End Function

    Sub RstDataisleLog(hatatex As String)


        'YAZIŞLAR Directory Kontrol ediliyor
        If System.IO.Directory.Exists(ApplicationPath() + "\ServisLog") = False Then
            System.IO.Directory.CreateDirectory(ApplicationPath() + "\ServisLog")
        End If

        Try

            Dim dosya As New System.IO.FileInfo(ApplicationPath() + "\ServisLog\RstDataisleLog.txt")
            If (dosya.Length >= 5000000000) Then
                System.IO.File.WriteAllText(ApplicationPath() + "\ServisLog\RstDataisleLog.txt", "")
            End If
        Catch : End Try


        Try
            IO.File.AppendAllText(ApplicationPath() + "\ServisLog\RstDataisleLog.txt", Now + ":|  " + hatatex + vbNewLine)
        Catch : End Try

    End Sub

    Function logisle(ByVal kasaadi As String, ByVal data As String) As Boolean
        tumdatareaderkapat()
        Dim dataSet = New DataSet()
        Try
            Dim txtrdr As TextReader = New StringReader(data)
            dataSet.ReadXml(txtrdr)
        Catch
            dataSet = Nothing
            Return False
        End Try
        Dim kaytoycontrol As Integer = 0
        Dim recordekleyinsert As Integer = 0
        rcomm1.Connection = rgcon
        Try
            If dataSet.Tables.Contains("LOG") Then
                Dim myDataRow() = dataSet.Tables("LOG").Select("")
                For Each drow As DataRow In myDataRow
                    recordekleyinsert = 0
                    rcomm1.CommandText = "SELECT ID FROM LOG WHERE TIP='" + drow("TIP").ToString + "' AND DRM='" + drow("DRM").ToString + "' AND KULREF='" + drow("KULREF").ToString +
                    "' AND POSREF='" + drow("POSREF").ToString + "' AND FISNO='" + drow("FISNO").ToString +
                        "' AND TARIH='" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "' AND MREF='" + drow("MREF").ToString + "'"
                    recset = rcomm1.ExecuteReader()
                    While recset.Read
                        recordekleyinsert = 1

                    End While
                    recset.Close()
                    If recordekleyinsert = 0 Then
                        rcomm1.CommandText = "INSERT INTO LOG VALUES(" +
                        "'" + drow("TIP").ToString + "'," +
                        "'" + drow("DRM").ToString + "'," +
                        "'" + drow("KULREF").ToString + "'," +
                        "'" + drow("KUL").ToString + "'," +
                        "'" + drow("POSREF").ToString + "'," +
                        "'" + drow("POS").ToString + "'," +
                        "'" + drow("FISNO").ToString + "'," +
                        "'" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                        "'" + drow("MREF").ToString + "'," +
                        "'" + drow("MKOD").ToString + "'," +
                        "'" + drow("MACK").ToString + "'," +
                        "'" + drow("ISTIP").ToString + "'," +
                        "'" + rakamvn(drow("TUTAR").ToString) + "')"
                        rcomm1.ExecuteNonQuery()
                    End If
                Next drow
                RstDataisleLog("Log Kayıtları İşlendi")
                Return True
            End If
        Catch ex As Exception
            RstDataisleLog("Log Kayıt Hatası: " + ex.Message + vbNewLine + ex.Source)
            logkayitdurum = ""
            tumdatareaderkapat()
            Return False
        End Try
        Return True
    End Function

End Class
