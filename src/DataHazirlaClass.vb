' Relays a WebSocket client's data-preparation request to a LocalDataHazirlama.localdatahazirla
' worker and sends the worker's events back over the same session. DataHazirla stores the session
' and reads tagged segments from the request text. For "yeni" it copies global connection and
' query settings into the worker, then calls Start and then Basla; for "mevcut" it calls
' MevcutStart with the POS value. Each of the four worker events handled here becomes a
' pipe-delimited frame sent to session_. Because session_ is overwritten on every call, later
' events go to the session that called most recently.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports SuperWebSocket

Public Class DataHazirlaClass
    Implements IDisposable
    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to this one worker, which is created with the
    ''' instance and reused by every DataHazirla call.
    ''' </summary>
    Dim WithEvents LocalDataHazirlama_ As New LocalDataHazirlama.localdatahazirla
    ''' <summary>
    ''' Holds the latest caller's session; DataHazirla replaces it on every call, and every event
    ''' handler sends through it.
    ''' </summary>
    Dim session_ As New WebSocketSession

    Public Sub DataHazirla(session As WebSocketSession, datasettex As String)
        session_ = session
        ' Stays "0" when the request has no <RCEK> tag, because indexing the Split result at 1
        ' then throws and the empty Catch ignores it. With "x<RCEK>1<RCEK>" the value becomes "1".
        Dim istekresimcek = "0"
        Try
            istekresimcek = Split(datasettex, "<RCEK>")(1)
        Catch ex As Exception
        End Try
        ' Logs the full raw request before any parsing, so malformed requests still leave a trace.
        hatayaz("DataHazirla  datasettex " & datasettex)
        Try
            ' GNC and POS are both required, even for "yeni". If either is missing, control goes
            ' to the Catch below, which logs it and sends an Error frame to the client.
            Dim GNC_ As String = Split(datasettex, "<GNC>")(1)
            Dim postokencode As String = Split(datasettex, "<POS>")(1)
            ' A GNC value other than "yeni" or "mevcut" matches neither branch, so nothing runs
            ' and no frame is sent.
            If GNC_ = "yeni" Then
                ' durdur is cleared before a new run so a stop flag left over from an earlier run
                ' on this worker does not apply.
                LocalDataHazirlama_.durdur = False

                ' These settings are copied only on "yeni"; the "mevcut" branch uses whatever this
                ' worker received in the last "yeni" call on this instance.
                LocalDataHazirlama_.con = Lfiscon
                LocalDataHazirlama_.maincon = maincon
                LocalDataHazirlama_.rcon = rcon
                LocalDataHazirlama_.Rstfirma = Rstfirma
                LocalDataHazirlama_.sorgufirmalı = sorgufirmalı
                LocalDataHazirlama_.sorgufirmalıdonemlı = sorgufirmalıdonemlı
                LocalDataHazirlama_.sorgufirmalıdonemlıwiev = sorgufirmalıdonemlıwiev
                LocalDataHazirlama_.firmasec = firmasec


                LocalDataHazirlama_.doviztablosecimi = doviztablosecimi
                LocalDataHazirlama_.istekresimcek = istekresimcek
                LocalDataHazirlama_.Start()

                LocalDataHazirlama_.Basla()
            ElseIf GNC_ = "mevcut" Then
                LocalDataHazirlama_.MevcutStart(postokencode)
            End If

        Catch ex As Exception
            hatayaz("DataHazirla Hata Oluştu. " + Err.Description + Environment.NewLine + Err.GetException.StackTrace.ToString + Environment.NewLine)
            session_.Send("|Error|" & ex.Message & "||")
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Yinelenen çağrıları algılamak için

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' No resources are released here; only the flag is set.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
        ' Forces a full garbage collection on every Dispose call, which blocks the calling thread
        ' until the collection finishes.
        GC.Collect()
    End Sub
#End Region

    ''' <summary>
    ''' Each handler wraps the worker's value as |Tag|value||, the same frame layout the Catch in
    ''' DataHazirla uses for errors.
    ''' </summary>
    Private Sub LocalDataHazirlama__Error_(Value As String) Handles LocalDataHazirlama_.Error_
        session_.Send("|Error|" & Value & "||")
    End Sub

    ''' <summary>
    ''' DataEnd carries no value, so the completion frame has empty payload fields.
    ''' </summary>
    Private Sub LocalDataHazirlama__DataEnd() Handles LocalDataHazirlama_.DataEnd
        session_.Send("|DataHazirlaok|||")
    End Sub

    Private Sub LocalDataHazirlama__ProgressWeb(Value As String) Handles LocalDataHazirlama_.ProgressWeb
        session_.Send("|ProgressWeb|" & Value & "||")
    End Sub

    Private Sub LocalDataHazirlama__ProgressWebTex(Value As String) Handles LocalDataHazirlama_.ProgressWebTex
        session_.Send("|ProgressWebTex|" & Value & "||")
    End Sub
End Class
