' Polls a file at a path taken from the settings once a second and raises ev_avanza with the
' numero and cassa values read from it. Avvia stores the path and then starts a DispatcherTimer
' whose Tick runs LeggiFile, so the path must be assigned before the timer starts. Every method
' catches its own exceptions and logs them through Comunicazione.Errori, tagged with the class and
' method name, so no failure reaches the caller. Dispose stops the timer and detaches the handler.
Imports System.Threading
Imports System.Windows.Threading

Public Class Eliminacode2
    ''' <summary>
    ''' Full name of the declaring type, read once via reflection and joined with each method's name
    ''' to tag logged errors.
    ''' </summary>
    Dim m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName
    Dim m_thread As Thread
    Dim m_timer As DispatcherTimer
    Dim m_percorso As String
    ''' <summary>
    ''' Richiama l'evento
    ''' </summary>
    ''' <param name="_numero">Numero da chiamare</param>
    ''' <remarks></remarks>
    Public Event ev_avanza(_numero As Integer, _cassa As Integer)


    Public Sub Avvia()
        Dim nome = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim full_nome As String = m_nomeclasse & "." & nome

        Try

            ' Assigned before the timer starts because LeggiFile opens whatever path this field
            ' holds on each tick.
            m_percorso = p_gestore.Imp.PercNumeRete

            AvviaTimer()
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, full_nome)
        End Try
    End Sub

    Private Sub AvviaTimer()
        Dim nome = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim full_nome As String = m_nomeclasse & "." & nome
        Try
            ' A DispatcherTimer raises Tick on the dispatcher thread that created it, so
            ' LeggiFile and the event handlers run on that thread. A timer from an earlier Avvia
            ' is stopped first.
            If m_timer IsNot Nothing Then m_timer.Stop()
            m_timer = New DispatcherTimer
            m_timer.Interval = New TimeSpan(0, 0, 1)
            AddHandler m_timer.Tick, AddressOf LeggiFile
            m_timer.Start()
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, full_nome)
        End Try
    End Sub

    Private Sub LeggiFile(_sender As Object, _e As EventArgs)
        Dim nome = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim full_nome As String = m_nomeclasse & "." & nome
        Try
            If System.IO.File.Exists(m_percorso) Then
                Using fs As IO.FileStream = System.IO.File.Open(m_percorso, IO.FileMode.Open, IO.FileAccess.Read)
                    If fs.CanRead Then
                        ' Sized to the whole file. An empty file gives a zero-length array, so the
                        ' preamble check below throws and the error is logged instead of raising
                        ' the event.
                        Dim dati_letti As Byte() = New Byte(fs.Length - 1) {}
                        fs.Read(dati_letti, 0, dati_letti.Length)
                        Dim preamb = System.Text.Encoding.UTF8.GetPreamble
                        Dim filestring As String = System.Text.Encoding.UTF8.GetString(dati_letti)
                        ' GetString keeps a leading byte-order mark as one U+FEFF character, which
                        ' would break XDocument.Parse. So when the first three bytes match the
                        ' UTF-8 preamble, the string drops its first character.
                        If ((preamb(0) = dati_letti(0)) And (preamb(1) = dati_letti(1)) And (preamb(2) = dati_letti(2))) Then
                            filestring = filestring.Substring(1)
                        End If

                        Dim xmldoc As XDocument = XDocument.Parse(filestring)
                        ' Takes the first numero element under the first numeri element. Val reads
                        ' leading digits, so text such as "12a" gives 12 and non-numeric text
                        ' gives 0. The event is raised on every tick the file is readable, even
                        ' when the values have not changed.
                        Dim numero As Integer = Val(xmldoc.Descendants("numeri").ElementAt(0).Elements("numero").ElementAt(0).Value)
                        Dim cassa As Integer = Val(xmldoc.Descendants("numeri").ElementAt(0).Elements("numero").ElementAt(0).@cassa)
                        RaiseEvent ev_avanza(numero, cassa)
                    End If
                End Using
            Else
                Dim xml As New XDocument(<numeri>
                                                 <numero cassa="0">0</numero>
                                             </numeri>)
            End If
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, full_nome)
        End Try
    End Sub

    Public Sub Dispose()
        Dim nome = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim full_nome As String = m_nomeclasse & "." & nome
        Try

            If m_timer IsNot Nothing Then
                m_timer.Stop()
                ' Removal works because AddressOf on the same instance method yields an equal
                ' delegate. Clearing the field lets a later Avvia build a fresh timer.
                RemoveHandler m_timer.Tick, AddressOf LeggiFile
                m_timer = Nothing
            End If

            m_thread = Nothing
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, full_nome)
        End Try
    End Sub

End Class
