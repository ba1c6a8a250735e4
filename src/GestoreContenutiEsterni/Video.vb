' Plays a video slide and chains what comes after it. CaricaVideo records the video page in the
' slide manager, subscribes the slide step that matches the content type to the interface's
' VideoTerminato event, and then starts the source. TogliPageVideo only forces a garbage
' collection and trims the working set, leaving the player itself in place. Errors are logged with
' the class.method path instead of propagating.
Imports System.Windows.Threading


Namespace GestoreContenutiEsterni
    Public Class Video
        ''' <summary>
        ''' Chooses which slide-manager method runs when the video ends.
        ''' </summary>
        Public Enum e_contenuto
            e_news = 0
            e_meteo = 1
            e_oroscopo = 2
            e_generico = 3
        End Enum

        Private m_nomeclasse As String              'variabile contenente il namespace e il nome della classe

        Public Sub New()
            'imposto il nome della classe
            m_nomeclasse = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
        End Sub

        Public Sub CaricaVideo(ByVal _source As String, ByVal _tipo As e_contenuto)
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo

            Try
                ' Salvo il tipo di pagine che sto caricando : "Video o News"
                Generale.p_gestore.GestioneSlide.AvvioCaricaPageVideo()
                ' e_news runs InizioAnimazioneNews, e_meteo InizioAnimazioneMeteo, e_oroscopo
                ' InizioAnimazioneOroscopo and e_generico FineAnimazioneVideoGenerico. A value
                ' outside the enum subscribes nothing, so the end of the video starts no slide
                ' step from here.
                Select Case _tipo
                    Case e_contenuto.e_news
                        ' AddHandler adds a new subscription on each call, and handlers from
                        ' earlier calls are not removed in this class.
                        AddHandler Generale.p_gestore.GestInterfacce.Video.VideoTerminato, AddressOf Generale.p_gestore.GestioneSlide.InizioAnimazioneNews
                    Case e_contenuto.e_meteo
                        AddHandler Generale.p_gestore.GestInterfacce.Video.VideoTerminato, AddressOf Generale.p_gestore.GestioneSlide.InizioAnimazioneMeteo
                    Case e_contenuto.e_oroscopo
                        AddHandler Generale.p_gestore.GestInterfacce.Video.VideoTerminato, AddressOf Generale.p_gestore.GestioneSlide.InizioAnimazioneOroscopo
                    Case e_contenuto.e_generico
                        AddHandler Generale.p_gestore.GestInterfacce.Video.VideoTerminato, AddressOf Generale.p_gestore.GestioneSlide.FineAnimazioneVideoGenerico
                End Select
                ' Subscribing before loading puts the handler in place before playback starts.
                Generale.p_gestore.GestInterfacce.Video.CaricaVideo(_source)
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        Public Sub TogliPageVideo()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                ' Runs only when the video interface exists, using the same collect, wait and trim
                ' sequence as the news page.
                If Generale.p_gestore.GestInterfacce.Video IsNot Nothing Then
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                        ' Passing -1 for both sizes asks Windows to trim as many pages as possible
                        ' from the process working set, and it is called only on NT platforms.
                        SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, -1, -1)
                    End If
                End If
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        Public Sub Dispose()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                'Non dovrebbe servire
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' SetLastError keeps the Win32 error code for Marshal.GetLastWin32Error.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("kernel32.dll",
        EntryPoint:="SetProcessWorkingSetSize", CharSet:=Runtime.InteropServices.CharSet.Auto,
        SetLastError:=True)>
        Private Shared Function SetProcessWorkingSetSize(ByVal procHandle As IntPtr,
                                                         ByVal min As IntPtr, ByVal max As IntPtr) _
                                                      As Boolean
        End Function
    End Class
End Namespace
