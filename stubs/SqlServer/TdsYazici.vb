' Stand-in for SQL Server: writes the TDS tokens of an answer (login, errors, result sets, DONE).
Imports System.Globalization

Public Class TdsKolon
    Public ReadOnly Ad As String
    Public ReadOnly Tip As Byte
    Public Sub New(kolonAdi As String, tdsTipi As Byte)
        Ad = kolonAdi
        Tip = tdsTipi
    End Sub
End Class

Public Class TdsYazici
    Public Const TOKEN_DONE As Byte = &HFD, TOKEN_DONEPROC As Byte = &HFE, TOKEN_DONEINPROC As Byte = &HFF
    Public Const DONE_MORE As Integer = 1, DONE_ERROR As Integer = 2, DONE_COUNT As Integer = &H10
    Public Const INTN As Byte = &H26, FLTN As Byte = &H6D, DATETIMN As Byte = &H6F, NVARCHAR As Byte = &HE7
    Private ReadOnly tampon As New MemoryStream
    Private ReadOnly w As New BinaryWriter(tampon, Encoding.Unicode)

    Public Function Bayt() As Byte()
        Return tampon.ToArray()
    End Function

    Public Sub Bayt(veri As Byte())
        w.Write(veri)
    End Sub

    Private Sub BMetin(metin As String)
        w.Write(CByte(metin.Length))
        w.Write(Encoding.Unicode.GetBytes(metin))
    End Sub

    ''' <summary>A token whose body starts with its own two-byte length.</summary>
    Private Sub Uzunluklu(token As Byte, govde As Action(Of TdsYazici))
        Dim ic As New TdsYazici
        govde(ic)
        w.Write(token)
        w.Write(CUShort(ic.tampon.Length))
        w.Write(ic.Bayt())
    End Sub

    Public Sub Hata(mesaj As String, sinif As Byte, Optional numara As Integer = 50000)
        Uzunluklu(&HAA, Sub(t)
                             t.w.Write(numara)
                             t.w.Write(CByte(1))
                             t.w.Write(sinif)
                             t.w.Write(CUShort(mesaj.Length))
                             t.w.Write(Encoding.Unicode.GetBytes(mesaj))
                             ' The server name, state and line number are fixed in this stub,
                             ' whatever raised the error.
                             t.BMetin("RPOSSQL")
                             t.BMetin("")
                             t.w.Write(1)
                         End Sub)
    End Sub

    Public Sub Ortam(tip As Byte, yeni As Byte())
        Uzunluklu(&HE3, Sub(t)
                             t.w.Write(tip)
                             t.w.Write(CByte(yeni.Length))
                             t.w.Write(yeni)
                             t.w.Write(CByte(0))
                         End Sub)
    End Sub

    Public Sub OrtamDegisti(tip As Byte, yeni As String)
        Uzunluklu(&HE3, Sub(t)
                             t.w.Write(tip)
                             t.BMetin(yeni)
                             t.BMetin("")
                         End Sub)
    End Sub

    ''' <summary>LOGINACK for TDS 7.4.</summary>
    Public Sub GirisOnayi()
        Uzunluklu(&HAD, Sub(t)
                             t.w.Write(CByte(1))
                             t.w.Write(New Byte() {&H74, 0, 0, 4})
                             t.BMetin("RPOSSQL")
                             t.w.Write(New Byte() {14, 0, 7, &HD0})
                         End Sub)
    End Sub

    Public Sub Done(token As Byte, durum As Integer, satirSayisi As Long)
        w.Write(token)
        w.Write(CUShort(durum))
        w.Write(CUShort(0))
        w.Write(satirSayisi)
    End Sub

    Public Sub DonusDurumu(deger As Integer)
        w.Write(CByte(&H79))
        w.Write(deger)
    End Sub

    Public Sub KolonBilgisi(kolonlar As TdsKolon())
        w.Write(CByte(&H81))
        w.Write(CUShort(kolonlar.Length))
        For Each kolon In kolonlar
            w.Write(0)
            w.Write(CUShort(1))
            w.Write(kolon.Tip)
            ' Each text column is described as nvarchar(max) and every other column with length 8,
            ' so clients see bigint, float and datetime where SQL Server reports the declared type
            ' and length.
            If kolon.Tip = NVARCHAR Then
                w.Write(CUShort(&HFFFF))
                w.Write(New Byte() {9, 4, &HD0, 0, &H34})
            Else
                w.Write(CByte(8))
            End If
            BMetin(kolon.Ad)
        Next
    End Sub

    Public Sub Satir(kolonlar As TdsKolon(), degerler As Object())
        w.Write(CByte(&HD1))
        For k As Integer = 0 To kolonlar.Length - 1
            Dim deger As Object = degerler(k)
            If kolonlar(k).Tip = NVARCHAR Then
                If deger Is Nothing Then
                    w.Write(&HFFFFFFFFFFFFFFFFUL)
                    Continue For
                End If
                Dim bayt As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(deger, CultureInfo.InvariantCulture))
                w.Write(CULng(bayt.Length))
                If bayt.Length > 0 Then
                    w.Write(bayt.Length)
                    w.Write(bayt)
                End If
                w.Write(0)
            ElseIf deger Is Nothing Then
                w.Write(CByte(0))
            Else
                w.Write(CByte(8))
                Select Case kolonlar(k).Tip
                    Case INTN : w.Write(CLng(deger))
                    Case FLTN : w.Write(CDbl(deger))
                    Case DATETIMN
                        Dim tarih = DateTime.ParseExact(deger, Veritabani.IsoTarih, CultureInfo.InvariantCulture)
                        w.Write(CInt((tarih.Date - New DateTime(1900, 1, 1)).TotalDays))
                        w.Write(CUInt(Math.Round(tarih.TimeOfDay.TotalMilliseconds * 0.3)))
                End Select
            End If
        Next
    End Sub
End Class
