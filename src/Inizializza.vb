''' <summary>
''' Runs the startup steps one at a time for an outside caller: creating working folders, fetching
''' missing components, reading the licence, syncing content, loading slides, downloading images and
''' audio, checking for updates and setting the screen resolution. Each public step wraps its work
''' in a Try that logs any exception under "Class.Method" and returns normally, so a failing step
''' does not stop the caller from running the next one. The download steps hook
''' AvanzamentoProgressBar to the progress event of the helper they create, and all of them share
''' the m_ava throttle counter. NoInterfaccia is passed on to helpers and, when set, stops every
''' write to the loading screen. Order matters where shared state is read: DownloadInfo uses the PI
''' and licence number that the licence step loads, and ControlloSincronizzazione does nothing once
''' the offline licence path has set SwCache.
''' </summary>
Public Class Inizializza

    ''' <summary>
    ''' Full type name of this class, joined with each method name to form the location string that
    ''' goes into the error log.
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
    ''' <summary>
    ''' Number of 5% progress steps already passed in the current transfer. AvanzamentoProgressBar
    ''' compares against it to decide when to pump messages and sets it back to zero near the end of
    ''' a transfer.
    ''' </summary>
    Private m_ava As Double = 0

    Private m_no_interfaccia As Boolean

    Public Property NoInterfaccia() As Boolean
        Get
            Return m_no_interfaccia
        End Get
        Set(ByVal value As Boolean)
            m_no_interfaccia = value
        End Set
    End Property

    ''' <summary>
    ''' The three subfolders are made by appending "Off", "Ser" and "Com" straight onto the Slide
    ''' path, so they land inside Slide only when that path ends with a separator. For example,
    ''' "C:\d\Slide\" gives "C:\d\Slide\Off". CreateDirectory also builds missing parent folders and
    ''' does nothing for folders that already exist. If one call throws, the calls after it are
    ''' skipped and the error is logged.
    ''' </summary>
    Public Sub CreaCartelle()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            System.IO.Directory.CreateDirectory(Generale.p_gestore.Percorsi.Slide)
            System.IO.Directory.CreateDirectory(Generale.p_gestore.Percorsi.Slide & "Off")
            System.IO.Directory.CreateDirectory(Generale.p_gestore.Percorsi.Slide & "Ser")
            System.IO.Directory.CreateDirectory(Generale.p_gestore.Percorsi.Slide & "Com")
            System.IO.Directory.CreateDirectory(Generale.p_gestore.Percorsi.Esterni)
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    ''' <summary>
    ''' Each listed component that is missing from the application folder is downloaded from
    ''' "comp/&lt;name&gt;" on the server. Files that are already present are left alone. When the
    ''' connection check fails, nothing is downloaded, but the status line is still cleared.
    ''' </summary>
    Public Sub ControlloComponenti()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Dim Web As New BradeNor.Comunicazione.Web
            AddHandler Web.ev_avanza, AddressOf AvanzamentoProgressBar

            If Web.ControlloConnessione() Then
                For IndiceCarico As Integer = 0 To Generale.p_gestore.Componenti.Count - 1
                    ' The base directory ends with a separator, so the component name is used as a
                    ' path relative to the application folder.
                    Dim Percorso As String = System.AppDomain.CurrentDomain.BaseDirectory() & Generale.p_gestore.Componenti.Item(IndiceCarico)
                    If Not System.IO.File.Exists(Percorso) Then
                        If Not m_no_interfaccia Then
                            Generale.p_gestore.GestInterfacce.Caricamento.ScriviOperazione("Download " & Generale.p_gestore.Componenti.Item(IndiceCarico))
                        End If

                        Web.DownloadFile("comp/" & Generale.p_gestore.Componenti.Item(IndiceCarico), Percorso, BradeNor.Comunicazione.Web.e_server.e_archivioop, True, Nothing)
                    End If
                Next
            End If

            If Not m_no_interfaccia Then
                Generale.p_gestore.GestInterfacce.Caricamento.ScriviOperazione("")
            End If
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    Public Sub LeggiLicenza()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Dim Licenza As New Licenza
            Licenza.LeggiLicenza()
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    ''' <summary>
    ''' The whole step is skipped when SwCache is set, which happens when the licence was accepted
    ''' offline. ControlloModifiche is called even when forza is True, so the server is queried
    ''' either way; forza only overrides its answer and forces SyncDownload.
    ''' </summary>
    Public Sub ControlloSincronizzazione(ByVal forza As Boolean)
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione


        Try
            If Not Generale.p_gestore.Globali.SwCache Then
                Dim Sync As New BradeNor.Comunicazione.Sincronizzazione

                Sync.NoInterfaccia = m_no_interfaccia
                AddHandler Sync.ev_avanza, AddressOf AvanzamentoProgressBar

                Dim SincronizzazioneNecessaria As Boolean = Sync.ControlloModifiche
                If forza Then
                    SincronizzazioneNecessaria = True
                End If

                If SincronizzazioneNecessaria Then
                    Sync.SyncDownload()
                End If
            End If
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    Public Sub CaricaContenuti()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            ' NoInterfaccia is copied to the shared slide manager before Carica and
            ' ControllaContenuti run, so both of them see the same setting. Carica always runs
            ' first.
            With Generale.p_gestore.GestioneSlide
                AddHandler .ev_avanza, AddressOf AvanzamentoProgressBar
                .NoInterfaccia = m_no_interfaccia
                .Carica()
                .ControllaContenuti()
            End With

        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    ''' <summary>
    ''' Images are fetched only for layout 1, only when online, and only when the info list's
    ''' IoPromo flag is off. Each info item's first element is a file name relative to the Foto
    ''' folder. Files that already exist locally are never downloaded again.
    ''' </summary>
    Public Sub DownloadInfo()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Dim Web As New BradeNor.Comunicazione.Web
            AddHandler Web.ev_avanza, AddressOf AvanzamentoProgressBar

            If Generale.p_gestore.Imp.Layout = 1 Then
                If Web.ControlloConnessione Then
                    Dim _info As BradeNor.GestioneDati.ListInfo = Generale.p_gestore.GestioneSlide.Info
                    If Not _info.IoPromo Then
                        System.IO.Directory.CreateDirectory(Generale.p_gestore.Percorsi.Foto)

                        ' Client folder code on the server is the PI followed directly by the
                        ' licence number, both filled in by the licence step. For example, PI
                        ' "0123" and licence "5" give "01235". If the licence was not loaded, this
                        ' code is incomplete.
                        Dim _cod_pi_cliente As String = Generale.p_gestore.DatiLicenza.PI & Generale.p_gestore.DatiLicenza.NumeroLic
                        Dim percorso_licenze As String = "licenze"
                        Dim percorso_immagini As String = "Immagini"
                        For indice_di_scarica As Integer = 0 To _info.CountElementi - 1
                            Dim singolo_file As String() = _info.Item(indice_di_scarica)
                            Dim percorso_origine As String = Generale.p_gestore.Percorsi.Foto & singolo_file(0)
                            ' Names that resolve outside Foto, such as "..\x.jpg", are skipped
                            ' before any status text or download.
                            If Not PercorsoInCartella(Generale.p_gestore.Percorsi.Foto, percorso_origine) Then
                                Continue For
                            End If
                            If Not m_no_interfaccia Then
                                Generale.p_gestore.GestInterfacce.Caricamento.ScriviOperazione("Download " & singolo_file(0))
                            End If
                            ' A name starting with "$" is fetched from the client-specific folder
                            ' "licenze/<code>/Immagini/<name>". Any other name comes from
                            ' "immagini/<name>". The "$" stays part of the file name both on the
                            ' server and on disk.
                            If Mid(singolo_file(0), 1, 1) = "$" Then
                                Dim percorso_server As String = String.Format("{0}/{1}/{2}/{3}", percorso_licenze, _cod_pi_cliente, percorso_immagini, singolo_file(0))
                                If Not System.IO.File.Exists(percorso_origine) Then
                                    Web.DownloadFile(percorso_server, percorso_origine, BradeNor.Comunicazione.Web.e_server.e_archivioop, True, Nothing)
                                End If
                            Else
                                Dim percorso_server As String = String.Format("{0}/{1}", "immagini", singolo_file(0))
                                If Not System.IO.File.Exists(percorso_origine) Then
                                    Web.DownloadFile(percorso_server, percorso_origine, BradeNor.Comunicazione.Web.e_server.e_archivioop, True, Nothing)
                                End If
                            End If

                        Next

                    End If
                End If
            End If

            If Not m_no_interfaccia Then
                Generale.p_gestore.GestInterfacce.Caricamento.ScriviOperazione("")
            End If

        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    ''' <summary>
    ''' The audio archive is fetched only when the audio folder for the current layout is missing:
    ''' Audio for layouts 1 and 4, Audio2 for layouts 2 and 3. Any other layout skips the step. The
    ''' step is gated on the folder being absent, not on the archive.
    ''' </summary>
    Public Sub DownloadAudio()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            If ((Generale.p_gestore.Imp.Layout = 1 Or Generale.p_gestore.Imp.Layout = 4) And Not System.IO.Directory.Exists(Generale.p_gestore.Percorsi.Audio)) _
                    Or ((Generale.p_gestore.Imp.Layout = 2 Or Generale.p_gestore.Imp.Layout = 3) And Not System.IO.Directory.Exists(Generale.p_gestore.Percorsi.Audio2)) Then
                Dim Web As New BradeNor.Comunicazione.Web
                If Web.ControlloConnessione() Then
                    AddHandler Web.ev_avanza, AddressOf AvanzamentoProgressBar

                    Dim PercorsoAudioZip As String = System.AppDomain.CurrentDomain.BaseDirectory() & Generale.p_gestore.Componenti.Componente(GestioneDati.Fissi.Componenti.e_componenti.e_audio_zip)
                    Dim PercorsoServer As String = "comp/" & Generale.p_gestore.Componenti.Componente(GestioneDati.Fissi.Componenti.e_componenti.e_audio_zip)
                    ' Layouts 2 and 3 switch both the local archive name and the server path to
                    ' the second audio component.
                    If Generale.p_gestore.Imp.Layout = 2 Or Generale.p_gestore.Imp.Layout = 3 Then
                        PercorsoAudioZip = System.AppDomain.CurrentDomain.BaseDirectory() & Generale.p_gestore.Componenti.Componente(GestioneDati.Fissi.Componenti.e_componenti.e_audio2_zip)
                        PercorsoServer = "comp/" & Generale.p_gestore.Componenti.Componente(GestioneDati.Fissi.Componenti.e_componenti.e_audio2_zip)
                    End If
                    ' An archive already sitting in the application folder is reused instead of
                    ' being downloaded again.
                    If Not System.IO.File.Exists(PercorsoAudioZip) Then
                        If Not m_no_interfaccia Then
                            Generale.p_gestore.GestInterfacce.Caricamento.ScriviOperazione("Download " & System.IO.Path.GetFileName(PercorsoAudioZip))
                        End If

                        Web.DownloadFile(PercorsoServer, PercorsoAudioZip, BradeNor.Comunicazione.Web.e_server.e_archivioop, True, Nothing)
                    End If

                    Dim Comp As New Compressione

                    ' The archive is unpacked and then deleted. If Decomprimi throws, the delete
                    ' is skipped, the zip stays on disk, and the next run reuses it.
                    Comp.Decomprimi(PercorsoAudioZip)
                    System.IO.File.Delete(PercorsoAudioZip)
                End If
            End If
            If Not m_no_interfaccia Then
                Generale.p_gestore.GestInterfacce.Caricamento.ScriviOperazione("")
            End If
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    Public Sub ControllaAggiornamento()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Dim _aggiornamento As New Aggiornamento
            _aggiornamento.ControllaAggiornamento()

        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the hardware helper for 1024x768, or for 768x1024 portrait on layouts 4 and 5. It then
    ''' records a working size in Globali. With NonAdatta = 1 that is the requested size. Otherwise
    ''' it is the second screen's working area (which excludes the taskbar) when requested and
    ''' present, or else the primary screen size. If a second screen is requested but only one
    ''' exists, the globals are left unchanged.
    ''' </summary>
    Public Sub CambiaRisoluzione(ByVal _secondo_schermo As Boolean)
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Dim Larghezza As Double = 1024
            Dim Altezza As Double = 768
            If Generale.p_gestore.Imp.Layout = 4 Or Generale.p_gestore.Imp.Layout = 5 Then
                Larghezza = 768
                Altezza = 1024
            End If

            Dim _gest_hard As New GestioneHardware

            _gest_hard.CambiaRisoluzione(CInt(Larghezza), CInt(Altezza))

            If Generale.p_gestore.Imp.NonAdatta = 1 Then
                Generale.p_gestore.Globali.LarghezzaRisoluzione = CInt(Larghezza)
                Generale.p_gestore.Globali.AltezzaRisoluzione = CInt(Altezza)
            Else
                If _secondo_schermo Then
                    If System.Windows.Forms.Screen.AllScreens.Length > 1 Then
                        Dim _schermo As System.Windows.Forms.Screen = System.Windows.Forms.Screen.AllScreens(1)
                        Generale.p_gestore.Globali.LarghezzaRisoluzione = _schermo.WorkingArea.Width
                        Generale.p_gestore.Globali.AltezzaRisoluzione = _schermo.WorkingArea.Height
                    End If
                Else
                    ' SystemParameters reports the size in WPF device-independent units as Double,
                    ' and CInt rounds it to the nearest integer.
                    Generale.p_gestore.Globali.LarghezzaRisoluzione = CInt(System.Windows.SystemParameters.PrimaryScreenWidth)
                    Generale.p_gestore.Globali.AltezzaRisoluzione = CInt(System.Windows.SystemParameters.PrimaryScreenHeight)
                End If

            End If
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try

    End Sub

    ''' <summary>
    ''' Records the primary screen size as the starting size. Called before CambiaRisoluzione, it
    ''' captures the size that was in use before the change.
    ''' </summary>
    Public Sub ArchiviaRisoluzione()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Generale.p_gestore.Globali.LarghezzaPartenza = CInt(System.Windows.SystemParameters.PrimaryScreenWidth)
            Generale.p_gestore.Globali.AltezzaPartenza = CInt(System.Windows.SystemParameters.PrimaryScreenHeight)
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when percorso resolves strictly below cartella; the folder itself gives
    ''' False because of the length test. An empty cartella falls back to the current directory with
    ''' a trailing separator. The prefix test ignores case. For example, with base "C:\Foto\",
    ''' "C:\Foto\..\a.jpg" resolves to "C:\a.jpg" and fails the prefix test.
    ''' </summary>
    Private Function PercorsoInCartella(ByVal cartella As String, ByVal percorso As String) As Boolean
        Dim _base As String
        If String.IsNullOrEmpty(cartella) Then
            _base = System.IO.Directory.GetCurrentDirectory()
            If Not _base.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                _base &= System.IO.Path.DirectorySeparatorChar
            End If
        Else
            _base = System.IO.Path.GetFullPath(cartella)
        End If
        Dim _completo As String = System.IO.Path.GetFullPath(percorso)
        Return _completo.Length > _base.Length AndAlso _completo.StartsWith(_base, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Forwards every progress report to the loading bar when the interface is shown, but calls
    ''' DoEvents only about once per 5% so the window stays responsive without pumping on every
    ''' chunk.
    ''' </summary>
    Private Sub AvanzamentoProgressBar(ByVal max As Long, ByVal value As Long)
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Const DIVISORE_AVANZAMENTO As Integer = 5
            If Not m_no_interfaccia Then
                Generale.p_gestore.GestInterfacce.Caricamento.AvanzaBarraParz(max, value)
            End If

            ' VB's "/" divides as Double, so the percentage keeps its fraction. For example, with
            ' max 1000 and m_ava 0, value 1 gives 0.1 > 0, so DoEvents runs and m_ava becomes 1.
            ' The next pump comes when the percentage passes 5, at value 51.
            If value / max * 100 > (DIVISORE_AVANZAMENTO * m_ava) Then
                System.Windows.Forms.Application.DoEvents()
                m_ava += 1
            End If

            ' Resets the counter once the value is within 1024 of max, so the next transfer starts
            ' counting from zero. When max is 1024 or less, every call resets it; for example,
            ' with max 500 each value is at least -524.
            If value >= max - 1024 Then
                m_ava = 0
            End If
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    ''' <summary>
    ''' Only builds the log location strings; it does no cleanup and removes none of the handlers
    ''' added by the other methods.
    ''' </summary>
    Public Sub Dispose()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

    End Sub
End Class
