' Rotates headlines from a string array through an RSS ticker in one of two modes. AvviaAnimazione
' stores the array and picks the target: RSS2 for layouts 2, 3 and 4, otherwise RSS, kept
' late-bound in m_rss. Both modes repeat the same loop. An entry step changes the text through
' Cambia1 or Cambia2 and starts attesa for 10 seconds; attesa's tick leads to an end step that
' starts delay for one second; delay's tick goes back to the entry step. m_avanza is the shared
' cursor and wraps to zero. Mode 2 always addresses RSS directly, whatever m_rss holds.
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Media.Animation


Namespace GestioneAnimazioni
    Public Class AnimazioneRSS

        'Definizione della classe
        Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

        'Timers
        Private delay As DispatcherTimer
        Private attesa As DispatcherTimer

        'Gestione sequenza animazione
        Private m_avanza As Integer
        ''' <summary>
        ''' In layouts 2 to 4, each item holds the headline, the character with code 30, then a
        ''' source part containing a ^.
        ''' </summary>
        Private m_sequenza() As String

        ''' <summary>
        ''' Declared as Object so that either RSS or RSS2 can be called through late binding, which
        ''' in VB requires Option Strict Off.
        ''' </summary>
        Private m_rss As Object

#Region "Metodi pubblici"

        Public Enum e_animazioni
            e_animazione1
            e_animazione2
        End Enum

        ''' <summary>
        ''' The array is assigned to a String() field, so the conversion happens at run time. A
        ''' failure is caught and logged.
        ''' </summary>
        Public Sub AvviaAnimazione(ByVal anim As e_animazioni, ByVal _sequenza As Array)

            Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

            Try

                m_sequenza = _sequenza

                'Se specificata la modalità layout FULL interagisce con il RSS2
                If p_gestore.Imp.Layout = 2 Or p_gestore.Imp.Layout = 3 Or p_gestore.Imp.Layout = 4 Then
                    ' In layouts 2, 3 and 4, mode 1 drives RSS2.
                    m_rss = p_gestore.GestInterfacce.RSS2
                Else
                    m_rss = p_gestore.GestInterfacce.RSS
                End If

                Select Case anim

                    Case e_animazioni.e_animazione1
                        InizioAnimazione1()

                    Case e_animazioni.e_animazione2
                        InizioAnimazione2()

                End Select

            Catch ex As Exception
                Dim er As New Comunicazione.Errori
                er.RegistraErrore(ex.ToString, NomeMetodo)
            End Try

        End Sub

        Public Sub Dispose()

            Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

            Try
                m_sequenza = New String(-1) {}
                m_sequenza = Nothing
                ' Needs a started cycle, because only InizioAnimazione1 or InizioAnimazione2
                ' create the timers.
                delay.Stop()
                delay = Nothing
                attesa.Stop()
                attesa = Nothing
            Catch ex As Exception
                Dim er As New Comunicazione.Errori
                er.RegistraErrore(ex.ToString, NomeMetodo)
            End Try

        End Sub

#End Region

