''' <summary>degisimurunyukle, and DataHazirla, which fills the barcodes degisimurunyukle sends.</summary>
<Collection("Servis")>
Public Class DegisimUrunTestleri
    ''' <summary>
    ''' Each tag is a bare marker on both sides of its value. String.Format takes the caller's
    ''' Object array as its argument list, so the values go in the order phone, customer code,
    ''' barcode, invoice number. Fewer than four make {3} throw FormatException, and any extra
    ''' values are ignored.
    ''' </summary>
    Private Const ETIKETLER As String = "<TELNO>{0}<TELNO><CARIKODU>{1}<CARIKODU><BARKOD>{2}<BARKOD><FATURANO>{3}<FATURANO>"

    ''' <summary>Uploads a receipt of the customer, one line per item code, and returns its number.</summary>
    Private Function FisGonder(pos As Pos, ckod As String, ParamArray mkodlar() As String) As String
        Dim fisno As String = "E-" & YeniNo()
        Dim ds As New DataSet
        TabloEkle(ds, "FATFIS", FATFIS, "ID=1;FISNO=" & fisno & ";POS=K3;TARIH=14.12.2026 10:30;CKOD=" & ckod)
        ' Lines are numbered from 1 and take their MREF from the item code's digits: M003 gives
        ' Val("003") = 3. Every line points at header ID 1 and sends a quantity written with a
        ' decimal comma.
        TabloEkle(ds, "FATDETAY", FATDETAY, mkodlar.Select(Function(m, i) "ID=" & i + 1 & ";FATFISREF=1;MREF=" & Val(m.Substring(1)) & ";BREF=1;MKOD=" & m & ";MIKTAR=1,5").ToArray)
        CevapTablosu(pos.Gonder(Mesaj("FaturaGonder", "K3", ds), "FaturaGonderok", "FaturaGondererr").Single, "FaturaGonderok")
        Return fisno
    End Function

    Private Function Yukle(pos As Pos, ParamArray degerler() As Object) As DataTable
        Return CevapTablosu(pos.Gonder("|degisimurunyukle|" & String.Format(ETIKETLER, degerler) & "||", "degisimurunyukleok", "degisimurunyukleerr").Single, "degisimurunyukleok")
    End Function

    <Fact>
    Public Sub TelefonCariKoduVeFisNumarasiIleSatirlarGelir()
        Using pos As New Pos
            Dim fisno As String = FisGonder(pos, "C003", "M002")
            Dim digeri As String = FisGonder(pos, "C002", "M001", "M003")

            Dim satirlar = Yukle(pos, "0532 777 88 99", "", "", "")
            ' ToString uses the current culture, so "1,5" and the day-first date hold only where
            ' it writes a decimal comma and day.month.year dates. The Double type asserted next
            ' shows that MIKTAR travels as a number, not as text.
            Assert.Equal({fisno, "M002", "1,5", "14.12.2026 10:30:00"}, {"FIS_FISNO", "MKOD", "MIKTAR", "FIS_TARIH"}.Select(Function(k) satirlar.Rows.Cast(Of DataRow).Single()(k).ToString))
            Assert.Equal(GetType(Double), satirlar.Columns("MIKTAR").DataType)

            ' The customer code alone and the receipt number alone each find both lines of the
            ' second receipt, in item order.
            Assert.Equal({"M001", "M003"}, Yukle(pos, "", "C002", "", "").Rows.Cast(Of DataRow).Select(Function(r) r("MKOD").ToString))
            Assert.Equal({"M001", "M003"}, Yukle(pos, "", "", digeri, "").Rows.Cast(Of DataRow).Select(Function(r) r("MKOD").ToString))
        End Using
    End Sub

    <Fact>
    Public Sub TelefonOzelKoduTutmayanCariyiBulmaz()
        ' The service reads these two settings, and so do the other tests. Their values are saved
        ' here and put back in Finally, even when an assertion fails.
        Dim ozkod As String = paramcariozkod, ozkodno As String = paramcariozkodno
        Using pos As New Pos
            FisGonder(pos, "C003", "M001")
            ' A sale without a customer: a phone that finds no card must not bring its lines.
            FisGonder(pos, "", "M002")
            Try
                paramcariozkod = "TOPTAN, BAYI"
                paramcariozkodno = "1"
                ' The same phone finds nothing under TOPTAN, BAYI and finds rows under PERAKENDE,
                ' BAYI, so whether the phone's customer is found depends on this list.
                Assert.Equal(0, Yukle(pos, "05327778899", "", "", "").Rows.Count)
                paramcariozkod = "PERAKENDE, BAYI"
                Assert.NotEqual(0, Yukle(pos, "05327778899", "", "", "").Rows.Count)
            Finally
                paramcariozkod = ozkod
                paramcariozkodno = ozkodno
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FaturaNumarasiIleErpSatirlariGelir()
        Using pos As New Pos
            ' Only LINETYPE 0 lines of an invoice with TRCODE 7 or 8; F0003 is a purchase (TRCODE 1).
            Dim satirlar = Yukle(pos, "0532 777 88 99", "", "", "F0001")
            Assert.Equal({"M001|Gömlek|2|Adet|100|F0001", "M002|Pantolon|1|Adet|250|F0001"},
                         satirlar.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", {"MKOD", "MACK", "MIKTAR", "BIRIM", "BRFIYAT", "FIS_FISNO"}.Select(Function(k) r(k).ToString))))
            Assert.Equal(0, Yukle(pos, "", "", "", "F0003").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub EksikEtiketHataCevabiVerir()
        Using pos As New Pos
            Assert.StartsWith("|degisimurunyukleerr|", pos.Gonder("|degisimurunyukle|<TELNO>1<TELNO>||", "degisimurunyukleok", "degisimurunyukleerr").Single)
        End Using
    End Sub

    <Fact>
    Public Sub DataHazirlaBarkodlariErptenKopyalar()
        Using pos As New Pos
            ' Emptying BARKOD first makes the mevcut request below find no prepared data for
            ' register 7, and gives the yeni request a known count of copied barcodes.
            Sorgu("DELETE FROM BARKOD")
            Dim cevap = pos.Gonder("|DataHazirla|<GNC>mevcut<GNC><POS>7<POS>||", "DataHazirlaok", "Error")
            Assert.Equal("|Error|7 Numaralı Kasa İçin Hazır Data Bulunamadı||", cevap.Single)

            cevap = pos.Gonder("|DataHazirla|<GNC>yeni<GNC><POS>7<POS>||", "DataHazirlaok", "Error")
            Assert.Equal("|DataHazirlaok|||", cevap.Last)
            Assert.Equal("|ProgressWeb|100||", cevap.Last(Function(c) c.StartsWith("|ProgressWeb|")))
            Assert.Contains("|ProgressWebTex|4 Barkod Yazıldı||", cevap)
            Assert.Equal("8690000000042", Sorgu("SELECT BARCODE FROM BARKOD WHERE ITEMREF=1 AND UNITLINEREF=2").Rows(0)("BARCODE"))

            Dim fisno As String = FisGonder(pos, "C001", "M002")
            ' FisGonder sends M002 with MREF=2 and BREF=1, and its line comes back carrying the
            ' barcode copied for it.
            Assert.Equal("8690000000028", Yukle(pos, "", "", fisno, "").Rows(0)("BARKOD"))
            ' Once barcodes exist, mevcut answers with the ok frame alone, and a request without a
            ' POS tag is refused.
            Assert.Equal({"|DataHazirlaok|||"}, pos.Gonder("|DataHazirla|<GNC>mevcut<GNC><POS>7<POS>||", "DataHazirlaok", "Error"))
            Assert.StartsWith("|Error|", pos.Gonder("|DataHazirla|<GNC>yeni<GNC>||", "DataHazirlaok", "Error").Single)
        End Using
    End Sub
End Class
