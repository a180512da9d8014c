' Answers a WebSocket request for earlier sale lines of one customer or receipt and returns them
' as XML. Getcariharaket reads four tagged values from the request text, opens lgcon with global
' SQL settings, and picks one filter: a phone number resolved to a customer code through the
' firm's _CLCARD table, else a customer code, else a barcode used as a receipt number. It loads
' the matching FATDETAY lines into a DataTable with fixed columns. If an invoice number is given,
' those rows are replaced by lines from the period _STLINE table. The table is sent with its
' schema as a degisimurunyukleok frame; failures send degisimurunyukleerr.
Imports System.Data.SqlClient
Imports System.Text
Imports SuperWebSocket
Imports System.IO

Public Class DegisimUrunClass
    Implements IDisposable
    ''' <summary>
    ''' lgcon, lcomm1 and lrecset are shared by every query in Getcariharaket and run one after
    ''' another. Open throws on a SqlConnection that is already open, so the Close calls are what
    ''' let a later call on the same instance connect again.
    ''' </summary>
    Private lgcon As New SqlClient.SqlConnection
    Private lcomm1 As New SqlClient.SqlCommand
    ''' <summary>
    ''' Only one reader is open at a time; each one is closed before the next ExecuteReader on
    ''' lgcon, which a connection without multiple active result sets requires.
    ''' </summary>
    Private lrecset As SqlClient.SqlDataReader
    Public Sub Getcariharaket(session As WebSocketSession, datasettex As String)
        Try
            ' All four tags must be present. Split(...)(1) takes the text after the first tag up
            ' to the next occurrence, so "<TELNO>532 11<TELNO>" gives "532 11". If a tag is
            ' missing, the index throws and the outer Catch sends degisimurunyukleerr.
            Dim telno As String = Split(datasettex, "<TELNO>")(1)
            Dim cariokod_ As String = Split(datasettex, "<CARIKODU>")(1)
            Dim barkod_ As String = Split(datasettex, "<BARKOD>")(1)
            Dim fatura_ As String = Split(datasettex, "<FATURANO>")(1)
            Dim cariref As String = ""
            Dim dtDegisim As New Data.DataTable
            dtDegisim.TableName = "DATA"
            dtDegisim.Columns.Clear()
            dtDegisim.Clear()
            ' Both reader loops fill every column by name. A column added here also needs an
            ' assignment in each loop, or it keeps its default. Defaults are given as strings and
            ' converted to the column type, so the Double columns start at 0, except FACT1 and
            ' FACT2, which start at 1.
            dtDegisim.Columns.Add("ID", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("FIS_TARIH", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("FIS_FISNO", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("TUR", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("LINETYPE", Type.GetType("System.String")).DefaultValue = "0"
            dtDegisim.Columns.Add("PREVLINEREF", Type.GetType("System.String")).DefaultValue = "0"
            dtDegisim.Columns.Add("PREVLINENO", Type.GetType("System.String")).DefaultValue = "0"
            dtDegisim.Columns.Add("MREF", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("BARKOD", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("MKOD", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("MACK", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("MIKTAR", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("ORJMIKTAR", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("BIRIM", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("BREF", Type.GetType("System.String")).DefaultValue = "0"
            dtDegisim.Columns.Add("BSETREF", Type.GetType("System.String")).DefaultValue = "0"
            dtDegisim.Columns.Add("FACT1", Type.GetType("System.Double")).DefaultValue = "1"
            dtDegisim.Columns.Add("FACT2", Type.GetType("System.Double")).DefaultValue = "1"
            dtDegisim.Columns.Add("AMBAR", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("BRFIYAT", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("DBRFIYAT", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("DTIP", Type.GetType("System.String")).DefaultValue = "0"
            dtDegisim.Columns.Add("DKUR", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("KDV", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("KDVDHL", Type.GetType("System.String")).DefaultValue = "1"
            dtDegisim.Columns.Add("TUTAR", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("DTUTAR", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("KDVTUTAR", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("MATRAH", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("NETTUTAR", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("TOPIND", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("IZLEME", Type.GetType("System.String")).DefaultValue = "0"
            dtDegisim.Columns.Add("KREF", Type.GetType("System.String")).DefaultValue = "0"
            dtDegisim.Columns.Add("KTUR", Type.GetType("System.String")).DefaultValue = "0"
            dtDegisim.Columns.Add("ORJBRFIYAT", Type.GetType("System.Double")).DefaultValue = "0"
            dtDegisim.Columns.Add("MANFLAG", Type.GetType("System.String")).DefaultValue = "0"
            dtDegisim.Columns.Add("LINEACK", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("VARYANTKOD", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("VARYANTACK", Type.GetType("System.String")).DefaultValue = ""
            dtDegisim.Columns.Add("VARYANTREF", Type.GetType("System.String")).DefaultValue = ""
            Try
                ' Uses SQL Server authentication built from global settings; RSqldatabase is the
                ' default database for the unqualified FATFIS, FATDETAY and BARKOD tables queried
                ' below.
                lgcon.ConnectionString = "Server=" & Sqlserver & ";Database=" & RSqldatabase & ";User ID=" & SqlKullanıcı & ";Password=" & SqlSifre & ""
                lgcon.Open()
                If lgcon.State = ConnectionState.Open Then
                    lcomm1.Connection = lgcon
                    ' Sets day-month-year date parsing for the rest of this connection's session,
                    ' so later statements read date strings in that order.
                    lcomm1.CommandText = "Set DateFormat dmy"
                    lcomm1.ExecuteNonQuery()
                End If
            Catch ex As Exception
                hatayaz("Getcariharaket Sql Connection " & Err.Description)
                session.Send("|degisimurunyukleerr|" + Err.Description + "||")
                Exit Sub
            End Try
            ' Only spaces are removed, so "532 111" becomes "532111"; any other separators stay
            ' and must match TELNRS1 exactly.
            telno = telno.Replace(" ", "")

            ' whereee narrows only the phone lookup, to cards whose chosen special-code column is
            ' in the configured list. paramcariozkodno picks SPECODE through SPECODE5; any other
            ' value leaves the filter empty. For "A, B" the clause becomes " AND SPECODE IN ('A',
            ' 'B')". Items are split only on comma plus space, so "A,B" stays one value, 'A,B'.
            Dim whereee As String = ""
            If paramcariozkod <> "" Then
                If paramcariozkodno = "1" Then
                    whereee = " AND SPECODE IN ('" & paramcariozkod.Replace(", ", "', '") & "')"
                End If
                If paramcariozkodno = "2" Then
                    whereee = " AND SPECODE2 IN ('" & paramcariozkod.Replace(", ", "', '") & "')"
                End If
                If paramcariozkodno = "3" Then
                    whereee = " AND SPECODE3 IN ('" & paramcariozkod.Replace(", ", "', '") & "')"
                End If
                If paramcariozkodno = "4" Then
                    whereee = " AND SPECODE4 IN ('" & paramcariozkod.Replace(", ", "', '") & "')"
                End If
                If paramcariozkodno = "5" Then
                    whereee = " AND SPECODE5 IN ('" & paramcariozkod.Replace(", ", "', '") & "')"
                End If
            End If


            Dim row__ As DataRow
            Dim wherecariekle As String = ""
            Dim wherecarideger As String = ""
            ' Only one filter is used, in this order: phone, then customer code, then barcode. If
            ' all three are empty, wherecariekle stays "" and the query returns the lines of every
            ' FATFIS row with ID above 0.
            If telno <> "" Then
                Try
                    lcomm1.Connection = lgcon
                    lcomm1.Parameters.Clear()
                    ' The card table is reached in firmadatabase through the default schema
                    ' (".."), with its name prefixed by sorgufirmalı; the phone value is passed as
                    ' a parameter.
                    lcomm1.CommandText = "SELECT CODE FROM " & firmadatabase & ".." & sorgufirmalı & "_CLCARD WHERE TELNRS1=@telno" & whereee
                    lcomm1.Parameters.AddWithValue("@telno", telno)
                    lrecset = lcomm1.ExecuteReader()
                    ' If several cards share the phone, the last CODE read wins. If none match,
                    ' cariref stays "" and the lookup below returns no lines.
                    While lrecset.Read()
                        cariref = lrecset("CODE").ToString
                    End While
                    lrecset.Close()
                Catch ex As Exception
                    hatayaz("Getcariharaket Logo Cari Kart  " & Err.Description)
                    session.Send("|degisimurunyukleerr|" + Err.Description + "||")
                    lgcon.Close()
                    Exit Sub
                End Try
                ' Lines are then filtered by FATFIS.CKOD against the resolved code. When no card
                ' matched, "AND 1=0" makes the result empty instead of dropping the filter and
                ' returning all receipts.
                wherecariekle = " AND CKOD=@carideger"
                wherecarideger = cariref
                If cariref = "" Then wherecariekle = " AND 1=0"
            Else
                If cariokod_ <> "" Then
                    wherecariekle = " AND CKOD=@carideger"
                    wherecarideger = cariokod_
                Else
                    If barkod_ <> "" Then
                        ' The barcode value is compared with FATFIS.FISNO, so it is used as a
                        ' receipt number here.
                        wherecariekle = " AND FISNO=@carideger"
                        wherecarideger = barkod_
                    End If
                End If
            End If

            lcomm1.Connection = lgcon
            lcomm1.Parameters.Clear()
            ' Reads the lines of every FATFIS header that passes the filter. Correlated subqueries
            ' add the header's date and number and the type '0' barcode for the line's item and
            ' unit; ISNULL turns a missing match into ''. Each subquery must find at most one row,
            ' since a scalar subquery with more rows raises a SQL error, which the outer Catch
            ' reports.
            lcomm1.CommandText = "SELECT DET.*,
                                    FIS_TARIH=ISNULL((SELECT TARIH FROM FATFIS WHERE ID=DET.FATFISREF),''), 
                                    FIS_FISNO=ISNULL((SELECT FISNO FROM FATFIS WHERE ID=DET.FATFISREF),''),
                                    BARCODE=ISNULL((SELECT BARCODE FROM BARKOD WHERE TYP='0' AND ITEMREF=DET.MREF AND UNITLINEREF=DET.BREF),'')
                                    FROM FATDETAY DET WHERE DET.FATFISREF IN (SELECT ID FROM FATFIS WHERE ID>0 " & wherecariekle & ")"
            ' The parameter is added only when the SQL text contains @carideger, which is whenever
            ' wherecariekle is not empty.
            If wherecariekle <> "" Then
                lcomm1.Parameters.AddWithValue("@carideger", wherecarideger)
            End If
            hatayaz(lcomm1.CommandText)
            lrecset = lcomm1.ExecuteReader()
            While lrecset.Read()
                row__ = dtDegisim.NewRow()
                ' Columns are copied as strings and converted on assignment. TUR comes from TIP,
                ' DTIP from DNO and BARKOD from BARCODE, and ORJMIKTAR receives the same MIKTAR
                ' value, so both start equal.
                row__("ID") = lrecset("ID").ToString
                row__("FIS_TARIH") = lrecset("FIS_TARIH").ToString
                row__("FIS_FISNO") = lrecset("FIS_FISNO").ToString
                row__("TUR") = lrecset("TIP").ToString
                row__("LINETYPE") = lrecset("LINETYPE").ToString
                row__("PREVLINEREF") = lrecset("PREVLINEREF").ToString
                row__("PREVLINENO") = lrecset("PREVLINENO").ToString
                row__("BARKOD") = lrecset("BARCODE").ToString
                row__("MREF") = lrecset("MREF").ToString
                row__("MKOD") = lrecset("MKOD").ToString
                row__("MACK") = lrecset("MACK").ToString
                row__("MIKTAR") = lrecset("MIKTAR").ToString
                row__("ORJMIKTAR") = lrecset("MIKTAR").ToString
                row__("BIRIM") = lrecset("BIRIM").ToString
                row__("BREF") = lrecset("BREF").ToString
                row__("BSETREF") = lrecset("BSETREF").ToString
                row__("FACT1") = lrecset("FACT1").ToString
                row__("FACT2") = lrecset("FACT2").ToString
                row__("AMBAR") = lrecset("AMBAR").ToString
                row__("BRFIYAT") = lrecset("BRFIYAT").ToString  'tutar
                row__("DBRFIYAT") = lrecset("DBRFIYAT").ToString 'DOVIZTUTARI
                row__("DTIP") = lrecset("DNO").ToString 'PARABIRIMI
                row__("DKUR") = lrecset("DKUR").ToString 'dovzkuru
                row__("KDV") = lrecset("KDV").ToString  'kdvoran
                row__("KDVDHL") = lrecset("KDVDHL").ToString 'kdvdahil
                row__("TUTAR") = lrecset("TUTAR").ToString 'BRUTTUTAR
                row__("DTUTAR") = lrecset("DTUTAR").ToString 'dovizbruttutar
                row__("KDVTUTAR") = lrecset("KDVTUTAR").ToString 'ALINANKDV
                row__("MATRAH") = lrecset("MATRAH").ToString
                row__("NETTUTAR") = lrecset("NETTUTAR").ToString 'netkalemtutar
                row__("TOPIND") = lrecset("TOPIND").ToString 'TOPLAMINDIRIM
                row__("IZLEME") = lrecset("IZLEME").ToString
                row__("KREF") = lrecset("KREF").ToString
                row__("KTUR") = lrecset("KTUR").ToString
                row__("ORJBRFIYAT") = lrecset("ORJBRFIYAT").ToString
                row__("MANFLAG") = lrecset("MANFLAG").ToString
                row__("LINEACK") = lrecset("LINEACK").ToString
                row__("VARYANTREF") = lrecset("VARYANTREF").ToString
                row__("VARYANTKOD") = lrecset("VARYANTKOD").ToString
                row__("VARYANTACK") = lrecset("VARYANTACK").ToString
                dtDegisim.Rows.Add(row__)
            End While
            lrecset.Close()

            ' An invoice number takes priority over the other filters: the first query still runs,
            ' but its rows are dropped and replaced by this invoice's lines.
            If fatura_ <> "" Then
                dtDegisim.Rows.Clear()
                lcomm1.Connection = lgcon
                lcomm1.Parameters.Clear()
                ' The invoice is found by FICHENO among TRCODE 7 or 8 in the period tables named
                ' with sorgufirmalıdonemlı. TOP 1 without ORDER BY leaves open which invoice is
                ' used when several share a number. If none matches, INVOICEREF = NULL matches
                ' nothing and the table stays empty. Columns that _STLINE lacks are returned as
                ' constants, so the loop below can read the same names as the first loop.
                lcomm1.CommandText = "SELECT 
                                        FIS_TARIH =STL.DATE_,
                                        MREF=STL.STOCKREF,
                                        MKOD=(SELECT CODE FROM " & firmadatabase & ".." & sorgufirmalı & "_ITEMS WHERE LOGICALREF=STL.STOCKREF),
                                        MACK=(SELECT NAME FROM " & firmadatabase & ".." & sorgufirmalı & "_ITEMS WHERE LOGICALREF=STL.STOCKREF),
                                        MIKTAR=STL.AMOUNT,
                                        BIRIM=(SELECT NAME FROM " & firmadatabase & ".." & sorgufirmalı & "_UNITSETL WHERE LOGICALREF=STL.UOMREF),
                                        BREF=STL.UOMREF,
                                        BSETREF=STL.USREF,
                                        FACT1=STL.UINFO1,
                                        FACT2=STL.UINFO2,
                                        AMBAR='',
                                        BRFIYAT=STL.PRICE,
                                        DBRFIYAT=0,
                                        DNO=0,
                                        DKUR=0,
                                        KDV=STL.VAT,
                                        KDVDHL=STL.VATINC,
                                        TUTAR=STL.TOTAL,
                                        DTUTAR=0,
                                        KDVTUTAR=STL.VATAMNT,
                                        MATRAH=STL.VATMATRAH,
                                        NETTUTAR=STL.LINENET,
                                        TOPIND=0,
                                        IZLEME=0,
                                        KREF=0,
                                        KTUR=0,
                                        ORJBRFIYAT=STL.PRICE,
                                        MANFLAG=0,
                                        LINEACK='',
                                        VARYANTREF=0,
                                        VARYANTKOD='',
                                        VARYANTACK='' 
                                        FROM " & firmadatabase & ".." & sorgufirmalıdonemlı & "_STLINE STL WHERE STL.LINETYPE=0 AND STL.INVOICEREF=(SELECT TOP 1 LOGICALREF FROM " & firmadatabase & ".." & sorgufirmalıdonemlı & "_INVOICE WHERE TRCODE IN(7,8) AND FICHENO=@faturano)"
                lcomm1.Parameters.AddWithValue("@faturano", fatura_)
                hatayaz("FATURANO_=> " & lcomm1.CommandText)
                lrecset = lcomm1.ExecuteReader()
                While lrecset.Read()
                    row__ = dtDegisim.NewRow()
                    ' These columns are fixed for invoice lines: ID and TUR are "0", BARKOD is
                    ' empty, and FIS_FISNO echoes the requested invoice number.
                    row__("ID") = "0"
                    row__("FIS_TARIH") = lrecset("FIS_TARIH").ToString
                    row__("FIS_FISNO") = fatura_
                    row__("TUR") = "0"
                    row__("LINETYPE") = "0"
                    row__("PREVLINEREF") = "0"
                    row__("PREVLINENO") = "0"
                    row__("BARKOD") = ""
                    row__("MREF") = lrecset("MREF").ToString
                    row__("MKOD") = lrecset("MKOD").ToString
                    row__("MACK") = lrecset("MACK").ToString
                    row__("MIKTAR") = lrecset("MIKTAR").ToString
                    row__("ORJMIKTAR") = lrecset("MIKTAR").ToString
                    row__("BIRIM") = lrecset("BIRIM").ToString
                    row__("BREF") = lrecset("BREF").ToString
                    row__("BSETREF") = lrecset("BSETREF").ToString
                    row__("FACT1") = lrecset("FACT1").ToString
                    row__("FACT2") = lrecset("FACT2").ToString
                    row__("AMBAR") = lrecset("AMBAR").ToString
                    row__("BRFIYAT") = lrecset("BRFIYAT").ToString  'tutar
                    row__("DBRFIYAT") = lrecset("DBRFIYAT").ToString 'DOVIZTUTARI
                    row__("DTIP") = lrecset("DNO").ToString 'PARABIRIMI
                    row__("DKUR") = lrecset("DKUR").ToString 'dovzkuru
                    row__("KDV") = lrecset("KDV").ToString  'kdvoran
                    row__("KDVDHL") = lrecset("KDVDHL").ToString 'kdvdahil
                    row__("TUTAR") = lrecset("TUTAR").ToString 'BRUTTUTAR
                    row__("DTUTAR") = lrecset("DTUTAR").ToString 'dovizbruttutar
                    row__("KDVTUTAR") = lrecset("KDVTUTAR").ToString 'ALINANKDV
                    row__("MATRAH") = lrecset("MATRAH").ToString
                    row__("NETTUTAR") = lrecset("NETTUTAR").ToString 'netkalemtutar
                    row__("TOPIND") = lrecset("TOPIND").ToString 'TOPLAMINDIRIM
                    row__("IZLEME") = lrecset("IZLEME").ToString
                    row__("KREF") = lrecset("KREF").ToString
                    row__("KTUR") = lrecset("KTUR").ToString
                    row__("ORJBRFIYAT") = lrecset("ORJBRFIYAT").ToString
                    row__("MANFLAG") = lrecset("MANFLAG").ToString
                    row__("LINEACK") = lrecset("LINEACK").ToString
                    row__("VARYANTREF") = lrecset("VARYANTREF").ToString
                    row__("VARYANTKOD") = lrecset("VARYANTKOD").ToString
                    row__("VARYANTACK") = lrecset("VARYANTACK").ToString
                    dtDegisim.Rows.Add(row__)
                End While
                lrecset.Close()
            End If

            Dim mystr As String
            ' WriteSchema embeds column names and types in the XML, so the receiver gets Double
            ' columns back as Double and not as text; the bytes are read back as a UTF-8 string.
            Using sw As MemoryStream = New MemoryStream()
                dtDegisim.WriteXml(sw, Data.XmlWriteMode.WriteSchema)
                mystr = Encoding.UTF8.GetString(sw.ToArray())
            End Using
            ' The frame is |degisimurunyukleok| followed by the XML and then ||.
            session.Send("|degisimurunyukleok|" + mystr + "||")
            ' lgcon is closed here, and in the Catch blocks when a query fails.
            lgcon.Close()

        Catch ex As Exception
            ' Catches anything not handled above, including a missing request tag or a failed line
            ' query. Close is allowed even if lgcon never opened.
            hatayaz("degisimurunyukleok Okunurken Hata Oluştu. " + Err.Description)
            session.Send("|degisimurunyukleerr|" + Err.Description + "||")
            lgcon.Close()
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Yinelenen çağrıları algılamak için

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Closes and releases lgcon and lcomm1; closing lgcon also ends lrecset.
        If Not Me.disposedValue Then
            If disposing Then
                lgcon.Dispose()
                lcomm1.Dispose()
            End If
        End If
        ' The flag is set even when disposing is False, so a later Dispose(True) skips releasing
        ' lgcon and lcomm1.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
        ' Forces a full, blocking garbage collection on every Dispose call.
        GC.Collect()
    End Sub
#End Region

End Class
