Imports System.Collections.Concurrent
Imports WebSocketSharp

''' <summary>Starts the service's server routine once, without the window, for all the tests.</summary>
Public Class ServisFixture
    Public Sub New()
        ayarlarioku()
        Assert.True(ServisBaslat())
    End Sub
End Class

<CollectionDefinition("Servis")>
Public Class ServisCollection
    Implements ICollectionFixture(Of ServisFixture)
End Class

''' <summary>A POS: sends one message and collects the frames that come back.</summary>
Public Class Pos
    Implements IDisposable
    Private ws As New WebSocket("ws://127.0.0.1:" & ServisPort & "/")
    Private gelenler As New BlockingCollection(Of String)

    Public Sub New()
        AddHandler ws.OnMessage, Sub(s, e) gelenler.Add(e.Data)
        ws.Connect()
    End Sub

    ''' <summary>Sends the message and returns the frames up to and including the first whose tag is one of sonEtiketler.</summary>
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

    ''' <summary>True when nothing comes back within the wait.</summary>
    Public Function Sessiz(mesaj As String) As Boolean
        ws.Send(mesaj)
        Return gelenler.TryTake(Nothing, 2000) = False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ws.Close()
    End Sub
End Class

<Collection("Servis")>
Public Class AmbarToplamTestleri
    <Fact>
    Public Sub EksikEtiketHataCevabiVerir()
        Using pos As New Pos
            Dim cevap = pos.Gonder("|AmbarToplam|<FIRMNR>1<FIRMNR>||", "AmbarToplamok", "AmbarToplamerr")
            Assert.Equal(1, cevap.Count)
            Assert.StartsWith("|AmbarToplamerr|", cevap(0))
            Assert.EndsWith("||", cevap(0))
        End Using
    End Sub
End Class

<Collection("Servis")>
Public Class AmbarToplamOkTestleri
    <Fact>
    Public Sub HerAmbarIcinToplamVerir()
        Using pos As New Pos
            Dim cevap = pos.Gonder("|AmbarToplam|<LOGICALREF>1<LOGICALREF><DIVISNR>0<DIVISNR><FACTNR>0<FACTNR><FIRMNR>1<FIRMNR>||", "AmbarToplamok", "AmbarToplamerr")
            Assert.Equal("|AmbarToplamok|<BAKIYE>8<BAKIYE><AMBARNO>0<AMBARNO><AMBAR>Merkez Ambar<AMBAR>#<BAKIYE>4,5<BAKIYE><AMBARNO>1<AMBARNO><AMBAR>Mağaza Ambarı<AMBAR>#<BAKIYE><BAKIYE><AMBARNO>2<AMBARNO><AMBAR>Depo<AMBAR>#||", cevap.Last)
        End Using
    End Sub
End Class