#Region "Metodi provati ---> NON TOCCARE a meno di necessità!!"

        Private Sub InizioAnimazione1()

            Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

            Try
                delay = New DispatcherTimer()
                AddHandler delay.Tick, AddressOf Animazione1
                attesa = New DispatcherTimer()
                AddHandler attesa.Tick, AddressOf FineAnimazione1
                ' Called directly so the first headlines appear without waiting for a tick.
                Animazione1()

            Catch ex As Exception
                Dim er As New Comunicazione.Errori
                er.RegistraErrore(ex.ToString, NomeMetodo)
            End Try

        End Sub

        Private Sub Animazione1()

            Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

            Try
                ' Stopping the repeating delay timer keeps one entry step per cycle.
                delay.Stop()
                ' Any running ticker animation is stopped before the text is replaced.
                m_rss.StopAnimazione()
                Dim temp As Integer = Cambia1()
                attesa.Interval = New TimeSpan(0, 0, 0, temp)
                ' Interval is in seconds (days, hours, minutes, seconds). Mode 1 has no exit
                ' animation; the next entry simply follows.
                m_rss.Animazione(RSS.e_animazione.e_entrata_al_scorre)
                attesa.Start()

            Catch ex As Exception
                Dim er As New Comunicazione.Errori
                er.RegistraErrore(ex.ToString, NomeMetodo)
            End Try

        End Sub

        Private Sub FineAnimazione1()

            Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

            Try
                attesa.Stop()
                ' One-second pause only. Unlike FineAnimazione2, no exit animation is played.
                delay.Interval = New TimeSpan(0, 0, 0, 1)
                delay.Start()
            Catch ex As Exception
                Dim er As New Comunicazione.Errori
                er.RegistraErrore(ex.ToString, NomeMetodo)
            End Try
        End Sub

        ''' <summary>
        ''' Shows two consecutive headlines, the current one and the next. For layouts 2 to 4 it
        ''' also strips out and shows the source. Returns the display time in seconds.
        ''' </summary>
        Private Function Cambia1() As Integer

            Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

            Try
                Dim tempo As Integer = 10

                If m_avanza > m_sequenza.Length - 1 Then
                    m_avanza = 0
                End If

                ' Example: with 3 items and m_avanza = 2, avanza2 = 3 wraps to 0, so items 2 and 0
                ' are shown. With a single item, both slots show item 0.
                Dim avanza2 As Integer = m_avanza + 1
                If avanza2 > m_sequenza.Length - 1 Then
                    avanza2 = 0
                End If
                Dim ctesto As String = m_sequenza(m_avanza)

                Dim ctesto2 As String = m_sequenza(avanza2)

                'FONTE DEI TESTI!!!
                If p_gestore.Imp.Layout = 2 Or p_gestore.Imp.Layout = 3 Or p_gestore.Imp.Layout = 4 Then
                    ' The character with code 30 separates the headline from its source part.
                    Dim carstr As Char = ChrW(30)
                    ' Takes the text after the separator, removes the parentheses and adds "fonte:
                    ' " in front and two spaces at the end. Example: "(Src)^2" becomes "fonte:
                    ' Src^2  ".
                    Dim TestoFonte As String = "fonte: " & ctesto.Substring(1 + ctesto.IndexOf(carstr)).Replace(")", "").Replace("(", "") & "  "
                    Dim TestoFonte2 As String = "fonte: " & ctesto2.Substring(1 + ctesto2.IndexOf(carstr)).Replace(")", "").Replace("(", "") & "  "
                    ' Splitting on ^ gives the source text as element 0, "fonte: Src" in the
                    ' example. Element 1 must exist; if there is no ^, the exception is caught and
                    ' nothing is changed.
                    Dim info_indexfont() As String = TestoFonte.Split("^")
                    Dim fonte As String = info_indexfont(0)
                    Dim indexfont As String = info_indexfont(1)
                    Dim indexfont2 As String = TestoFonte2.Split("^")(1)
                    ' Cuts at one character before the separator, dropping the separator and the
                    ' character in front of it: "Abc " followed by the separator gives "Abc".
                    ctesto = ctesto.Substring(0, ctesto.IndexOf(carstr) - 1)
                    ctesto2 = ctesto2.Substring(0, ctesto2.IndexOf(carstr) - 1)
                    ' Only the first headline's source is shown.
                    m_rss.CambiaFonte(fonte)
                End If

                'Cambio il tutto
                m_rss.CambiaNotizia(ctesto)
                m_rss.CambiaNotizia2(ctesto2)

                ' Moves forward by one, so the next call's first headline is this call's second
                ' one.
                m_avanza += 1

                Return tempo

            Catch ex As Exception
                Dim er As New Comunicazione.Errori
                er.RegistraErrore(ex.ToString, NomeMetodo)
                ' On error the cursor does not move and the cycle keeps running, retrying the same
                ' items after 10 seconds.
                Return 10
            End Try

        End Function

        Private Sub InizioAnimazione2()

            Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

            Try
                delay = New DispatcherTimer()
                AddHandler delay.Tick, AddressOf Animazione2
                attesa = New DispatcherTimer()
                AddHandler attesa.Tick, AddressOf FineAnimazione2
                ' Mode 2 follows the same timer loop as mode 1, with its own handlers.
                Animazione2()

            Catch ex As Exception
                Dim er As New Comunicazione.Errori
                er.RegistraErrore(ex.ToString, NomeMetodo)
            End Try

        End Sub

        Private Sub Animazione2()

            Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

            Try
                delay.Stop()
                Dim temp As Integer = Cambia2()
                attesa.Interval = New TimeSpan(0, 0, 0, temp)
                ' Always addresses RSS, even when m_rss points to RSS2.
                p_gestore.GestInterfacce.RSS.Animazione(RSS.e_animazione.e_entrata)
                attesa.Start()

            Catch ex As Exception
                Dim er As New Comunicazione.Errori
                er.RegistraErrore(ex.ToString, NomeMetodo)
            End Try

        End Sub

        Private Sub FineAnimazione2()

            Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

            Try
                attesa.Stop()
                ' Exit animation first, then the one-second pause before the next headline.
                p_gestore.GestInterfacce.RSS.Animazione(RSS.e_animazione.e_uscita)
                delay.Interval = New TimeSpan(0, 0, 0, 1)
                delay.Start()
            Catch ex As Exception
                Dim er As New Comunicazione.Errori
                er.RegistraErrore(ex.ToString, NomeMetodo)
            End Try

        End Sub

        ''' <summary>
        ''' Shows a single headline as given, with no source parsing, on RSS. Returns 10 seconds.
        ''' </summary>
        Private Function Cambia2() As Integer

            Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

            Try

                Dim tempo As Integer = 10

                'Cambio infor
                If m_avanza > m_sequenza.Length - 1 Then
                    ' Same wrap rule as Cambia1: with 4 items and m_avanza = 4, the item shown is
                    ' item 0.
                    m_avanza = 0
                End If
                Dim ctesto As String = m_sequenza(m_avanza)
                p_gestore.GestInterfacce.RSS.CambiaNotizia(ctesto)
                m_avanza += 1

                Return tempo

            Catch ex As Exception
                Dim er As New Comunicazione.Errori
                er.RegistraErrore(ex.ToString, NomeMetodo)
                Return 10
            End Try

        End Function

#End Region

    End Class
End Namespace
