''' <summary>Receipts, collections without invoice, end of day and exchanges sent by a POS.</summary>
<Collection("Servis")>
Public Class RstDataisleTestleri
    ''' <summary>
    ''' A day-first date shared by every table; the FATFIS check reads it back as 15.12.2026
    ''' 17:40:00.
    ''' </summary>
    Private Const TARIH As String = "TARIH=15.12.2026 17:40"

    Private Function Fis(fisno As String) As DataSet
        Dim ds As New DataSet
        ' The header's POS-side ID is 7. The title holds an apostrophe and NETTOT a decimal comma,
        ' and both must come back unchanged.
        TabloEkle(ds, "FATFIS", FATFIS, "ID=7;FISNO=" & fisno & ";POS=K1;" & TARIH & ";CKOD=C900;UNVAN=O'Neil Tekstil;NETTOT=250,5")
        TabloEkle(ds, "FATDETAY", FATDETAY, "ID=11;FATFISREF=7;MREF=1;BREF=1;MKOD=M001;MACK=Gömlek;MIKTAR=2;BRFIYAT=100", "ID=12;FATFISREF=7;MREF=2;BREF=1;MKOD=M002;MACK=Pantolon;MIKTAR=1;BRFIYAT=50,5")
        TabloEkle(ds, "FATIND", "FREF SREF TIP SIRA ITIP IORN ITUT", "FREF=7;SREF=11;ITUT=10", "FREF=7;SREF=0;ITUT=5")
        TabloEkle(ds, "FATSERILOT", "FISREF LINEREF TUR KOD ACK MIKTAR SLTIP MREF SLREF INTRANSREF INSLTRANSREF SONKULTAR LOCREF LOCCODE", "FISREF=7;LINEREF=11;KOD=LOT1;SONKULTAR=31.12.2027")
        ' These rows carry FATREF=7, the POS-side header ID, and each must be stored under the new
        ' header ID instead.
        TabloEkle(ds, "TAHSILAT", TAHSILAT, "ID=3;FATREF=7;FISNO=" & fisno & ";" & TARIH & ";TUTAR=250,5;POSACK=K1")
        TabloEkle(ds, "PUAN", "TIP FATREF UMKODU PUAN PTUTAR PHTARIH1 PHTARIH2", "FATREF=7;PUAN=25;PHTARIH1=15.12.2026 00:00;PHTARIH2=15.12.2027 00:00")
        TabloEkle(ds, "OKCDATA", "ISLEMTIP ODEMETIP NKTNO FATREF FATNO FISNO ZNO EJNO TARIH SAAT TUTAR BANKNAME KARTNO BKMID BATCHNO STANNO TERMID MERCHID SICIL", "FATREF=7;FISNO=" & fisno & ";" & TARIH)
        TabloEkle(ds, "LOG", "TIP DRM KULREF KUL POSREF POS FISNO TARIH MREF MKOD MACK ISTIP TUTAR", "FISNO=" & fisno & ";" & TARIH & ";TUTAR=1,5")
        ' POSREF comes from the receipt number's length, so a 10-character number gives 9010; this
        ' lets the test find again the row it inserts before uploading.
        TabloEkle(ds, "POSSATISGONDER", "POSREF", "POSREF=" & fisno.Length + 9000)
        Return ds
    End Function

    ''' <summary>Uploads the receipt and returns the DATAYAZ table of the ok frame.</summary>
    Private Function FisGonder(pos As Pos, ds As DataSet) As DataTable
        Return CevapTablosu(pos.Gonder(Mesaj("FaturaGonder", "K1", ds), "FaturaGonderok", "FaturaGondererr").Single, "FaturaGonderok")
    End Function

    <Fact>
    Public Sub FisYazilirVeTekrariEklenmez()
        Dim fisno As String = "T-" & YeniNo()
        ' The row starts with AKTIF 1, and after the upload it must read 0.
        Sorgu("INSERT INTO POSSATISGONDER VALUES('" & fisno.Length + 9000 & "', '1')")
        Using pos As New Pos
            Dim datayaz = FisGonder(pos, Fis(fisno))
            ' DATAYAZ maps the POS-side ID (ESKIID) to the central one (YENIID), and one receipt
            ' gives one row.
            Assert.Equal("7", datayaz.Rows.Cast(Of DataRow).Single()("ESKIID"))
            Dim yeniid As String = datayaz.Rows(0)("YENIID")
            Dim fatfis = Sorgu("SELECT * FROM FATFIS WHERE FISNO='" & fisno & "'")
            Assert.Equal(yeniid, fatfis.Rows.Cast(Of DataRow).Single()("ID").ToString)
            ' The central row records the POS-side ID in POSID and its own ID in MRKID, with DRM
            ' 3.
            Assert.Equal({"3", yeniid, "7", "250,5", "15.12.2026 17:40:00", "O'Neil Tekstil"}, {"DRM", "MRKID", "POSID", "NETTOT", "TARIH", "UNVAN"}.Select(Function(k) fatfis.Rows(0)(k).ToString))
            Dim detaylar = Sorgu("SELECT ID, MKOD, BRFIYAT FROM FATDETAY WHERE FATFISREF=" & yeniid & " ORDER BY ID")
            Assert.Equal({"M001", "M002"}, detaylar.Rows.Cast(Of DataRow).Select(Function(r) r("MKOD").ToString))
            ' BRFIYAT, sent as 50,5, comes back as the Double 50.5.
            Assert.Equal(50.5, detaylar.Rows(1)("BRFIYAT"))
            ' Sorted descending, the remapped line ID comes first and the SREF 0 row, tied to no
            ' line, comes last.
            Assert.Equal({detaylar.Rows(0)("ID").ToString, "0"}, Sorgu("SELECT SREF FROM FATIND WHERE FREF=" & yeniid & " ORDER BY SREF DESC").Rows.Cast(Of DataRow).Select(Function(r) r("SREF").ToString))
            Assert.Equal("LOT1", Sorgu("SELECT KOD FROM FATSERILOT WHERE FISREF=" & yeniid & " AND LINEREF=" & detaylar.Rows(0)("ID")).Rows(0)("KOD"))
            For Each tabloAdi In {"TAHSILAT", "PUAN", "OKCDATA"}
                Assert.Equal(1, Sorgu("SELECT ID FROM " & tabloAdi & " WHERE FATREF=" & yeniid).Rows.Count)
            Next
            Assert.Equal(1, Sorgu("SELECT ID FROM LOG WHERE FISNO='" & fisno & "'").Rows.Count)
            Assert.Equal(0, Sorgu("SELECT AKTIF FROM POSSATISGONDER WHERE POSREF=" & fisno.Length + 9000).Rows(0)("AKTIF"))

            ' The same receipt again maps to the ID it already has and adds no row.
            datayaz = FisGonder(pos, Fis(fisno))
            Assert.Equal({"7", yeniid}, {datayaz.Rows(0)("ESKIID"), datayaz.Rows(0)("YENIID")})
            Assert.Equal(1, Sorgu("SELECT ID FROM FATFIS WHERE FISNO='" & fisno & "'").Rows.Count)
            Assert.Equal(2, Sorgu("SELECT ID FROM FATDETAY WHERE FATFISREF=" & yeniid).Rows.Count)
            Assert.Equal(1, Sorgu("SELECT ID FROM LOG WHERE FISNO='" & fisno & "'").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SatiriYazilamayanFisGeriAlinir()
        Dim fisno As String = "T-" & YeniNo()
        Dim ds As DataSet = Fis(fisno)
        ds.Tables("FATDETAY").Rows(1)("MREF") = "M002"
        Using pos As New Pos
            Assert.Equal(0, FisGonder(pos, ds).Rows.Count)
        End Using
        Assert.Equal(0, Sorgu("SELECT ID FROM FATFIS WHERE FISNO='" & fisno & "'").Rows.Count)
        Assert.Equal(0, Sorgu("SELECT ID FROM TAHSILAT WHERE FISNO='" & fisno & "'").Rows.Count)
    End Sub

    <Fact>
    Public Sub BeklemedekiFisAtlanir()
        ' A receipt number starting with Beklemede is skipped: it gets no mapping row and no
        ' header.
        Dim fisno As String = "Beklemede-" & YeniNo()
        Using pos As New Pos
            Dim datayaz = FisGonder(pos, Fis(fisno))
            Assert.Equal(0, datayaz.Rows.Count)
            Assert.Equal(0, Sorgu("SELECT ID FROM FATFIS WHERE FISNO='" & fisno & "'").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub YanlisSqlSifresiHataCevabiVerir()
        Dim fisno As String = "T-" & YeniNo()
        Dim sifre As String = SqlSifre
        Using pos As New Pos
            Try
                ' With a wrong SQL password the service answers with the err frame naming register
                ' K1. The password is restored in Finally so that later tests still connect.
                SqlSifre = "yanlis"
                Assert.Equal("|FaturaGondererr|K1 Verileri İşlenemedi||", pos.Gonder(Mesaj("FaturaGonder", "K1", Fis(fisno)), "FaturaGonderok", "FaturaGondererr").Single)
            Finally
                SqlSifre = sifre
            End Try
            Assert.Equal(0, Sorgu("SELECT ID FROM FATFIS WHERE FISNO='" & fisno & "'").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub FaturasizTahsilatBirKezYazilir()
        Dim fisno As String = "H-" & YeniNo()
        Dim ds As New DataSet
        ' A payment without an invoice carries no FATREF and is stored with FATREF 0; sending it
        ' twice still leaves one row.
        TabloEkle(ds, "TAHSILATFATURASIZ", TAHSILAT, "FISNO=" & fisno & ";" & TARIH & ";TUTAR=75,25;POSACK=K1;SATEL=O'Neil")
        Using pos As New Pos
            For i As Integer = 1 To 2
                Assert.Equal("|TahsilatGonderok|||", pos.Gonder(Mesaj("TahsilatGonder", "K1", ds), "TahsilatGonderok", "TahsilatGondererr").Single)
            Next
        End Using
        Dim tahsilatlar = Sorgu("SELECT FATREF, TUTAR FROM TAHSILAT WHERE FISNO='" & fisno & "'")
        Assert.Equal({"0", "75,25"}, {tahsilatlar.Rows.Cast(Of DataRow).Single()("FATREF").ToString, tahsilatlar.Rows(0)("TUTAR").ToString})
    End Sub

    ''' <summary>
    ''' Space-separated column names for the DEGISIM and GUNSONU tables built below.
    ''' </summary>
    Private Const DEGISIMKOLON As String = "FISNO TARIH FIS_TARIH FIS_FISNO MREF BARKOD MKOD MACK MIKTAR BIRIM KDV FIYAT BREF FACT1 FACT2 MREF_2 BARKOD_2 MKOD_2 MACK_2 MIKTAR_2 BIRIM_2 KDV_2 FIYAT_2 BREF_2 FACT1_2 FACT2_2 ISYR BLM FBR AMBAR"
    Private Const GUNSONUKOLON As String = "ID FIRMNO TARIH ISYR BLM SATELREF SATEL POSREF POSACK BANK1 BANK1TOP BANK2 BANK2TOP BANK3 BANK3TOP BANKTOP BANKFILITOP KASAREF KASA NAKITATUT NAKITGTUT NAKITCTUT NAKITTOP NAKITSATUT NAKITFILITOP"

    <Fact>
    Public Sub GunsonuYazilirVeTahsilatlariBaglanir()
        ' Random.Next excludes its upper bound, so the local end-of-day ID lies between 100000 and
        ' 999998.
        Dim eid As Integer = New Random().Next(100000, 999999)
        Using pos As New Pos
            ' Two registers send their end of day under the same local ID; each keeps its own payments.
            For Each kasa In {"K2", "K4"}
                Dim ds As New DataSet
                ' Each payment carries GSN equal to the local end-of-day ID. The check at the end
                ' of the next loop expects it to be replaced by the central GUNSONU ID of the same
                ' register.
                TabloEkle(ds, "TAHSILATFATURASIZ", TAHSILAT, "FISNO=G-" & kasa & eid & ";" & TARIH & ";POSACK=" & kasa & ";GSN=" & eid)
                pos.Gonder(Mesaj("TahsilatGonder", kasa, ds), "TahsilatGonderok", "TahsilatGondererr")
            Next
            For Each kasa In {"K2", "K4"}
                Dim gunsonu As New DataSet
                TabloEkle(gunsonu, "GUNSONU", GUNSONUKOLON, "ID=" & eid & ";" & TARIH & ";POSACK=" & kasa & ";SATEL=O'Neil;NAKITTOP=1200,5")
                ' It is sent twice, yet only one GUNSONU row per register may exist for this ID.
                For i As Integer = 1 To 2
                    Assert.Equal("|GunsonuGonderok|||", pos.Gonder(Mesaj("GunsonuGonder", kasa, gunsonu), "GunsonuGonderok", "GunsonuGondererr").Single)
                Next
                Dim yeni = Sorgu("SELECT ID, NAKITTOP FROM GUNSONU WHERE EID=" & eid & " AND POSACK='" & kasa & "'").Rows.Cast(Of DataRow).Single()
                Assert.Equal(1200.5, yeni("NAKITTOP"))
                Assert.Equal(yeni("ID").ToString, Sorgu("SELECT GSN FROM TAHSILAT WHERE FISNO='G-" & kasa & eid & "'").Rows(0)("GSN").ToString)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DegisimFisnoBasinaBirKezYazilir()
        Dim fisno As String = "D-" & YeniNo()
        Dim ds As New DataSet
        ' MACK holds an apostrophe and FIS_TARIH a full timestamp, and both must read back as
        ' sent.
        TabloEkle(ds, "DEGISIM", DEGISIMKOLON,
                  "FISNO=" & fisno & ";" & TARIH & ";FIS_TARIH=10.12.2026 00:00:00;FIS_FISNO=F0001;MKOD=M001;MACK=Levi's Kot;MKOD_2=M003;FIYAT_2=80")
        Using pos As New Pos
            For i As Integer = 1 To 2
                Assert.Equal("|DegisimGonderok|||", pos.Gonder(Mesaj("DegisimGonder", "K1", ds), "DegisimGonderok", "DegisimGondererr").Single)
            Next
        End Using
        Dim degisim = Sorgu("SELECT MKOD, MKOD_2, FIS_TARIH, MACK FROM DEGISIM WHERE FISNO='" & fisno & "'").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"M001", "M003", "10.12.2026 00:00:00", "Levi's Kot"}, {"MKOD", "MKOD_2", "FIS_TARIH", "MACK"}.Select(Function(k) degisim(k).ToString))
    End Sub

    <Fact>
    Public Sub YazilamayanKayitHataCevabiVerir()
        ' A code where a reference number belongs: the row can't be written, and the POS is told so.
        Dim faturasiz As New DataSet, gunsonu As New DataSet, degisim As New DataSet
        ' Each record puts a code where a reference number belongs: CARIREF, POSREF and MREF.
        TabloEkle(faturasiz, "TAHSILATFATURASIZ", TAHSILAT, "FISNO=H-" & YeniNo() & ";" & TARIH & ";POSACK=K1;CARIREF=C002")
        TabloEkle(gunsonu, "GUNSONU", GUNSONUKOLON, "ID=" & New Random().Next(100000, 999999) & ";" & TARIH & ";POSACK=K1;POSREF=K1")
        TabloEkle(degisim, "DEGISIM", DEGISIMKOLON, "FISNO=D-" & YeniNo() & ";" & TARIH & ";FIS_TARIH=10.12.2026 00:00:00;MREF=M001")
        Using pos As New Pos
            ' Each tuple pairs a message name with its data set, and the expected frame names are
            ' built by appending ok or err to that name.
            For Each gonderi In {("TahsilatGonder", faturasiz), ("GunsonuGonder", gunsonu), ("DegisimGonder", degisim)}
                Assert.Equal("|" & gonderi.Item1 & "err|K1 Verileri İşlenemedi||", pos.Gonder(Mesaj(gonderi.Item1, "K1", gonderi.Item2), gonderi.Item1 & "ok", gonderi.Item1 & "err").Single)
            Next
        End Using
    End Sub
End Class
