Imports System.Collections.Concurrent
Imports WebSocketSharp

''' <summary>Starts the service's server routine once, without the window, for all the tests.</summary>
Public Class ServisFixture
    Implements IDisposable
    Public Sub New()
        ayarlarioku()
        Assert.True(ServisBaslat())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ServisDurdur()
    End Sub
End Class

<CollectionDefinition("Servis")>
Public Class ServisCollection
    Implements ICollectionFixture(Of ServisFixture)
End Class

''' <summary>A POS: sends messages and collects the frames that come back.</summary>
Public Class Pos
    Implements IDisposable
    Private ws As New WebSocket("ws://127.0.0.1:" & ServisPort & "/")
    Private gelenler As New BlockingCollection(Of String)

    Public Sub New()
        AddHandler ws.OnMessage, Sub(s, e) gelenler.Add(e.Data)
        ws.Connect()
    End Sub

    ''' <summary>Sends the message and returns the frames up to the first whose tag is one of sonEtiketler.</summary>
    Public Function Gonder(mesaj As String, ParamArray sonEtiketler() As String) As List(Of String)
        ws.Send(mesaj)
        Dim cevaplar As New List(Of String)
        Dim cevap As String = Nothing
        While gelenler.TryTake(cevap, 30000)
            cevaplar.Add(cevap)
            If sonEtiketler.Contains(Split(cevap, "|")(1)) Then Return cevaplar
        End While
        Return cevaplar
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ws.Close()
    End Sub
End Class

''' <summary>What the tests share: store database queries, POS DataSets as XML, replies read back.</summary>
Public Module TestYardimci
    Public Const FATFIS As String = "ID TIP FIRMNO POSREF POS FISNO TARIH BELNO ISYR BLM FBR AMBAR OZKOD YETKOD SATEL SATELREF CARIREF CKOD UNVAN ENTEGSET LFISREF SFISREF DH PROFILID ODMPLREF CRINDORAN CRINDTIP TRCURR TRRATE TRNET REPORTRATE REPOTNET GINDTOP INDTOP INDLITOP KDVTOP GROSTOT NETTOT DNETTOT LFISNO THSTIP PSR UYEKOD ACK1 ACK2 GUID TASIYICI ZNO LSATELREF"
    Public Const FATDETAY As String = "ID TIP FATFISREF MREF MKOD MACK MIKTAR BIRIM BREF BSETREF FACT1 FACT2 AMBAR BRFIYAT DBRFIYAT DNO DKUR KDV KDVDHL TUTAR DTUTAR KDVTUTAR MATRAH NETTUTAR TOPIND IZLEME LFISREF KREF KTUR ORJBRFIYAT MANFLAG LINEACK VARYANTREF VARYANTKOD VARYANTACK LINETYPE PREVLINEREF PREVLINENO KAMPANYA_REF_NO ALTSTOK_REF ANASTOK_REF ORDTRANSREF ORDFICHEREF BEDAVA LOCTRACKING"
    Public Const TAHSILAT As String = "ID FIRMNO FISNO TARIH FISTIP TIP ISYR BLM OZKOD YETKOD SATEL CARIREF CKOD UNVAN KASAREF KASA KKBANKREF KKHSPREF KKHSP ACK TUTAR DTUTAR DKUR FATNO FATREF LFISNO LFISREF POSREF POSACK GSN NKT PUSTU ODMREF ODMKOD ZNO ODEMEYEREL TRCURR"

    Function YeniNo() As String
        Return Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Rows of a query on the store database.</summary>
    Function Sorgu(sql As String) As DataTable
        Dim dt As New DataTable
        Using baglanti As New SqlClient.SqlConnection(rcon)
            baglanti.Open()
            dt.Load(New SqlClient.SqlCommand(sql, baglanti).ExecuteReader())
        End Using
        Return dt
    End Function

    ''' <summary>Adds a text table to the POS DataSet: every column "0" unless a row "KOLON=değer;..." sets it.</summary>
    Sub TabloEkle(ds As DataSet, ad As String, kolonlar As String, ParamArray satirlar() As String)
        Dim dt = ds.Tables.Add(ad)
        For Each kolon In kolonlar.Split(" "c)
            dt.Columns.Add(kolon).DefaultValue = "0"
        Next
        For Each satir In satirlar
            Dim r = dt.NewRow()
            For Each alan In satir.Split(";"c)
                r(Split(alan, "=")(0)) = Split(alan, "=", 2)(1)
            Next
            dt.Rows.Add(r)
        Next
    End Sub

    ''' <summary>The message of an upload: "|komut|&lt;KASA&gt;kasa&lt;KASA&gt;XML||".</summary>
    Function Mesaj(komut As String, kasa As String, ds As DataSet) As String
        Dim sw As New IO.StringWriter
        ds.WriteXml(sw, XmlWriteMode.WriteSchema)
        Return "|" & komut & "|<KASA>" & kasa & "<KASA>" & sw.ToString & "||"
    End Function

    ''' <summary>The DataTable XML that a "|etiket|XML||" reply carries.</summary>
    Function CevapTablosu(cevap As String, etiket As String) As DataTable
        Assert.StartsWith("|" & etiket & "|", cevap)
        Dim dt As New DataTable
        dt.ReadXml(New IO.StringReader(cevap.Substring(etiket.Length + 2, cevap.Length - etiket.Length - 4)))
        Return dt
    End Function
End Module

<Collection("Servis")>
Public Class AmbarToplamTestleri
    <Fact>
    Public Sub HerAmbarIcinToplamVerir()
        Using pos As New Pos
            ' Warehouse 2 has no total; INVENNO -1, a later date and another division's warehouse 5 are left out.
            Dim cevap = pos.Gonder("|AmbarToplam|<LOGICALREF>1<LOGICALREF><DIVISNR>0<DIVISNR><FACTNR>0<FACTNR><FIRMNR>1<FIRMNR>||", "AmbarToplamok", "AmbarToplamerr")
            Assert.Equal("|AmbarToplamok|<BAKIYE>8<BAKIYE><AMBARNO>0<AMBARNO><AMBAR>Merkez Ambar<AMBAR>#<BAKIYE>4,5<BAKIYE><AMBARNO>1<AMBARNO><AMBAR>Mağaza Ambarı<AMBAR>#<BAKIYE><BAKIYE><AMBARNO>2<AMBARNO><AMBAR>Depo<AMBAR>#||", cevap.Single)
        End Using
    End Sub

    <Fact>
    Public Sub EksikEtiketHataCevabiVerir()
        Using pos As New Pos
            Dim cevap = pos.Gonder("|AmbarToplam|<FIRMNR>1<FIRMNR>||", "AmbarToplamok", "AmbarToplamerr")
            Assert.StartsWith("|AmbarToplamerr|", cevap.Single)
            Assert.EndsWith("||", cevap.Single)
        End Using
    End Sub
End Class
