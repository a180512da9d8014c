' Stand-in for SQL Server: one login's database, a SQLite file of the data folder. It turns the
' T-SQL that RposServis sends into SQLite's dialect, runs it and writes the results as TDS tokens.
Imports System.Globalization
Imports System.Runtime.InteropServices

''' <summary>A SQL error; the batch stops and the client gets it as an ERROR token.</summary>
Public Class SqlHatasi
    Inherits Exception
    Public Sub New(mesaj As String)
        MyBase.New(mesaj)
    End Sub
End Class

Public Class Veritabani
    Implements IDisposable
    Const Secenek As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant
    Public Const IsoTarih As String = "yyyy-MM-dd HH:mm:ss"
    Private db As IntPtr
    Private ReadOnly ad As String
    Private ReadOnly ekliler As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>SET DATEFORMAT dmy: date literals read day first.</summary>
    Public GunOnce As Boolean

    Public Sub New(veritabaniAdi As String)
        ad = veritabaniAdi
        ' sqlite3_open16 creates a missing file, so a database name with no file behind it opens
        ' here as a new, empty database, where SQL Server refuses to open a database that does not
        ' exist.
        If sqlite3_open16(Dosya(ad), db) <> 0 Then Throw New SqlHatasi("Cannot open database """ & ad & """.")
        sqlite3_busy_timeout(db, 15000)
        Calistir("PRAGMA encoding='UTF-8'; PRAGMA journal_mode=WAL", Nothing, New TdsYazici, False)
    End Sub

    Public Shared Function Dosya(veritabaniAdi As String) As String
        Return Path.Combine(SqlServerStandIn.VeriKlasoru, veritabaniAdi & ".db")
    End Function

    ''' <summary>What a pooled connection's reset brings back: the default date format, no open transaction.</summary>
    Public Sub Sifirla()
        GunOnce = False
        If sqlite3_get_autocommit(db) = 0 Then Calistir("ROLLBACK", Nothing, New TdsYazici, False)
    End Sub

    ''' <summary>
    ''' Runs a batch statement by statement, writing each one's tokens (DONEINPROC inside an RPC). On
    ''' an error it writes the ERROR token and stops, returning the message; otherwise Nothing.
    ''' </summary>
    Public Function Calistir(batch As String, parametreler As Dictionary(Of String, Object), y As TdsYazici, rpc As Boolean) As String
        Dim bitis As Byte = If(rpc, TdsYazici.TOKEN_DONEINPROC, TdsYazici.TOKEN_DONE)
        For Each ifade In Bol(batch)
            Try
                IfadeCalistir(ifade, parametreler, y, bitis)
            Catch ex As SqlHatasi
                y.Hata(ex.Message, 16)
                ' Any error ends the batch here, and the statements after it never run; SQL Server
                ' goes on after statement-level errors such as a primary key violation and stops
                ' the batch only for errors that abort it.
                y.Done(bitis, TdsYazici.DONE_ERROR, 0)
                Return ex.Message
            End Try
        Next
        Return Nothing
    End Function

    Private Sub IfadeCalistir(ifade As String, parametreler As Dictionary(Of String, Object), y As TdsYazici, bitis As Byte)
        ' Only dmy is told apart: any other format name, valid or not, gives month-first reading,
        ' while SQL Server also accepts ymd, ydm, myd and dym and rejects unknown names.
        Dim m = Regex.Match(ifade, "^\s*SET\s+DATEFORMAT\s+(\w+)\s*$", Secenek)
        If m.Success Then
            GunOnce = m.Groups(1).Value.ToLowerInvariant = "dmy"
            y.Done(bitis, TdsYazici.DONE_MORE, 0)
            Return
        End If
        Dim sql As String = Cevir(ifade, parametreler)
        Dim stmt As IntPtr
        If sqlite3_prepare16_v2(db, sql, -1, stmt, IntPtr.Zero) <> 0 Then Throw New SqlHatasi(SonHata())
        Try
            For sira As Integer = 1 To sqlite3_bind_parameter_count(stmt)
                Dim isim As String = Marshal.PtrToStringAnsi(sqlite3_bind_parameter_name(stmt, sira))
                Dim deger As Object = Nothing
                If parametreler Is Nothing OrElse Not parametreler.TryGetValue(isim, deger) Then
                    Throw New SqlHatasi("Must declare the scalar variable """ & isim & """.")
                End If
                If deger Is Nothing Then
                    sqlite3_bind_null(stmt, sira)
                ElseIf TypeOf deger Is Long Then
                    sqlite3_bind_int64(stmt, sira, deger)
                ElseIf TypeOf deger Is Double Then
                    sqlite3_bind_double(stmt, sira, deger)
                Else
                    sqlite3_bind_text16(stmt, sira, deger, CStr(deger).Length * 2, SQLITE_TRANSIENT)
                End If
            Next
            Dim kolonSayisi As Integer = sqlite3_column_count(stmt)
            Dim satirlar As New List(Of Object())
            Do
                Dim sonuc As Integer = sqlite3_step(stmt)
                If sonuc = SQLITE_DONE Then Exit Do
                If sonuc <> SQLITE_ROW Then Throw New SqlHatasi(SonHata())
                Dim satir(kolonSayisi - 1) As Object
                For k As Integer = 0 To kolonSayisi - 1
                    Select Case sqlite3_column_type(stmt, k)
                        Case 1 : satir(k) = sqlite3_column_int64(stmt, k)
                        Case 2 : satir(k) = sqlite3_column_double(stmt, k)
                        Case 5 : satir(k) = Nothing
                        Case Else : satir(k) = Marshal.PtrToStringUni(sqlite3_column_text16(stmt, k))
                    End Select
                Next
                satirlar.Add(satir)
            Loop
            If kolonSayisi > 0 Then
                Dim kolonlar(kolonSayisi - 1) As TdsKolon
                For k As Integer = 0 To kolonSayisi - 1
                    Dim kolonNo As Integer = k
                    kolonlar(k) = New TdsKolon(Marshal.PtrToStringUni(sqlite3_column_name16(stmt, k)),
                        KolonTipi(Marshal.PtrToStringUni(sqlite3_column_decltype16(stmt, k)), satirlar.Select(Function(s) s(kolonNo))))
                Next
                y.KolonBilgisi(kolonlar)
                For Each satir In satirlar
                    y.Satir(kolonlar, satir)
                Next
                y.Done(bitis, TdsYazici.DONE_MORE Or TdsYazici.DONE_COUNT, satirlar.Count)
            ElseIf Regex.IsMatch(sql, "^\s*(INSERT|UPDATE|DELETE)\b", Secenek) Then
                y.Done(bitis, TdsYazici.DONE_MORE Or TdsYazici.DONE_COUNT, sqlite3_changes(db))
            Else
                y.Done(bitis, TdsYazici.DONE_MORE, 0)
            End If
        Finally
            sqlite3_finalize(stmt)
        End Try
    End Sub

    Private Function SonHata() As String
        Return Marshal.PtrToStringUni(sqlite3_errmsg16(db))
    End Function

    ''' <summary>
    ''' The TDS type of a result column: a DATETIME column sends datetimes, integers bigint, numbers
    ''' float, anything else nvarchar; an expression takes the type its values share.
    ''' </summary>
    Private Shared Function KolonTipi(bildirilen As String, degerler As IEnumerable(Of Object)) As Byte
        Dim tip As String = If(bildirilen, "").ToUpperInvariant
        Dim dolu = degerler.Where(Function(d) d IsNot Nothing).ToList
        Dim tarihMi = dolu.All(Function(d) TypeOf d Is String AndAlso DateTime.TryParseExact(d, IsoTarih, CultureInfo.InvariantCulture, DateTimeStyles.None, Nothing))
        ' Unlike SQL Server, whose column types come from the query alone, the type sent here also
        ' depends on the rows: a DATETIME column holding any value not in IsoTarih form goes out
        ' as nvarchar, and an untyped column whose values are all integers goes out as bigint.
        If tip.Contains("DATE") AndAlso tarihMi Then Return TdsYazici.DATETIMN
        If dolu.Count = 0 Then
            If tip.Contains("INT") Then Return TdsYazici.INTN
            If OndalikMi(tip) Then Return TdsYazici.FLTN
            Return TdsYazici.NVARCHAR
        End If
        If dolu.All(Function(d) TypeOf d Is Long) Then Return TdsYazici.INTN
        If dolu.All(Function(d) TypeOf d Is Long OrElse TypeOf d Is Double) Then Return TdsYazici.FLTN
        If tip = "" AndAlso tarihMi Then Return TdsYazici.DATETIMN
        Return TdsYazici.NVARCHAR
    End Function

    ''' <summary>A declared type that SQLite stores as a floating-point number.</summary>
    Private Shared Function OndalikMi(tip As String) As Boolean
        Return tip.Contains("FLOA") OrElse tip.Contains("REAL") OrElse tip.Contains("DOUB")
    End Function

    ' ---------------------------------------------------------------- T-SQL to SQLite

    ''' <summary>The batch's statements, without -- comments, split at the semicolons outside quotes.</summary>
    Public Shared Function Bol(batch As String) As List(Of String)
        Dim ifadeler As New List(Of String)
        batch = Degistir(batch, "--[^\n]*", Function(m) "")
        Dim maske As String = Maskele(batch)
        Dim bas As Integer = 0
        For i As Integer = 0 To maske.Length
            If i = maske.Length OrElse maske(i) = ";"c Then
                If batch.Substring(bas, i - bas).Trim <> "" Then ifadeler.Add(batch.Substring(bas, i - bas).Trim)
                bas = i + 1
            End If
        Next
        Return ifadeler
    End Function

    ''' <summary>The text with what stands inside quotes blanked, so searches see only the SQL itself.</summary>
    Private Shared Function Maskele(sql As String) As String
        Dim maske = sql.ToCharArray
        Dim tirnakta As Boolean = False
        For i As Integer = 0 To maske.Length - 1
            If maske(i) = "'"c Then
                tirnakta = Not tirnakta
            ElseIf tirnakta Then
                maske(i) = "_"c
            End If
        Next
        Return New String(maske)
    End Function

    ''' <summary>Replaces each match of the pattern outside quotes with what yerine makes of it.</summary>
    Private Shared Function Degistir(sql As String, desen As String, yerine As Func(Of Match, String)) As String
        Dim sonuc As New StringBuilder(sql)
        Dim eslesmeler = Regex.Matches(Maskele(sql), desen, Secenek)
        For i As Integer = eslesmeler.Count - 1 To 0 Step -1
            sonuc.Remove(eslesmeler(i).Index, eslesmeler(i).Length).Insert(eslesmeler(i).Index, yerine(eslesmeler(i)))
        Next
        Return sonuc.ToString
    End Function

    ''' <summary>Where the scope that starts at bas ends: its closing parenthesis or the end of the text.</summary>
    Private Shared Function KapsamSonu(maske As String, bas As Integer, Optional virguldeDur As Boolean = False) As Integer
        Dim derinlik As Integer = 0
        For i As Integer = bas To maske.Length - 1
            Select Case maske(i)
                Case "("c : derinlik += 1
                Case ")"c
                    derinlik -= 1
                    If derinlik < 0 Then Return i
                Case ","c
                    If virguldeDur AndAlso derinlik = 0 Then Return i
                Case Else
                    If virguldeDur AndAlso derinlik = 0 AndAlso Regex.IsMatch(maske.Substring(i), "^\bFROM\b", Secenek) AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(maske(i - 1)) OrElse maske(i - 1) = "_"c)) Then Return i
            End Select
        Next
        Return maske.Length
    End Function

    ''' <summary>The items of the comma list that starts at bas, each as {start, end}, up to the end of its scope.</summary>
    Private Shared Function ListeOgeleri(sql As String, bas As Integer) As List(Of Integer())
        Dim maske As String = Maskele(sql)
        Dim ogeler As New List(Of Integer())
        Do
            Dim son As Integer = KapsamSonu(maske, bas, True)
            ogeler.Add({bas, son})
            If son >= sql.Length OrElse sql(son) <> ","c Then Return ogeler
            bas = son + 1
        Loop
    End Function

    Private Function Cevir(ifade As String, parametreler As Dictionary(Of String, Object)) As String
        Dim sql As String = ifade
        sql = Degistir(sql, "^\s*IF\s+OBJECT_ID\s*\(\s*'[^']*'\s*\)\s+IS\s+NULL\s+CREATE\s+TABLE\b", Function(m) "CREATE TABLE IF NOT EXISTS")
        sql = Degistir(sql, "\bSET\s+TRANSACTION\s+ISOLATION\s+LEVEL\s+(READ\s+(UN)?COMMITTED|REPEATABLE\s+READ|SERIALIZABLE|SNAPSHOT)\s*", Function(m) "")
        ' The seed and increment are dropped: IDENTITY(100,10) numbers rows 1, 2, 3 as
        ' AUTOINCREMENT does, where SQL Server would give 100, 110, 120.
        sql = Degistir(sql, "\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+PRIMARY\s+KEY)?", Function(m) "INTEGER PRIMARY KEY AUTOINCREMENT")
        sql = Degistir(sql, "\bWITH\s*\(\s*NOLOCK\s*\)", Function(m) "")
        sql = Degistir(sql, "\bISNULL\s*\(", Function(m) "IFNULL(")
        sql = Degistir(sql, "\bSCOPE_IDENTITY\s*\(\s*\)", Function(m) "last_insert_rowid()")
        sql = Degistir(sql, "\b(\w+)\.\.(\w+)", Function(m) VeritabaniAdi(m.Groups(1).Value) & m.Groups(2).Value)
        ' SELECT TOP n ... becomes SELECT ... LIMIT n at the end of its own scope.
        Do
            ' Only a literal row count is matched: TOP (@n) passes through unchanged, and in TOP
            ' 10 PERCENT the word PERCENT stays behind, so SQLite gets syntax that SQL Server
            ' accepts and SQLite does not.
            Dim m = Regex.Match(Maskele(sql), "\bSELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+)\s*\)?", Secenek)
            If Not m.Success Then Exit Do
            sql = sql.Insert(KapsamSonu(Maskele(sql), m.Index + m.Length), " LIMIT " & m.Groups(2).Value & " ")
            sql = sql.Remove(m.Index, m.Length).Insert(m.Index, "SELECT " & m.Groups(1).Value)
        Loop
        ' Select items written NAME=expression become expression AS NAME.
        Dim secimler = Regex.Matches(Maskele(sql), "\bSELECT\s+(DISTINCT\s+)?", Secenek)
        For s As Integer = secimler.Count - 1 To 0 Step -1
            Dim ogeler = ListeOgeleri(sql, secimler(s).Index + secimler(s).Length)
            For o As Integer = ogeler.Count - 1 To 0 Step -1
                Dim oge As String = sql.Substring(ogeler(o)(0), ogeler(o)(1) - ogeler(o)(0))
                Dim m = Regex.Match(Maskele(oge), "^\s*([A-Za-z_]\w*)\s*=(?![=<>])", Secenek)
                If m.Success Then
                    sql = sql.Remove(ogeler(o)(0), oge.Length).Insert(ogeler(o)(0), " " & oge.Substring(m.Length).Trim & " AS " & m.Groups(1).Value & " ")
                End If
            Next
        Next
        Dim ekle = Regex.Match(Maskele(sql), "^\s*INSERT\s+INTO\s+(\w+)\s*VALUES\s*\(", Secenek)
        If ekle.Success Then Return EklemeCevir(sql, ekle, parametreler)
        ' Any other statement: date literals become ISO text, which sorts and compares as dates.
        Return Regex.Replace(sql, "'((?:[^']|'')*)'", Function(m)
                                                           Dim tarih As String = TarihCevir(m.Groups(1).Value)
                                                           Return If(tarih Is Nothing, m.Value, "'" & tarih & "'")
                                                       End Function)
    End Function

    ''' <summary>Names the other database as an attached schema; this database needs no name.</summary>
    Private Function VeritabaniAdi(digeri As String) As String
        If String.Equals(digeri, ad, StringComparison.OrdinalIgnoreCase) Then Return ""
        If ekliler.Add(digeri) Then
            Dim hata = Calistir("ATTACH DATABASE '" & Dosya(digeri).Replace("'", "''") & "' AS " & digeri, Nothing, New TdsYazici, False)
            If hata IsNot Nothing Then ekliler.Remove(digeri) : Throw New SqlHatasi(hata)
        End If
        Return digeri & "."
    End Function

    ''' <summary>
    ''' INSERT INTO T VALUES(...) with no column list: the identity column is left out, as SQL Server
    ''' does, and each quoted value or text parameter is converted to its column's type or refused.
    ''' </summary>
    Private Function EklemeCevir(sql As String, ekle As Match, parametreler As Dictionary(Of String, Object)) As String
        Dim kolonlar As New List(Of String()) ' name, type
        Dim stmt As IntPtr
        If sqlite3_prepare16_v2(db, "PRAGMA table_info(" & ekle.Groups(1).Value & ")", -1, stmt, IntPtr.Zero) <> 0 Then Throw New SqlHatasi(SonHata())
        While sqlite3_step(stmt) = SQLITE_ROW
            Dim tip As String = Marshal.PtrToStringUni(sqlite3_column_text16(stmt, 2))
            If Not (sqlite3_column_int64(stmt, 5) = 1 AndAlso tip.ToUpperInvariant = "INTEGER") Then
                kolonlar.Add({Marshal.PtrToStringUni(sqlite3_column_text16(stmt, 1)), tip.ToUpperInvariant})
            End If
        End While
        sqlite3_finalize(stmt)
        If kolonlar.Count = 0 Then Throw New SqlHatasi("Invalid object name '" & ekle.Groups(1).Value & "'.")
        Dim degerler = ListeOgeleri(sql, ekle.Index + ekle.Length).Select(Function(o) sql.Substring(o(0), o(1) - o(0)).Trim).ToList
        If degerler.Count <> kolonlar.Count Then Throw New SqlHatasi("Column name or number of supplied values does not match table definition.")
        For i As Integer = 0 To degerler.Count - 1
            Dim m = Regex.Match(degerler(i), "^'((?:[^']|'')*)'$")
            If m.Success Then degerler(i) = DegerCevir(m.Groups(1).Value.Replace("''", "'"), kolonlar(i)(1))
            Dim parametre As Object = Nothing
            If degerler(i).StartsWith("@") AndAlso parametreler IsNot Nothing AndAlso parametreler.TryGetValue(degerler(i), parametre) AndAlso TypeOf parametre Is String Then
                degerler(i) = DegerCevir(parametre, kolonlar(i)(1))
            End If
        Next
        Return "INSERT INTO " & ekle.Groups(1).Value & " (" & String.Join(", ", kolonlar.Select(Function(k) k(0))) & ") VALUES (" & String.Join(", ", degerler) & ")"
    End Function

    Private Function DegerCevir(deger As String, tip As String) As String
        Dim metin As String = deger.Trim
        If tip.Contains("INT") Then
            Dim tamsayi As Long
            If metin = "" Then Return "0"
            If Long.TryParse(metin, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, tamsayi) Then Return tamsayi.ToString(CultureInfo.InvariantCulture)
            Throw New SqlHatasi("Conversion failed when converting the varchar value '" & deger & "' to data type int.")
        ElseIf OndalikMi(tip) Then
            Dim sayi As Double
            If metin = "" Then Return "0"
            If Double.TryParse(metin, NumberStyles.Float, CultureInfo.InvariantCulture, sayi) Then Return sayi.ToString("R", CultureInfo.InvariantCulture)
            Throw New SqlHatasi("Error converting data type varchar to float.")
        ElseIf tip.Contains("DATE") Then
            If metin = "" Then Return "'1900-01-01 00:00:00'"
            Dim tarih As String = TarihCevir(metin)
            If tarih Is Nothing Then Throw New SqlHatasi("Conversion failed when converting date and/or time from character string.")
            Return "'" & tarih & "'"
        End If
        Return "'" & deger.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' A literal shaped like a date (day.month.year with DATEFORMAT dmy, else month first; or ISO)
    ''' as ISO text; Nothing for any other text; a SqlHatasi for a date that does not exist.
    ''' </summary>
    Private Function TarihCevir(metin As String) As String
        Dim m = Regex.Match(metin, "^(\d{1,2})[./-](\d{1,2})[./-](\d{4})(?:\s+(\d{1,2}):(\d{2})(?::(\d{2}))?)?$")
        Dim yil, ay, gun As Integer
        If m.Success Then
            yil = m.Groups(3).Value
            gun = If(GunOnce, m.Groups(1).Value, m.Groups(2).Value)
            ay = If(GunOnce, m.Groups(2).Value, m.Groups(1).Value)
        Else
            ' ISO text is always read year-month-day here; SQL Server, under SET DATEFORMAT dmy,
            ' reads '2026-12-15' for a datetime as year-day-month and fails with an out-of-range
            ' error.
            m = Regex.Match(metin, "^(\d{4})-(\d{2})-(\d{2})(?:[ T](\d{1,2}):(\d{2})(?::(\d{2}))?)?$")
            If Not m.Success Then Return Nothing
            yil = m.Groups(1).Value : ay = m.Groups(2).Value : gun = m.Groups(3).Value
        End If
        Try
            Return New DateTime(yil, ay, gun, Val(m.Groups(4).Value), Val(m.Groups(5).Value), Val(m.Groups(6).Value)).ToString(IsoTarih, CultureInfo.InvariantCulture)
        Catch ex As ArgumentOutOfRangeException
            Throw New SqlHatasi("The conversion of a varchar data type to a datetime data type resulted in an out-of-range value.")
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        sqlite3_close_v2(db)
    End Sub
End Class
