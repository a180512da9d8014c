' Stand-in for SQL Server: the TDS side. It listens on 127.0.0.1, answers PRELOGIN without
' encryption, takes a LOGIN7 only with the user and password it was started with, and runs SQL
' batches and sp_executesql calls against the login's database (Veritabani).
Imports System.Net
Imports System.Net.Sockets

Public Module SqlServerStandIn
    Public VeriKlasoru As String
    Public Kullanici As String
    Public Sifre As String

    ''' <summary>Arguments: port, data folder, user, password, and optionally a .sql script and the database it fills when that database is new.</summary>
    Sub Main(args() As String)
        If args.Length < 4 Then
            Console.Error.WriteLine("kullanım: SqlServer.exe PORT VERIKLASORU KULLANICI SIFRE [BETIK.sql VERITABANI]")
            Environment.Exit(2)
        End If
        VeriKlasoru = Path.GetFullPath(args(1))
        Kullanici = args(2)
        Sifre = args(3)
        Directory.CreateDirectory(VeriKlasoru)
        If args.Length >= 6 AndAlso Not File.Exists(Veritabani.Dosya(args(5))) Then
            Dim hata As String
            Using vt As New Veritabani(args(5))
                hata = vt.Calistir(File.ReadAllText(args(4)), Nothing, New TdsYazici, False)
            End Using
            If hata IsNot Nothing Then
                File.Delete(Veritabani.Dosya(args(5)))
                Console.Error.WriteLine(args(4) & ": " & hata)
                Environment.Exit(1)
            End If
        End If
        Dim dinleyici As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        dinleyici.Start()
        Console.WriteLine("SQL Server stand-in: 127.0.0.1," & args(0) & " " & VeriKlasoru)
        Do
            Dim istemci As TcpClient = dinleyici.AcceptTcpClient()
            Dim baglanti As New TdsBaglanti(istemci)
            Dim is_ As New Threading.Thread(AddressOf baglanti.Calis) With {.IsBackground = True}
            is_.Start()
        Loop
    End Sub
End Module

Public Class TdsBaglanti
    Const PRELOGIN As Byte = &H12, LOGIN7 As Byte = &H10, SQLBATCH As Byte = &H1, RPCISTEGI As Byte = &H3, CEVAP As Byte = &H4
    Private ReadOnly istemci As TcpClient
    Private ReadOnly akis As NetworkStream
    Private vt As Veritabani

    Public Sub New(tcp As TcpClient)
        istemci = tcp
        akis = tcp.GetStream()
    End Sub

    Public Sub Calis()
        Try
            Do
                Dim tip, durum As Byte
                Dim mesaj As Byte() = MesajOku(tip, durum)
                If mesaj Is Nothing Then Exit Do
                ' Status 0x08/0x10: a pooled connection is reused and its session is reset.
                If (durum And &H18) <> 0 AndAlso vt IsNot Nothing Then vt.Sifirla()
                Select Case tip
                    Case PRELOGIN : OnGiris()
                    Case LOGIN7 : If Not Giris(mesaj) Then Exit Do
                    Case SQLBATCH : Batch(mesaj)
                    Case RPCISTEGI : Rpc(mesaj)
                    ' Any other packet type, an attention (cancel) packet included, ends the
                    ' connection in this stub. SQL Server instead answers an attention with a DONE
                    ' token and keeps the session.
                    Case Else : Exit Do
                End Select
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex.ToString)
        Finally
            If vt IsNot Nothing Then vt.Dispose()
            istemci.Close()
        End Try
    End Sub

    Private Function MesajOku(ByRef tip As Byte, ByRef durum As Byte) As Byte()
        Dim govde As New MemoryStream
        durum = 0
        Do
            Dim baslik As Byte() = TamOku(8)
            If baslik Is Nothing Then Return Nothing
            tip = baslik(0)
            durum = durum Or baslik(1)
            Dim parca As Byte() = TamOku(baslik(2) * 256 + baslik(3) - 8)
            If parca Is Nothing Then Return Nothing
            govde.Write(parca, 0, parca.Length)
            If (baslik(1) And 1) <> 0 Then Return govde.ToArray()
        Loop
    End Function

    Private Function TamOku(uzunluk As Integer) As Byte()
        Dim tampon(uzunluk - 1) As Byte
        Dim okunan As Integer = 0
        While okunan < uzunluk
            Dim n As Integer = akis.Read(tampon, okunan, uzunluk - okunan)
            If n <= 0 Then Return Nothing
            okunan += n
        End While
        Return tampon
    End Function

    ''' <summary>Sends the tokens as TDS packets of at most 4096 bytes.</summary>
    Private Sub Gonder(y As TdsYazici)
        Dim veri As Byte() = y.Bayt()
        Dim konum As Integer = 0
        Dim sira As Byte = 1
        Do
            Dim boy As Integer = Math.Min(4096 - 8, veri.Length - konum)
            Dim son As Boolean = konum + boy >= veri.Length
            Dim paket(boy + 7) As Byte
            paket(0) = CEVAP
            paket(1) = If(son, 1, 0)
            paket(2) = (boy + 8) >> 8
            paket(3) = (boy + 8) And &HFF
            paket(6) = sira
            Array.Copy(veri, konum, paket, 8, boy)
            akis.Write(paket, 0, paket.Length)
            konum += boy
            sira = (sira + 1) And &HFF
            If son Then Exit Do
        Loop
    End Sub

    ''' <summary>PRELOGIN answer: version 14.0, encryption not supported, no MARS.</summary>
    Private Sub OnGiris()
        Dim y As New TdsYazici
        y.Bayt({0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                14, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
        Gonder(y)
    End Sub

    Private Function Giris(mesaj As Byte()) As Boolean
        Dim Alan = Function(konum As Integer) Encoding.Unicode.GetString(mesaj, BitConverter.ToUInt16(mesaj, konum), BitConverter.ToUInt16(mesaj, konum + 2) * 2)
        Dim kullanici As String = Alan(40)
        Dim sifreBayt(BitConverter.ToUInt16(mesaj, 46) * 2 - 1) As Byte
        For i As Integer = 0 To sifreBayt.Length - 1
            Dim b As Integer = mesaj(BitConverter.ToUInt16(mesaj, 44) + i) Xor &HA5
            sifreBayt(i) = ((b << 4) Or (b >> 4)) And &HFF
        Next
        Dim veritabaniAdi As String = Alan(68)
        If veritabaniAdi = "" Then veritabaniAdi = "master"
        Dim y As New TdsYazici
        If kullanici <> Kullanici OrElse Encoding.Unicode.GetString(sifreBayt) <> Sifre Then
            y.Hata("Login failed for user '" & kullanici & "'.", 14, 18456)
            y.Done(TdsYazici.TOKEN_DONE, TdsYazici.DONE_ERROR, 0)
            Gonder(y)
            Return False
        End If
        Try
            vt = New Veritabani(veritabaniAdi)
        Catch ex As SqlHatasi
            y.Hata(ex.Message, 14, 4060)
            y.Done(TdsYazici.TOKEN_DONE, TdsYazici.DONE_ERROR, 0)
            Gonder(y)
            Return False
        End Try
        y.OrtamDegisti(1, veritabaniAdi)
        y.Ortam(7, {9, 4, &HD0, 0, &H34})
        ' This stub always reports a packet size of 4096, whatever the client asked for in LOGIN7,
        ' whereas SQL Server grants the requested size within its limits.
        y.OrtamDegisti(4, "4096")
        y.GirisOnayi()
        y.Done(TdsYazici.TOKEN_DONE, 0, 0)
        Gonder(y)
        Return True
    End Function

    Private Sub Batch(mesaj As Byte())
        Dim bas As Integer = BitConverter.ToInt32(mesaj, 0)
        Dim y As New TdsYazici
        vt.Calistir(Encoding.Unicode.GetString(mesaj, bas, mesaj.Length - bas), Nothing, y, False)
        y.Done(TdsYazici.TOKEN_DONE, 0, 0)
        Gonder(y)
    End Sub

    ''' <summary>An RPC: only sp_executesql, whose first two parameters are the statement and its declarations.</summary>
    Private Sub Rpc(mesaj As Byte())
        Dim r As New BinaryReader(New MemoryStream(mesaj), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim adUzunlugu As Integer = r.ReadUInt16()
        Dim yordam As String = If(adUzunlugu = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), New String(r.ReadChars(adUzunlugu)))
        r.ReadUInt16()
        Dim degerler As New List(Of Object)
        Dim parametreler As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim isim As New String(r.ReadChars(r.ReadByte()))
            ' The status byte is skipped, so output parameters are never sent back, unlike SQL
            ' Server, which returns their values.
            r.ReadByte()
            Dim deger As Object = ParametreOku(r)
            degerler.Add(deger)
            If degerler.Count > 2 Then parametreler(isim) = deger
        End While
        Dim y As New TdsYazici
        Dim durum As Integer = 0
        ' Only sp_executesql runs here; every other procedure fails with error 2812, including
        ' ones that SQL Server has built in.
        If Not yordam.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse degerler.Count = 0 Then
            y.Hata("Could not find stored procedure '" & yordam & "'.", 16, 2812)
            durum = TdsYazici.DONE_ERROR
        ElseIf vt.Calistir(degerler(0), parametreler, y, True) IsNot Nothing Then
            durum = TdsYazici.DONE_ERROR
        End If
        y.DonusDurumu(0)
        y.Done(TdsYazici.TOKEN_DONEPROC, durum, 0)
        Gonder(y)
    End Sub

    ''' <summary>One RPC parameter value: character types (also as PLP and NTEXT) and the fixed-length number types.</summary>
    Private Function ParametreOku(r As BinaryReader) As Object
        Dim tip As Byte = r.ReadByte()
        Select Case tip
            Case TdsYazici.NVARCHAR, &HEF, &HA7, &HAF
                Dim enUzun As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bayt As Byte()
                If enUzun = &HFFFF Then
                    If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
                    Dim plp As New MemoryStream
                    Do
                        Dim parca As Integer = r.ReadInt32()
                        If parca = 0 Then Exit Do
                        plp.Write(r.ReadBytes(parca), 0, parca)
                    Loop
                    bayt = plp.ToArray()
                Else
                    Dim uzunluk As Integer = r.ReadUInt16()
                    If uzunluk = &HFFFF Then Return Nothing
                    bayt = r.ReadBytes(uzunluk)
                End If
                ' Varchar and text values are decoded as Latin-1 whatever the skipped collation
                ' bytes say, whereas SQL Server uses the collation's code page.
                Return If(tip = TdsYazici.NVARCHAR OrElse tip = &HEF, Encoding.Unicode.GetString(bayt), Encoding.GetEncoding(28591).GetString(bayt))
            Case &H63
                r.ReadInt32()
                r.ReadBytes(5)
                Dim uzunluk As Integer = r.ReadInt32()
                If uzunluk = -1 Then Return Nothing
                Return Encoding.Unicode.GetString(r.ReadBytes(uzunluk))
            Case TdsYazici.INTN, TdsYazici.FLTN, &H68
                r.ReadByte()
                Dim uzunluk As Integer = r.ReadByte()
                Dim bayt As Byte() = r.ReadBytes(uzunluk)
                If uzunluk = 0 Then Return Nothing
                If tip = TdsYazici.FLTN Then Return If(uzunluk = 8, BitConverter.ToDouble(bayt, 0), CDbl(BitConverter.ToSingle(bayt, 0)))
                Dim sayi As Long = 0
                For i As Integer = uzunluk - 1 To 0 Step -1
                    sayi = (sayi << 8) Or bayt(i)
                Next
                If uzunluk < 8 AndAlso (bayt(uzunluk - 1) And &H80) <> 0 AndAlso tip = TdsYazici.INTN Then sayi -= 1L << (uzunluk * 8)
                Return sayi
        End Select
        ' Other types, dates and decimals among them, throw here and Calis then drops the
        ' connection, whereas SQL Server accepts them.
        Throw New IOException("parameter type " & tip & " is not supported")
    End Function
End Class
