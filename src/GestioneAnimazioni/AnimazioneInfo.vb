' Cycles through a list of info pairs on the Info interface. Each item gets an entry animation,
' stays on screen for a while, then gets an exit animation and a one-second pause before the next
' item. Two DispatcherTimers take turns: attesa runs FineAnimazione1 once the display time from
' Cambia1 has passed, and delay runs Animazione1 again one second after the exit. m_avanza is the
' shared cursor into m_sequenza and wraps to zero. AvviaAnimazione must run before Dispose,
' because only InizioAnimazione1 creates the timers that Dispose stops.
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Media.Animation


Namespace GestioneAnimazioni
Public Class AnimazioneInfo

    'Definizione della classe
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    'Timers
    Private delay As DispatcherTimer
    Private attesa As DispatcherTimer

    'Gestione sequenza animazione
    Private m_avanza As Integer
    ''' <summary>
    ''' Each item is read as a string array, and elements 0 and 1 are passed to CambiaInfo.
    ''' </summary>
    Private m_sequenza As BradeNor.GestioneDati.ListInfo

#Region "Metodi pubblici"

    Public Enum e_animazioni
        e_animazione1
    End Enum

    ''' <summary>
    ''' Stores the sequence and starts the chosen cycle. Exceptions are logged through
    ''' Comunicazione.Errori and not rethrown.
    ''' </summary>
    Public Sub AvviaAnimazione(ByVal anim As e_animazioni, ByVal _sequenza As BradeNor.GestioneDati.ListInfo)

        Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

        Try

            ' Set before the cycle starts, because Cambia1 reads it on the first, immediate step.
            m_sequenza = _sequenza

            Select Case anim

                Case e_animazioni.e_animazione1
                    InizioAnimazione1()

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
            If m_sequenza IsNot Nothing Then
                ' The list is disposed here, so this object owns the sequence once it has been
                ' passed in.
                m_sequenza.Dispose()
            End If
            m_sequenza = Nothing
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
            ' Called directly so the first item appears at once rather than after a timer tick.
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
            ' A DispatcherTimer keeps ticking until stopped, so stopping it here gives one step
            ' per cycle.
            delay.Stop()
            Dim temp As Integer = Cambia1()
            ' The four-argument TimeSpan is days, hours, minutes, seconds, so temp is in seconds:
            ' 12 normally, or 10 if Cambia1 failed.
            attesa.Interval = New TimeSpan(0, 0, 0, temp)
            ' The text is already changed by Cambia1 when the entry animation starts.
            p_gestore.GestInterfacce.Info.Animazione(Info.e_animazione.e_entrata)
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
            p_gestore.GestInterfacce.Info.Animazione(Info.e_animazione.e_uscita)
            ' One-second gap between the exit of one item and the entry of the next.
            delay.Interval = New TimeSpan(0, 0, 0, 1)
            delay.Start()
        Catch ex As Exception
            Dim er As New Comunicazione.Errori
            er.RegistraErrore(ex.ToString, NomeMetodo)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the item at m_avanza, moves the cursor forward and returns how many seconds to keep it
    ''' on screen.
    ''' </summary>
    Private Function Cambia1() As Integer

        Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

        Try

            Dim tempo As Integer = 12

            'Cambio infor
            If m_avanza > m_sequenza.CountElementi() - 1 Then
                ' Wrap-around: with 3 items and m_avanza = 3, 3 > 2, so the item shown is item 0.
                m_avanza = 0
            End If
            Dim cinfo() As String = m_sequenza.Item(m_avanza)
            p_gestore.GestInterfacce.Info.CambiaInfo(cinfo(0), cinfo(1))

            ' The cursor may equal the count between calls, because the range check runs at the
            ' start of the next call.
            m_avanza += 1

            Return tempo

        Catch ex As Exception
            Dim er As New Comunicazione.Errori
            er.RegistraErrore(ex.ToString, NomeMetodo)
            ' On error the cursor does not move, so the next cycle retries the same item after 10
            ' seconds.
            Return 10
        End Try

    End Function

#End Region

End Class
End Namespace
