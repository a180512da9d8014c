Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.IO

Public Class RstDataisleClass

    Implements IDisposable
    ''' <summary>
    ''' The one command object every query in this class runs through. Each operation clears its
    ''' parameter list and reassigns its CommandText before use. Because of this, parametre always
    ''' numbers its placeholders from the current count on this command.
    ''' </summary>
    Dim rcomm1 As New SqlCommand
    Dim rcomm2 As New SqlCommand
    Dim rcomm3 As New SqlCommand
    Dim transaction As SqlTransaction
    Dim rtransaction As SqlTransaction
    ''' <summary>
    ''' Connection that all shown queries use. databasebaglan closes it, rebuilds its connection
    ''' string and reopens it, so each Start-style entry point works on a fresh session. That
    ''' session also carries the dmy date format and the text-level transactions opened in fisisle
    ''' and Gunsonufisisle.
    ''' </summary>
    Dim rgcon As New SqlConnection
    ''' <summary>
    ''' Shared reader field. A connection without multiple active result sets can hold only one open
    ''' reader. Every method therefore closes recset before the next command on rgcon, and each
    ''' entry point calls tumdatareaderkapat first in case an earlier call left it open after an
    ''' error.
    ''' </summary>
    Dim recset As SqlDataReader
    Dim RDcon As New SqlConnection
    ''' <summary>
    ''' Maps each incoming invoice ID (ESKIID) to the ID it has in the database (YENIID). Start
    ''' rebuilds the columns and empties it. fisisle adds a row both for invoices found already
    ''' stored and for invoices inserted and committed in this run. It is public so the caller can
    ''' read the result after Start returns.
    ''' </summary>
    Public datayazoklist As New DataTable
    ''' <summary>
    ''' Holds the mapping row that was added last. The commit step uses it to remove that same row
    ''' from datayazoklist again when COMMIT fails.
    ''' </summary>
    Dim datayazoklistrow As DataRow
    ''' <summary>
    ''' Public status text. In the shown code it is only reset to empty, by the error path of
    ''' logisle.
    ''' </summary>
    Public logkayitdurum As String = ""
    'IDisposable
    Private disposedValue As Boolean ' Dazla fazlalık algılamak için
    ' IDisposable 
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposedValue guard makes repeated Dispose calls harmless: the cleanup runs once,
        ' and later calls only set the flag again.
        If Not Me.disposedValue Then
            If disposing Then
                ' Connections are closed before the objects are disposed. connectionkapat swallows
                ' close errors, so the Dispose calls below still run if a close throws.
                connectionkapat()
                rcomm1.Dispose()
                rgcon.Dispose()
                RDcon.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Kullanacak bir Dispose işlemi bu kod Dazla tarafından eklendi
    Public Sub Dispose() Implements IDisposable.Dispose
        ' bu kodu değiştirmeyin. Temizleme kodunuzu yukarıdaki Dispose(ByVal disposing As Boolean) içine yerleştirin. 
        Dispose(True)
        ' SuppressFinalize is called and then a full garbage collection is forced, so each Dispose
        ' also pays the cost of a collection.
        GC.SuppressFinalize(Me)
        GC.Collect()
    End Sub
    'IDisposable
    Sub connectionkapat()

        ' Each Close sits in its own Try. A failure closing rgcon then cannot stop RDcon from
        ' being closed, and neither failure reaches the caller.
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
        ' On Error Resume Next hides the exception when recset is still Nothing, which happens
        ' before the first query of the object's life. The method can therefore be called at any
        ' time without a check.
        On Error Resume Next
        recset.Close()
    End Sub
    Public Function databasebaglan() As Boolean
        ' Closes first so a connection still open from an earlier run is not reused; the
        ' connection string can only be changed on a closed connection. The string is built from
        ' server, database, user and password values that live outside this class.
        connectionkapat()
        Try
            ' Connection tekrar aktif ediliyor.
            rgcon.ConnectionString = "Server=" + Sqlserver + ";Database=" + RSqldatabase + ";User ID=" + SqlKullanıcı + ";Password=" + SqlSifre
            rgcon.Open()
            If (rgcon.State = ConnectionState.Open) Then
                ' Rpos Commandlar Belirleniyor.
                rcomm1.Connection = rgcon
                rcomm1.Parameters.Clear()
                ' Sets the session date order to day-month-year. Every date later written as a
                ' quoted literal in "dd.MM.yyyy HH:mm" form is then read day-first by the server.
                ' Without this line those literals would be read in the login's default order. The
                ' setting lasts only as long as this open connection.
                rcomm1.CommandText = "Set DateFormat dmy"
                rcomm1.ExecuteNonQuery()
                Return True
            End If
            Return False
        Catch
            ' Any failure while opening or setting the date format yields False rather than an
            ' exception. Callers see only the Boolean, and the reason is not logged here.
            Return False
        End Try
    End Function

    ''********************************************************************************************

    Public Function Start(ByVal kasaadi As String, ByVal data As String) As Boolean

        ' Start is the entry point for sales receipts. It closes any leftover reader, rebuilds
        ' datayazoklist as an empty DATAYAZ table with two text columns, reconnects, then runs
        ' fisisle. A failure while resetting the table is logged with the register name and ends
        ' the call before any database work.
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
            ' When the connection cannot be opened, the call returns before the start marker is
            ' logged or rstyazmavarmi is touched.
            Return False
        End If
        RstDataisleLog("Fisisle  Start****************************************************************************************")
        ' rstyazmavarmi is set to 1 before processing. It is reset to 0 only when fisisle returns
        ' True, so after any failed run it stays 1.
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


    ''' <summary>
    ''' Entry point for payments without an invoice. It closes the reader and reconnects, then hands
    ''' off to faturasiztahsilatfisisle. Unlike Start it neither rebuilds datayazoklist nor writes
    ''' start and end markers to the log.
    ''' </summary>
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

    ''' <summary>
    ''' Entry point for end-of-day records. It has the same reconnect-then-process shape as
    ''' FaturasizTahsilatStart and returns whatever Gunsonufisisle returns, or False if the
    ''' connection fails.
    ''' </summary>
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


    ''' <summary>
    ''' Entry point for exchange records. It reconnects and returns the result of Degisimfisisle, or
    ''' False when the connection cannot be opened.
    ''' </summary>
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

    ''' <summary>
    ''' Turns incoming numeric text into text the SQL statements can embed inside quotes. It
    ''' replaces a decimal comma with a dot, then tests the value as a Double; NaN and infinity
    ''' become "0". For example "12,5" comes back as "12.5". Text that cannot be converted to a
    ''' Double makes the implicit conversion throw, and the catch returns "0".
    ''' </summary>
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
            ' The string is converted implicitly to Double here for both tests. A conversion
            ' failure lands in the catch, not in the NaN branch. Assigning the integer 0 to the
            ' String return value yields "0".
            If Double.IsNaN(Rakamduzelt) Or (Double.IsInfinity(Rakamduzelt)) = True Then
                Rakamduzelt = 0
            End If
        Catch
            Rakamduzelt = "0"
        End Try
    End Function
    ''' <summary>Adds the value to rcomm1 as its next parameter and returns the parameter's name for the SQL text.</summary>
    Function parametre(ByVal deger As String) As String
        ' The name comes from the current parameter count. Right after Parameters.Clear the first
        ' call returns "@p0", the next "@p1", and so on. Every statement must therefore clear
        ' parameters once before it starts building its CommandText, and must call parametre in
        ' the order the placeholders should be numbered.
        parametre = "@p" & rcomm1.Parameters.Count
        rcomm1.Parameters.AddWithValue(parametre, deger)
    End Function
    ''' <summary>
    ''' Imports one batch of receipts from XML. The LOG rows are stored first, then POS send flags
    ''' are updated. Each FATFIS header then either maps to an existing record or is inserted with
    ''' its lines, discounts, serial or lot rows, payments, points and fiscal data inside one
    ''' server-side transaction. Returns False when the XML cannot be read, has no FATFIS table or
    ''' has zero headers.
    ''' </summary>
    Public Function fisisle(ByVal kasaadi As String, ByVal data As String) As Boolean
        tumdatareaderkapat()
        ' The LOG rows are written before the receipts, outside any transaction, and the Boolean
        ' result is not checked. Log entries therefore stay even if the receipts below fail or are
        ' rolled back.
        logisle(kasaadi, data)
        Dim dataSet = New DataSet()
        Try
            ' The same XML is parsed again here after logisle has parsed it. Each table in the
            ' text becomes a DataTable named after its element, which the code below looks up by
            ' name.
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
        ' The lists here are declared once per call, not per header. A detail ID or composite key
        ' seen for one invoice is therefore skipped for every later invoice in the same XML.
        Dim kayitlist1 As New List(Of String)
        Dim kayitlisty1 As New List(Of String)
        rcomm1.Connection = rgcon

        ''Faturaların rds kontrolü için olan kodlar
        Try

            ' Each POSSATISGONDER row sets AKTIF to '0' for its POSREF. Any error here is only
            ' logged, so receipt processing continues whatever happens to these updates.
            If dataSet.Tables.Contains("POSSATISGONDER") Then
                Dim myDataRow() = dataSet.Tables("POSSATISGONDER").Select("")
                For Each drow1 As DataRow In myDataRow
                    rcomm1.Parameters.Clear()
                    rcomm1.CommandText = "UPDATE POSSATISGONDER SET AKTIF='0' Where POSREF=" + parametre(drow1("POSREF").ToString)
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
                ' An empty FATFIS table is treated as a failed batch. A batch with no FATFIS table
                ' at all also returns False, through the Else at the end of this block.
                If dataSet.Tables("FATFIS").Rows.Count = 0 Then
                    Return False

                End If
                Dim myDataRow() = dataSet.Tables("FATFIS").Select("")
                For Each drow As DataRow In myDataRow
                    kaytoycontrol = 0
                    faturadetaycontrol = 0
                    carikrfsrtf = 0
                    rcomm1.Connection = rgcon
                    rcomm1.Parameters.Clear()
                    ' Looks for a header with the same FISNO and POS and DRM above zero. If
                    ' several match, the While loop leaves faturaidrakamalindi holding the ID of
                    ' the last row read.
                    rcomm1.CommandText = "SELECT * FROM FATFIS WHERE FISNO=" + parametre(drow("FISNO").ToString) + " AND POS=" + parametre(drow("POS").ToString) + " AND DRM>0"
                    recset = rcomm1.ExecuteReader()
                    While recset.Read
                        kaytoycontrol = 1
                        faturaidrakamalindi = recset("ID").ToString
                    End While
                    recset.Close()
                    ' Three outcomes follow. An existing header with detail lines counts as
                    ' already imported and is mapped to its stored ID. An existing header with no
                    ' lines is deleted and is not reinserted in this call. A new header is
                    ' imported, unless its FISNO contains "beklemede" in any letter case.
                    If kaytoycontrol = 1 Then
                        rcomm1.Connection = rgcon
                        rcomm1.Parameters.Clear()
                        rcomm1.CommandText = "SELECT * FROM FATDETAY WHERE FATFISREF='" + faturaidrakamalindi + "'"
                        recset = rcomm1.ExecuteReader()
                        While recset.Read
                            faturadetaycontrol = 1

                        End While
                        recset.Close()
                        ' A header without lines is removed and nothing is added to datayazoklist.
                        ' The caller therefore gets no mapping for it in this run. It can only be
                        ' imported by a later call, once the DRM lookup no longer finds it.
                        If faturadetaycontrol = 0 Then
                            RstDataisleLog(kasaadi + ":" + drow("FISNO").ToString + " Numaralı Fatura Satırları Bulunamadı. Fatura Fişi Silindi.")
                            rcomm1.Connection = rgcon
                            rcomm1.Parameters.Clear()
                            rcomm1.CommandText = "DELETE FROM FATFIS WHERE ID='" + faturaidrakamalindi + "'"
                            rcomm1.ExecuteNonQuery()
                        Else
                            RstDataisleLog(kasaadi + ":" + drow("FISNO").ToString + " Numaralı Fatura Fişi Rpos Veritabanında Zaten Var")
                            ' The already-stored case still produces a mapping row, so the caller
                            ' receives old and new IDs for duplicates as well as for fresh
                            ' inserts.
                            datayazoklistrow = datayazoklist.NewRow()
                            datayazoklistrow("ESKIID") = drow("ID").ToString
                            datayazoklistrow("YENIID") = faturaidrakamalindi.ToString
                            datayazoklist.Rows.Add(datayazoklistrow)
                        End If
                    Else
                        'beklemede olan faturaları almamak için
                        If drow("FISNO").ToString.ToLower.IndexOf("beklemede".ToLower) > -1 Then
                            ' The FISNO test is a case-insensitive substring match. Any receipt
                            ' number containing "beklemede" is skipped with only a log line: no
                            ' transaction is begun and no mapping is added.
                            RstDataisleLog(kasaadi + ":" + drow("FISNO").ToString + " Beklemede Olan Fiş Atlandı")

                        Else
                            '*********************************************************************************
                            '*********************************************************************************
                            'Yeni Fatura
                            faturadetayidrakamalindi = ""
                            Dim Fzno As String = ""
                            Try
                                ' Reading ZNO sits in its own Try because the column may be
                                ' missing from the incoming FATFIS table. In that case Fzno stays
                                ' empty and the insert still goes ahead.
                                Fzno = drow("ZNO").ToString
                            Catch
                            End Try

                            Try

                                rcomm1.Parameters.Clear()
                                ' The transaction is begun by SQL text on rgcon, not through a
                                ' SqlTransaction object. It belongs to the connection session, so
                                ' every following statement on rcomm1 is part of it until the
                                ' COMMIT or ROLLBACK sent at the ttc label.
                                rcomm1.CommandText = "SET TRANSACTION ISOLATION LEVEL READ COMMITTED BEGIN TRANSACTION"
                                rcomm1.ExecuteNonQuery()
                                RstDataisleLog("TRANSACTION START")
                            Catch
                                RstDataisleLog("TRANSACTION START: " + Microsoft.VisualBasic.Err.Description)
                                ' If BEGIN itself fails, the flag sends control to ttc, which
                                ' skips the commit and tries a ROLLBACK. The rollback error, if
                                ' any, is only logged.
                                carikrfsrtf = 1
                                GoTo ttc
                            End Try
                            Try
                                Try

                                    rcomm1.Parameters.Clear()
                                    ' Column values are positional, so their order must match the
                                    ' FATFIS table layout exactly. The second value is always '3'.
                                    ' Amounts pass through Rakamduzelt and go in as quoted
                                    ' literals. TARIH is reformatted as day-first text that relies
                                    ' on the dmy setting, and the three fixed values near the end
                                    ' are always '0', '0' and empty.
                                    rcomm1.CommandText = "INSERT INTO FATFIS VALUES(" +
                                    parametre(drow("TIP").ToString) + "," +
                                    "'3'," +
                                    parametre(drow("FIRMNO").ToString) + "," +
                                    parametre(drow("POSREF").ToString) + "," +
                                    parametre(drow("POS").ToString) + "," +
                                    parametre(drow("FISNO").ToString) + "," +
                                    "'" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                    parametre(drow("BELNO").ToString) + "," +
                                    parametre(drow("ISYR").ToString) + "," +
                                    parametre(drow("BLM").ToString) + "," +
                                    parametre(drow("FBR").ToString) + "," +
                                    parametre(drow("AMBAR").ToString) + "," +
                                    parametre(drow("OZKOD").ToString) + "," +
                                    parametre(drow("YETKOD").ToString) + "," +
                                    parametre(drow("SATEL").ToString) + "," +
                                    parametre(drow("SATELREF").ToString) + "," +
                                    parametre(drow("CARIREF").ToString) + "," +
                                    parametre(drow("CKOD").ToString) + "," +
                                    parametre(drow("UNVAN").ToString) + "," +
                                    parametre(drow("ENTEGSET").ToString) + "," +
                                            parametre(drow("LFISREF").ToString) + "," +
                                            parametre(drow("SFISREF").ToString) + "," +
                                            parametre(drow("DH").ToString) + "," +
                                            parametre(drow("PROFILID").ToString) + "," +
                                            parametre(drow("ODMPLREF").ToString) + "," +
                                            parametre(drow("CRINDORAN").ToString) + "," +
                                            parametre(drow("CRINDTIP").ToString) + "," +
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
                                                parametre(drow("LFISNO").ToString) + "," +
                                                parametre(drow("THSTIP").ToString) + "," +
                                                parametre(drow("PSR").ToString) + "," +
                                                parametre(drow("UYEKOD").ToString) + "," +
                                                "'0'," +
                                                "'0'," +
                                                "''," +
                                                parametre(drow("ACK1").ToString) + "," + parametre(drow("ACK2").ToString) + "," + parametre(drow("GUID").ToString) + "," + parametre(drow("TASIYICI").ToString) + "," + parametre(Fzno) + "," + parametre(drow("LSATELREF").ToString) + "); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"

                                    ' The batch ends with SELECT SCOPE_IDENTITY, so the reader
                                    ' returns the identity just created by this insert. That value
                                    ' becomes the new header ID used by every child insert and by
                                    ' the mapping row.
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

                                ' If the insert returned no identity, the invoice is treated as
                                ' failed and rolled back, so no children are written against an
                                ' empty header reference.
                                If faturadetayidrakamalindi = "" Then
                                    carikrfsrtf = 1
                                    GoTo ttc
                                End If

                                ' Şimdi Detaylar işleniyor
                                faturadetayodemeidrakamalindi = ""
                                If dataSet.Tables.Contains("FATDETAY") = True Then
                                    Try
                                        ' Detail rows are matched by the incoming header ID in
                                        ' FATFISREF, not by FISNO. The XML must therefore carry
                                        ' header and detail IDs that link together.
                                        Dim myDataRow1() As DataRow = dataSet.Tables("FATDETAY").Select("FATFISREF ='" + drow("ID").ToString + "'")
                                        Dim drow1 As DataRow
                                        For Each drow1 In myDataRow1

                                            ' A detail ID already handled earlier in this call is
                                            ' skipped. GoTo kpa jumps to the Next at the end of
                                            ' the detail loop, so that detail's discounts and
                                            ' serial or lot rows are skipped as well.
                                            If faturaindirimlerilistesi.Contains(drow1("ID").ToString) Then
                                                GoTo kpa
                                            Else
                                                faturaindirimlerilistesi.Add(drow1("ID").ToString)
                                            End If

                                            rcomm1.Parameters.Clear()
                                            ' The detail row is tied to the new header ID, which
                                            ' is written as a quoted literal. MKOD and MACK go
                                            ' through sqltirnak instead of a parameter, while the
                                            ' rest follow the same parameter-or-Rakamduzelt
                                            ' pattern as the header.
                                            rcomm1.CommandText = "INSERT INTO FATDETAY VALUES(" +
                                            parametre(drow1("TIP").ToString) + "," +
                                            "'" + faturadetayidrakamalindi + "'," +
                                            parametre(drow1("MREF").ToString) + "," +
                                            "'" + sqltirnak(drow1("MKOD").ToString) + "'," +
                                            "'" + sqltirnak(drow1("MACK").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("MIKTAR").ToString) + "'," +
                                            parametre(drow1("BIRIM").ToString) + "," +
                                            parametre(drow1("BREF").ToString) + "," +
                                            parametre(drow1("BSETREF").ToString) + "," +
                                            "'" + Rakamduzelt(drow1("FACT1").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("FACT2").ToString) + "'," +
                                            parametre(drow1("AMBAR").ToString) + "," +
                                            "'" + Rakamduzelt(drow1("BRFIYAT").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("DBRFIYAT").ToString) + "'," +
                                            parametre(drow1("DNO").ToString) + "," +
                                            "'" + Rakamduzelt(drow1("DKUR").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("KDV").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("KDVDHL").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("TUTAR").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("DTUTAR").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("KDVTUTAR").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("MATRAH").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("NETTUTAR").ToString) + "'," +
                                            "'" + Rakamduzelt(drow1("TOPIND").ToString) + "'," +
                                            parametre(drow1("IZLEME").ToString) + "," +
                                            parametre(drow1("LFISREF").ToString) + "," +
                                            parametre(drow1("KREF").ToString) + "," +
                                            parametre(drow1("KTUR").ToString) + "," +
                                            "'" + Rakamduzelt(drow1("ORJBRFIYAT").ToString) + "'," +
                                            parametre(drow1("MANFLAG").ToString) + "," +
                                            parametre(drow1("LINEACK").ToString) + "," +
                                            parametre(drow1("VARYANTREF").ToString) + "," +
                                            parametre(drow1("VARYANTKOD").ToString) + "," +
                                            parametre(drow1("VARYANTACK").ToString) + "," +
                                            parametre(drow1("LINETYPE").ToString) + "," +
                                            parametre(drow1("PREVLINEREF").ToString) + "," +
                                            parametre(drow1("PREVLINENO").ToString) + "," +
                                            parametre(drow1("KAMPANYA_REF_NO").ToString) + "," +
                                            parametre(drow1("ALTSTOK_REF").ToString) + "," +
                                            parametre(drow1("ANASTOK_REF").ToString) + "," +
                                            parametre(drow1("ORDTRANSREF").ToString) + "," +
                                            parametre(drow1("ORDFICHEREF").ToString) + "," +
                                            parametre(drow1("BEDAVA").ToString) + "," +
                                            parametre(drow1("LOCTRACKING").ToString) + "); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"

                                            recset = rcomm1.ExecuteReader()
                                            While recset.Read
                                                faturadetayodemeidrakamalindi = recset("SCOPE_ID_COLUMN").ToString
                                            End While
                                            recset.Close()
                                            RstDataisleLog("FATDETAY ADD FATFISREF=" + drow1("FATFISREF").ToString + " OLDREF=" + drow1("ID").ToString + " NEWREF =" + faturadetayodemeidrakamalindi)

                                            ' An empty identity for a detail line rolls back the
                                            ' whole invoice, header and earlier lines included,
                                            ' because they share the open transaction.
                                            If faturadetayodemeidrakamalindi = "" Then
                                                carikrfsrtf = 1
                                                GoTo ttc
                                            End If
                                            ' FATIND Bölümü işleniyor
                                            If dataSet.Tables.Contains("FATIND") = True Then
                                                Try
                                                    ' Line-level discounts are those whose FREF is the
                                                    ' incoming header ID and whose SREF is the incoming
                                                    ' line ID. They are written with both new IDs, so
                                                    ' the link survives the change of keys.
                                                    Dim myDataRow3() As DataRow = dataSet.Tables("FATIND").Select("FREF ='" + drow("ID").ToString + "' AND SREF ='" + drow1("ID").ToString + "'")
                                                    Dim drow3 As DataRow
                                                    For Each drow3 In myDataRow3
                                                        ' The duplicate key is seven fields joined with no
                                                        ' separator. A discount row with the same FREF,
                                                        ' SREF, TIP, SIRA, ITIP, IORN and ITUT as one
                                                        ' already written in this call is skipped.
                                                        If faturaindirimlerisatirliistesi.Contains(drow3("FREF").ToString + drow3("SREF").ToString + drow3("TIP").ToString + drow3("SIRA").ToString + drow3("ITIP").ToString + drow3("IORN").ToString + drow3("ITUT").ToString) Then
                                                            GoTo kpa2
                                                        Else
                                                            faturaindirimlerisatirliistesi.Add((drow3("FREF").ToString + drow3("SREF").ToString + drow3("TIP").ToString + drow3("SIRA").ToString + drow3("ITIP").ToString + drow3("IORN").ToString + drow3("ITUT").ToString))
                                                        End If
                                                        rcomm1.Parameters.Clear()
                                                        rcomm1.CommandText = "INSERT INTO FATIND VALUES" +
                                                "('" + faturadetayidrakamalindi + "'," +
                                                "'" + faturadetayodemeidrakamalindi + "'," +
                                                parametre(drow3("TIP").ToString) + "," +
                                                parametre(drow3("SIRA").ToString) + "," +
                                                parametre(drow3("ITIP").ToString) + "," +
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
                                                    ' Serial and lot rows are matched by incoming header
                                                    ' ID in FISREF and incoming line ID in LINEREF, then
                                                    ' written with the new header and line IDs. A
                                                    ' failure in any of them rolls back the whole
                                                    ' invoice.
                                                    Dim myDataRow4() As DataRow = dataSet.Tables("FATSERILOT").Select("FISREF ='" + drow("ID").ToString + "' AND LINEREF ='" + drow1("ID").ToString + "'")
                                                    Dim drow4 As DataRow
                                                    For Each drow4 In myDataRow4
                                                        ' The skip key joins FISREF, LINEREF, TUR, KOD and
                                                        ' MIKTAR, with MIKTAR appended twice, so two rows
                                                        ' differing only in ACK or later fields count as
                                                        ' one.
                                                        If serilot.Contains(drow4("FISREF").ToString + drow4("LINEREF").ToString + drow4("TUR").ToString + drow4("KOD").ToString + drow4("MIKTAR").ToString + drow4("MIKTAR").ToString) Then
                                                            GoTo br3
                                                        Else
                                                            serilot.Add(drow4("FISREF").ToString + drow4("LINEREF").ToString + drow4("TUR").ToString + drow4("KOD").ToString + drow4("MIKTAR").ToString + drow4("MIKTAR").ToString)
                                                        End If
                                                        rcomm1.Parameters.Clear()
                                                        ' SONKULTAR is parsed and written as a day-only
                                                        ' literal in dd.MM.yyyy form. A value that
                                                        ' Date.Parse rejects throws into the catch below and
                                                        ' rolls back the invoice.
                                                        rcomm1.CommandText = "INSERT INTO FATSERILOT VALUES(" +
                                                parametre(drow4("TUR").ToString) + "," +
                                                "'" + sqltirnak(drow4("KOD").ToString) + "'," +
                                                "'" + sqltirnak(drow4("ACK").ToString) + "'," +
                                                "'" + Rakamduzelt(drow4("MIKTAR").ToString) + "'," +
                                                "'" + faturadetayidrakamalindi + "'," +
                                                "'" + faturadetayodemeidrakamalindi + "'," +
                                                parametre(drow4("SLTIP").ToString) + "," +
                                                parametre(drow4("MREF").ToString) + "," +
                                                parametre(drow4("SLREF").ToString) + "," +
                                                parametre(drow4("INTRANSREF").ToString) + "," +
                                                parametre(drow4("INSLTRANSREF").ToString) + "," +
                                                "'" + Date.Parse(drow4("SONKULTAR").ToString.ToString).ToString("dd.MM.yyyy") + "'," +
                                                parametre(drow4("LOCREF").ToString) + "," +
                                                parametre(drow4("LOCCODE").ToString) + ")"
                                                        rcomm1.ExecuteNonQuery()
br3:
                                                    Next drow4
                                                Catch
                                                    carikrfsrtf = 1
                                                    RstDataisleLog("FATSERILOT Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                                    GoTo ttc
                                                End Try

                                            End If
' Target of the duplicate-detail jump. Placing the label just before Next moves the loop on to the
' following detail row.
kpa:
                                        Next drow1
                                    Catch
                                        carikrfsrtf = 1
                                        RstDataisleLog("FATDETAY Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                        GoTo ttc
                                    End Try

                                    If dataSet.Tables.Contains("FATIND") = True Then
                                        Try
                                            ' Discounts whose SREF is '0' belong to the whole
                                            ' invoice, not to a line. They are written with the
                                            ' new header ID and a line reference of '0' and use
                                            ' their own skip list, beden.
                                            Dim myDataRow1() As DataRow = dataSet.Tables("FATIND").Select("FREF ='" + drow("ID").ToString + "' AND SREF ='0'")
                                            Dim drow1 As DataRow
                                            For Each drow1 In myDataRow1
                                                If beden.Contains(drow1("FREF").ToString + drow1("SREF").ToString + drow1("TIP").ToString + drow1("SIRA").ToString + drow1("ITIP").ToString + drow1("IORN").ToString + drow1("ITUT").ToString) Then
                                                    GoTo br4
                                                Else
                                                    beden.Add(drow1("FREF").ToString + drow1("SREF").ToString + drow1("TIP").ToString + drow1("SIRA").ToString + drow1("ITIP").ToString + drow1("IORN").ToString + drow1("ITUT").ToString)
                                                End If
                                                rcomm1.Parameters.Clear()
                                                rcomm1.CommandText = "INSERT INTO FATIND VALUES" +
                                                        "('" + faturadetayidrakamalindi + "'," +
                                                        "'0'," +
                                                        parametre(drow1("TIP").ToString) + "," +
                                                        parametre(drow1("SIRA").ToString) + "," +
                                                        parametre(drow1("ITIP").ToString) + "," +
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
                                ' Payments run after a 100 millisecond pause and only for rows
                                ' whose FATREF equals the incoming header ID. They are written
                                ' inside the same transaction, so a payment failure also undoes
                                ' the invoice.
                                If dataSet.Tables.Contains("TAHSILAT") = True Then
                                    Try
                                        Dim myDataRow1() As DataRow = dataSet.Tables("TAHSILAT").Select("FATREF ='" + drow("ID").ToString + "'")
                                        Dim drow1 As DataRow
                                        For Each drow1 In myDataRow1
                                            ' The skip key joins ID, FISNO, FISTIP, TIP and
                                            ' FATREF. The same payment appearing twice in the XML
                                            ' is therefore written once.
                                            If kayitlist1.Contains(drow1("ID").ToString + drow1("FISNO").ToString + drow1("FISTIP").ToString + drow1("TIP").ToString + drow1("FATREF").ToString) Then
                                                GoTo br5
                                            Else
                                                kayitlist1.Add(drow1("ID").ToString + drow1("FISNO").ToString + drow1("FISTIP").ToString + drow1("TIP").ToString + drow1("FATREF").ToString)
                                            End If

                                            Dim tahsilatzno As String = ""
                                            Try
                                                ' As with the header, ZNO is optional for payments:
                                                ' a missing column leaves tahsilatzno empty instead
                                                ' of failing the insert.
                                                tahsilatzno = drow1("ZNO").ToString
                                            Catch
                                            End Try

                                            rcomm1.Parameters.Clear()
                                            ' The first value is always '0'. The FATREF position
                                            ' receives the new header ID, replacing the incoming
                                            ' one, which ties the payment to the stored invoice.
                                            rcomm1.CommandText = "INSERT INTO TAHSILAT VALUES(" +
                                                    "'0'," +
                                                    parametre(drow1("FIRMNO").ToString) + "," +
                                                    parametre(drow1("FISNO").ToString) + "," +
                                                    "'" + Date.Parse(drow1("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                                    parametre(drow1("FISTIP").ToString) + "," +
                                                    parametre(drow1("TIP").ToString) + "," +
                                                    parametre(drow1("ISYR").ToString) + "," +
                                                    parametre(drow1("BLM").ToString) + "," +
                                                    parametre(drow1("OZKOD").ToString) + "," +
                                                    parametre(drow1("YETKOD").ToString) + "," +
                                                    parametre(drow1("SATEL").ToString) + "," +
                                                    parametre(drow1("CARIREF").ToString) + "," +
                                                    "'" + sqltirnak(drow1("CKOD").ToString) + "'," +
                                                    "'" + sqltirnak(drow1("UNVAN").ToString) + "'," +
                                                    parametre(drow1("KASAREF").ToString) + "," +
                                                    parametre(drow1("KASA").ToString) + "," +
                                                    parametre(drow1("KKBANKREF").ToString) + "," +
                                                    parametre(drow1("KKHSPREF").ToString) + "," +
                                                    parametre(drow1("KKHSP").ToString) + "," +
                                                    "'" + sqltirnak(drow1("ACK").ToString) + "'," +
                                                    "'" + Rakamduzelt(drow1("TUTAR").ToString) + "'," +
                                                    "'" + Rakamduzelt(drow1("DTUTAR").ToString) + "'," +
                                                    "'" + Rakamduzelt(drow1("DKUR").ToString) + "'," +
                                                    parametre(drow1("FATNO").ToString) + "," +
                                                    "'" + faturadetayidrakamalindi + "'," +
                                                    parametre(drow1("LFISNO").ToString) + "," +
                                                    parametre(drow1("LFISREF").ToString) + "," +
                                                    parametre(drow1("POSREF").ToString) + "," +
                                                    parametre(drow1("POSACK").ToString) + "," +
                                                    parametre(drow1("GSN").ToString) + "," +
                                                    "'" + Rakamduzelt(drow1("NKT").ToString) + "'," +
                                                    "'" + Rakamduzelt(drow1("PUSTU").ToString) + "'," +
                                                    parametre(drow1("ODMREF").ToString) + "," +
                                                    parametre(drow1("ODMKOD").ToString) + "," +
                                                    parametre(tahsilatzno) + "," +
                                                    parametre(drow1("ODEMEYEREL").ToString) + "," +
                                                    parametre(drow1("TRCURR").ToString) + "); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"

                                            ' The identity returned for the payment is used only
                                            ' in the log line; nothing else refers to it.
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
                                        ' Loyalty point rows for this invoice get the new header
                                        ' ID, a fixed '1' and two dates reformatted day-first.
                                        Dim myDataRow1() As DataRow = dataSet.Tables("PUAN").Select("FATREF ='" + drow("ID").ToString + "'")
                                        Dim drow1 As DataRow
                                        For Each drow1 In myDataRow1
                                            rcomm1.Parameters.Clear()
                                            rcomm1.CommandText = "INSERT INTO PUAN VALUES(" +
                                                    parametre(drow1("TIP").ToString) + "," +
                                                    "'" + faturadetayidrakamalindi + "'," +
                                                    parametre(drow1("UMKODU").ToString) + "," +
                                                    "'" + Rakamduzelt(drow1("PUAN").ToString) + "'," +
                                                    "'" + Rakamduzelt(drow1("PTUTAR").ToString) + "'," +
                                                    "'1'," +
                                                    "'" + Date.Parse(drow1("PHTARIH1").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                                    "'" + Date.Parse(drow1("PHTARIH2").ToString).ToString("dd.MM.yyyy HH:mm") + "')"
                                            rcomm1.ExecuteNonQuery()

                                        Next drow1
                                    Catch
                                        ' Unlike the sections above, a points error is only
                                        ' logged. The flag stays 0, so the invoice still commits
                                        ' without the rows that failed.
                                        RstDataisleLog("3-Puan Fişi Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                    End Try
                                End If


                                '*****************************
                                ' OKCDATA Bölümü işleniyor

                                ' OKCDATA  *************************************************************
                                If dataSet.Tables.Contains("OKCDATA") = True Then
                                    Try
                                        ' Fiscal device rows for this invoice are written with
                                        ' every field placed directly inside quotes, with no
                                        ' parametre or sqltirnak. Only TARIH and TUTAR are
                                        ' reformatted first.
                                        Dim myDataRow1() As DataRow = dataSet.Tables("OKCDATA").Select("FATREF ='" + drow("ID").ToString + "'")
                                        Dim drow1 As DataRow
                                        For Each drow1 In myDataRow1
                                            rcomm1.Parameters.Clear()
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
                                        ' A fiscal data error is also only logged and does not
                                        ' block the commit.
                                        RstDataisleLog("3-OKCDATA Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                    End Try
                                End If
                            Catch
                                ' Catches anything thrown in this invoice's processing that the
                                ' inner handlers did not catch, such as a TARIH value Date.Parse
                                ' rejects. It marks the invoice for rollback.
                                RstDataisleLog(drow("FISNO").ToString + " Fatura Numaralı Fatura Fişi Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                                carikrfsrtf = 1
                            End Try

                            '*********************************************************************************
ttc:
                            ' Reached by normal fall-through and by every GoTo ttc. With the flag
                            ' at 0 and a new header ID present, the mapping row is added and the
                            ' header is updated before COMMIT, so both updates are covered by it.
                            If carikrfsrtf = 0 Then
                                If faturadetayidrakamalindi.ToString <> "" Then

                                    RstDataisleLog(drow("FISNO").ToString + " Numaralı Fatura Alındı.")
                                    RstDataisleLog(kasaadi + " Numaralı Kasa Tarafından Gönderildi.")
                                    datayazoklistrow = datayazoklist.NewRow()
                                    datayazoklistrow("ESKIID") = drow("ID").ToString
                                    datayazoklistrow("YENIID") = faturadetayidrakamalindi.ToString
                                    datayazoklist.Rows.Add(datayazoklistrow)
                                    rcomm1.Parameters.Clear()
                                    ' MRKID is set to the header's own new ID and POSID to the
                                    ' incoming ID. The stored header then carries the ID it had in
                                    ' the sending system.
                                    rcomm1.CommandText = "UPDATE FATFIS SET MRKID='" + faturadetayidrakamalindi + "',POSID=" + parametre(drow("ID").ToString) + " WHERE ID='" + faturadetayidrakamalindi + "'"
                                    rcomm1.ExecuteNonQuery()

                                End If


                                Try
                                    rcomm1.Parameters.Clear()
                                    rcomm1.CommandText = "COMMIT TRANSACTION"
                                    rcomm1.ExecuteNonQuery()
                                    RstDataisleLog("COMMIT TRANSACTIONN")
                                Catch
                                    RstDataisleLog("ROLLBACK TRANSACTION ERROR: " + Microsoft.VisualBasic.Err.Description)
                                    ' A failed COMMIT removes the mapping row added just above, so
                                    ' datayazoklist never lists an invoice whose commit failed.
                                    ' Setting the flag then triggers the ROLLBACK step.
                                    datayazoklist.Rows.Remove(datayazoklistrow)
                                    carikrfsrtf = 1
                                End Try
                            End If
                            ' The rollback runs for any failure from BEGIN onward. Its own errors
                            ' are only logged, and the loop moves on to the next header either
                            ' way.
                            If carikrfsrtf = 1 Then
                                Try
                                    rcomm1.Parameters.Clear()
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
        ' True means the batch was read and the header loop finished. It does not mean every
        ' invoice was stored: the caller learns which ones were from the datayazoklist rows.
        Return True
    End Function

    ''' <summary>
    ''' Imports payments not tied to an invoice from a TAHSILATFATURASIZ table. Each row is checked
    ''' for a duplicate and inserted on its own, with no transaction. Returns False on unreadable
    ''' XML, a failed connection check, a missing or empty table, or any insert failure.
    ''' </summary>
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


        ' sqlbaglantikontrol is defined outside this class; only its False result is acted on
        ' here, by logging and stopping before any row is read.
        If sqlbaglantikontrol() = False Then
            RstDataisleLog(kasaadi + ":" + "2-Faturasız Tahsilatlar Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
            Return False
        End If

        Dim kaytoycontrol As Integer = 0
        Dim faturaidrakamalindi As String = ""
        Dim faturadetayidrakamalindi As String = ""
        Dim carikrfsrtf As Integer = 0
        Dim kayithatasi As Boolean = False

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
                    rcomm1.Parameters.Clear()
                    ' The duplicate test uses the kasaadi argument for POSACK, not the row's own
                    ' POSACK, with NOLOCK. A payment counts as existing when the same FISNO was
                    ' already stored for the register that sent the call.
                    rcomm1.CommandText = "SELECT * FROM TAHSILAT  WITH(NOLOCK) WHERE FISNO=" + parametre(drow("FISNO").ToString) + " AND POSACK=" + parametre(kasaadi)
                    recset = rcomm1.ExecuteReader()
                    While recset.Read
                        kaytoycontrol = 1
                    End While
                    recset.Close()
                    ' An existing payment is logged and skipped. It does not change the return
                    ' value, so a batch of nothing but duplicates still returns True.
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
                            rcomm1.Parameters.Clear()
                            ' The FATREF position is always '0', which marks the payment as having
                            ' no invoice. The rest of the values follow the same order as the
                            ' invoice payment insert in fisisle.
                            rcomm1.CommandText = "INSERT INTO TAHSILAT VALUES(" +
                                                       "'0'," +
                                                       parametre(drow("FIRMNO").ToString) + "," +
                                                       parametre(drow("FISNO").ToString) + "," +
                                                       "'" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                                       parametre(drow("FISTIP").ToString) + "," +
                                                       parametre(drow("TIP").ToString) + "," +
                                                       parametre(drow("ISYR").ToString) + "," +
                                                       parametre(drow("BLM").ToString) + "," +
                                                       parametre(drow("OZKOD").ToString) + "," +
                                                       parametre(drow("YETKOD").ToString) + "," +
                                                       parametre(drow("SATEL").ToString) + "," +
                                                       parametre(drow("CARIREF").ToString) + "," +
                                                       "'" + sqltirnak(drow("CKOD").ToString) + "'," +
                                                       "'" + sqltirnak(drow("UNVAN").ToString) + "'," +
                                                       parametre(drow("KASAREF").ToString) + "," +
                                                       parametre(drow("KASA").ToString) + "," +
                                                       parametre(drow("KKBANKREF").ToString) + "," +
                                                       parametre(drow("KKHSPREF").ToString) + "," +
                                                       parametre(drow("KKHSP").ToString) + "," +
                                                       "'" + sqltirnak(drow("ACK").ToString) + "'," +
                                                       "'" + Rakamduzelt(drow("TUTAR").ToString) + "'," +
                                                       "'" + Rakamduzelt(drow("DTUTAR").ToString) + "'," +
                                                       "'" + Rakamduzelt(drow("DKUR").ToString) + "'," +
                                                       parametre(drow("FATNO").ToString) + "," +
                                                       "'0'," +
                                                       parametre(drow("LFISNO").ToString) + "," +
                                                       parametre(drow("LFISREF").ToString) + "," +
                                                       parametre(drow("POSREF").ToString) + "," +
                                                       parametre(drow("POSACK").ToString) + "," +
                                                       parametre(drow("GSN").ToString) + "," +
                                                       "'" + Rakamduzelt(drow("NKT").ToString) + "'," +
                                                       "'" + Rakamduzelt(drow("PUSTU").ToString) + "'," +
                                                       parametre(drow("ODMREF").ToString) + "," +
                                                       parametre(drow("ODMKOD").ToString) + "," +
                                                       parametre(fzno) + "," +
                                                       parametre(drow("ODEMEYEREL").ToString) + "," +
                                                       parametre(drow("TRCURR").ToString) + ")"

                            rcomm1.ExecuteNonQuery()

                        Catch
                            RstDataisleLog(kasaadi + ":" + "3-Faturasız Tahsilatlar Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                            carikrfsrtf = 1
                            ' One failed row does not stop the loop. The later rows are still
                            ' attempted, rows already inserted stay stored, and only the final
                            ' result turns False.
                            kayithatasi = True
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
        If kayithatasi Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Imports end-of-day records from a GUNSONU table. Each new record is inserted together with a
    ''' relink of earlier payments in its own text-level transaction. The payments must have been
    ''' stored first, with GSN holding the incoming end-of-day ID, for the relink to find them.
    ''' </summary>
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
        Dim kayithatasi As Boolean = False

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
                    rcomm1.Parameters.Clear()
                    ' The duplicate test matches EID against the incoming ID and POSACK against
                    ' kasaadi, so the same end-of-day ID sent again by the same register is only
                    ' logged.
                    rcomm1.CommandText = "SELECT * FROM GUNSONU  WITH(NOLOCK) WHERE EID=" + parametre(drow("ID").ToString) + " AND POSACK=" + parametre(kasaadi)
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
                            rcomm1.Parameters.Clear()
                            ' BEGIN, the insert, the relink and COMMIT are sent as separate
                            ' statements on rcomm1. The insert and the relink therefore succeed or
                            ' are rolled back together.
                            rcomm1.CommandText = "BEGIN TRANSACTION"
                            rcomm1.ExecuteNonQuery()
                            rcomm1.Parameters.Clear()
                            ' The first value is always '1'. The incoming ID is written again as
                            ' the last value, and SCOPE_IDENTITY returns the new ID for the
                            ' relink.
                            rcomm1.CommandText = "INSERT INTO GUNSONU VALUES(" +
                                "'1'," +
                                parametre(drow("FIRMNO").ToString) + "," +
                                "'" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                parametre(drow("ISYR").ToString) + "," +
                                parametre(drow("BLM").ToString) + "," +
                                parametre(drow("SATELREF").ToString) + "," +
                                parametre(drow("SATEL").ToString) + "," +
                                parametre(drow("POSREF").ToString) + "," +
                                parametre(drow("POSACK").ToString) + "," +
                                parametre(drow("BANK1").ToString) + "," +
                                "'" + Rakamduzelt(drow("BANK1TOP").ToString) + "'," +
                                parametre(drow("BANK2").ToString) + "," +
                                "'" + Rakamduzelt(drow("BANK2TOP").ToString) + "'," +
                                parametre(drow("BANK3").ToString) + "," +
                                "'" + Rakamduzelt(drow("BANK3TOP").ToString) + "'," +
                                "'" + Rakamduzelt(drow("BANKTOP").ToString) + "'," +
                                "'" + Rakamduzelt(drow("BANKFILITOP").ToString) + "'," +
                                parametre(drow("KASAREF").ToString) + "," +
                                parametre(drow("KASA").ToString) + "," +
                                "'" + Rakamduzelt(drow("NAKITATUT").ToString) + "'," +
                                "'" + Rakamduzelt(drow("NAKITGTUT").ToString) + "'," +
                                "'" + Rakamduzelt(drow("NAKITCTUT").ToString) + "'," +
                                "'" + Rakamduzelt(drow("NAKITTOP").ToString) + "'," +
                                "'" + Rakamduzelt(drow("NAKITSATUT").ToString) + "'," +
                                "'" + Rakamduzelt(drow("NAKITFILITOP").ToString) + "'," +
                                parametre(drow("ID").ToString) + "); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"
                            Dim yenigunsonuid As String = ""
                            recset = rcomm1.ExecuteReader()
                            While recset.Read
                                yenigunsonuid = recset("SCOPE_ID_COLUMN").ToString
                            End While
                            recset.Close()
                            rcomm1.Parameters.Clear()
                            ' Every payment from this register whose GSN still holds the incoming
                            ' end-of-day ID gets the newly created ID. For example, with incoming
                            ' ID 7 and new ID 152, GSN 7 becomes 152 for rows whose POSACK equals
                            ' kasaadi.
                            rcomm1.CommandText = "UPDATE TAHSILAT SET GSN='" + yenigunsonuid + "' WHERE GSN=" + parametre(drow("ID").ToString) + " AND POSACK=" + parametre(kasaadi)
                            rcomm1.ExecuteNonQuery()
                            rcomm1.Parameters.Clear()
                            rcomm1.CommandText = "COMMIT TRANSACTION"
                            rcomm1.ExecuteNonQuery()

                        Catch
                            RstDataisleLog(kasaadi + ":" + "GünSonu Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                            carikrfsrtf = 1
                            kayithatasi = True
                            ' The reader is closed before ROLLBACK. An exception thrown while
                            ' recset was open would otherwise make the ROLLBACK command fail on
                            ' the same connection.
                            tumdatareaderkapat()
                            Try
                                rcomm1.Parameters.Clear()
                                rcomm1.CommandText = "ROLLBACK TRANSACTION"
                                rcomm1.ExecuteNonQuery()
                            Catch
                                RstDataisleLog("ROLLBACK TRANSACTION ERROR: " + Microsoft.VisualBasic.Err.Description)
                            End Try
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
        ' Like the invoice-less payments, one failed record makes the result False, while records
        ' committed before it stay stored.
        If kayithatasi Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Imports product exchange records from a DEGISIM table, one plain insert per row with no
    ''' transaction. Returns False on unreadable XML, a failed connection check, a missing or empty
    ''' table, or any failed insert.
    ''' </summary>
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
        Dim kayithatasi As Boolean = False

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
                    rcomm1.Parameters.Clear()
                    ' The duplicate test uses FISNO alone, with no register or POS filter, so a
                    ' number already present from any source causes the row to be skipped.
                    rcomm1.CommandText = "SELECT * FROM DEGISIM WHERE FISNO=" + parametre(drow("FISNO").ToString)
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
                            rcomm1.Parameters.Clear()
                            ' The third value is always '0'. FIS_TARIH is passed as a parameter
                            ' unchanged, while TARIH is reformatted day-first, and the "_2" fields
                            ' describe the second product of the exchange in the same layout as
                            ' the first.
                            rcomm1.CommandText = "INSERT INTO DEGISIM VALUES(" +
                                parametre(drow("FISNO").ToString) + "," +
                                "'" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                                "'0'," +
                                parametre(drow("FIS_TARIH").ToString) + "," +
                                parametre(drow("FIS_FISNO").ToString) + "," +
                                parametre(drow("MREF").ToString) + "," +
                                parametre(drow("BARKOD").ToString) + "," +
                                parametre(drow("MKOD").ToString) + "," +
                                parametre(drow("MACK").ToString) + "," +
                                "'" + Rakamduzelt(drow("MIKTAR").ToString) + "'," +
                                parametre(drow("BIRIM").ToString) + "," +
                                "'" + Rakamduzelt(drow("KDV").ToString) + "'," +
                                "'" + Rakamduzelt(drow("FIYAT").ToString) + "'," +
                                parametre(drow("BREF").ToString) + "," +
                                parametre(drow("FACT1").ToString) + "," +
                                parametre(drow("FACT2").ToString) + "," +
                                parametre(drow("MREF_2").ToString) + "," +
                                parametre(drow("BARKOD_2").ToString) + "," +
                                parametre(drow("MKOD_2").ToString) + "," +
                                parametre(drow("MACK_2").ToString) + "," +
                                "'" + Rakamduzelt(drow("MIKTAR_2").ToString) + "'," +
                                parametre(drow("BIRIM_2").ToString) + "," +
                                "'" + Rakamduzelt(drow("KDV_2").ToString) + "'," +
                                "'" + Rakamduzelt(drow("FIYAT_2").ToString) + "'," +
                                parametre(drow("BREF_2").ToString) + "," +
                                "'" + Rakamduzelt(drow("FACT1_2").ToString) + "'," +
                                "'" + Rakamduzelt(drow("FACT2_2").ToString) + "'," +
                                parametre(drow("ISYR").ToString) + "," +
                                parametre(drow("BLM").ToString) + "," +
                                parametre(drow("FBR").ToString) + "," +
                                parametre(drow("AMBAR").ToString) + "); SELECT SCOPE_IDENTITY() AS SCOPE_ID_COLUMN"

                            ' The new identity is read back but not used further here.
                            Dim yeniid As String = ""
                            recset = rcomm1.ExecuteReader()
                            While recset.Read
                                yeniid = recset("SCOPE_ID_COLUMN").ToString
                            End While
                            recset.Close()

                        Catch
                            RstDataisleLog(kasaadi + ":" + "DEGISIM Aktarılırken Hata Oluştu. " + Microsoft.VisualBasic.Err.Description)
                            carikrfsrtf = 1
                            kayithatasi = True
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
        If kayithatasi Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Appends one timestamped line to ServisLog\RstDataisleLog.txt under ApplicationPath(),
    ''' creating the folder when it is missing. Failures to size or write the file are swallowed, so
    ''' logging never interrupts the import.
    ''' </summary>
    Sub RstDataisleLog(hatatex As String)


        'YAZIŞLAR Directory Kontrol ediliyor
        If System.IO.Directory.Exists(ApplicationPath() + "\ServisLog") = False Then
            System.IO.Directory.CreateDirectory(ApplicationPath() + "\ServisLog")
        End If

        Try

            Dim dosya As New System.IO.FileInfo(ApplicationPath() + "\ServisLog\RstDataisleLog.txt")
            ' The file is emptied once it reaches 5,000,000,000 bytes. If the file does not exist
            ' yet, reading Length throws, the catch ignores it, and AppendAllText below creates
            ' the file.
            If (dosya.Length >= 5000000000) Then
                System.IO.File.WriteAllText(ApplicationPath() + "\ServisLog\RstDataisleLog.txt", "")
            End If
        Catch : End Try


        Try
            ' Each entry starts with the current local time and ":|  " and ends with a newline.
            ' Entries written by one run appear in call order.
            IO.File.AppendAllText(ApplicationPath() + "\ServisLog\RstDataisleLog.txt", Now + ":|  " + hatatex + vbNewLine)
        Catch : End Try

    End Sub

    ''' <summary>
    ''' Stores LOG rows from the same XML, inserting each only when no stored row matches all of its
    ''' identifying fields. Returns True when the table is absent or every row succeeds, and False
    ''' when the XML cannot be read or any query throws.
    ''' </summary>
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
        ' Sets its own connection because fisisle calls this before assigning rcomm1.Connection
        ' itself.
        rcomm1.Connection = rgcon
        Try
            If dataSet.Tables.Contains("LOG") Then
                Dim myDataRow() = dataSet.Tables("LOG").Select("")
                For Each drow As DataRow In myDataRow
                    recordekleyinsert = 0
                    rcomm1.Parameters.Clear()
                    ' A row counts as existing only when TIP, DRM, KULREF, POSREF, FISNO, MREF and
                    ' the minute-precision TARIH all match. Sending the same log again therefore
                    ' adds nothing.
                    rcomm1.CommandText = "SELECT ID FROM LOG WHERE TIP=" + parametre(drow("TIP").ToString) + " AND DRM=" + parametre(drow("DRM").ToString) + " AND KULREF=" + parametre(drow("KULREF").ToString) +
                    " AND POSREF=" + parametre(drow("POSREF").ToString) + " AND FISNO=" + parametre(drow("FISNO").ToString) +
                        " AND TARIH='" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "' AND MREF=" + parametre(drow("MREF").ToString)
                    recset = rcomm1.ExecuteReader()
                    While recset.Read
                        recordekleyinsert = 1

                    End While
                    recset.Close()
                    If recordekleyinsert = 0 Then
                        rcomm1.Parameters.Clear()
                        ' TUTAR passes through rakamvn, defined outside this class, before
                        ' becoming a parameter. All other values keep their text as it arrived.
                        rcomm1.CommandText = "INSERT INTO LOG VALUES(" +
                        parametre(drow("TIP").ToString) + "," +
                        parametre(drow("DRM").ToString) + "," +
                        parametre(drow("KULREF").ToString) + "," +
                        parametre(drow("KUL").ToString) + "," +
                        parametre(drow("POSREF").ToString) + "," +
                        parametre(drow("POS").ToString) + "," +
                        parametre(drow("FISNO").ToString) + "," +
                        "'" + Date.Parse(drow("TARIH").ToString).ToString("dd.MM.yyyy HH:mm") + "'," +
                        parametre(drow("MREF").ToString) + "," +
                        parametre(drow("MKOD").ToString) + "," +
                        parametre(drow("MACK").ToString) + "," +
                        parametre(drow("ISTIP").ToString) + "," +
                        parametre(rakamvn(drow("TUTAR").ToString)) + ")"
                        rcomm1.ExecuteNonQuery()
                    End If
                Next drow
                RstDataisleLog("Log Kayıtları İşlendi")
                Return True
            End If
        Catch ex As Exception
            ' On any error the message and source are logged, logkayitdurum is emptied and the
            ' reader is closed so the next command on rgcon can run. Rows inserted before the
            ' error stay stored.
            RstDataisleLog("Log Kayıt Hatası: " + ex.Message + vbNewLine + ex.Source)
            logkayitdurum = ""
            tumdatareaderkapat()
            Return False
        End Try
        Return True
    End Function

End Class
