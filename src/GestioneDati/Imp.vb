' Loads the program settings from an XML file once, when the object is built, into typed fields
' that the properties expose. The constructor calls LeggiDati, which builds the file path from
' p_gestore and reads each element or attribute under impostazioni. It pulls any out-of-range
' number back to a default, so callers see only a small set of codes. AggiornaSeriale edits that
' same loaded document and saves it to the same path, so it needs LeggiDati to have loaded the
' file first. Dispose drops the document and the stations array.
Imports System.Reflection
Imports System.IO
Imports BradeNor.Comunicazione
Imports System.Xml
Imports System.Xml.Linq
Imports System.Windows

Namespace GestioneDati
    Public Class Imp
        Private m_nomeclasse As String
        ''' <summary>
        ''' Full path of the settings file, kept so AggiornaSeriale saves to the file it was read
        ''' from.
        ''' </summary>
        Private m_perc As String
        ''' <summary>
        ''' The loaded document is kept after reading so AggiornaSeriale can edit and save it. It is
        ''' Nothing if the file was never loaded, or after Dispose.
        ''' </summary>
        Private m_xDoc As XDocument
        Private m_serial As String
        Private m_debugMode As Boolean
        Private m_no_ping As Boolean
        Private m_vaRiavvia As Integer
        Private m_layout As Byte
        Private m_non_adatta As Byte
        Private m_posizione_finestra As Byte
        Private m_multimonitor As Byte
        Private m_rigarss As Byte
        Private m_dimensione_riga_rss As Byte
        Private m_animazione_rss As Byte
        Private m_animazione_slide As Byte
        Private m_no_esterni As Byte
        Private m_animazione_meteo As Byte
        Private m_zona_meteo As Byte
        Private m_eliminacode As Byte
        Private m_scrivi_numero As Byte
        Private m_lampeggia As Byte
        Private m_ip_eliminacode As String
        Private m_porta_eliminacode As String
        Private m_perc_numrete As String
        ''' <summary>
        ''' One string per postazione element, in document order. It is an empty array when the file
        ''' lists none.
        ''' </summary>
        Private m_postazioni As Array
        Private m_logo_slide As String
        Private m_g_logo As Integer

        Public Property Serial As String
            Get
                Return (m_serial)
            End Get
            Set(value As String)
                m_serial = value
            End Set
        End Property

        Public Property DebugMode As Boolean
            Get
                Return (m_debugMode)
            End Get
            Set(value As Boolean)
                m_debugMode = value
            End Set
        End Property

        Public Property NoPing As Boolean
            Get
                Return (m_no_ping)
            End Get
            Set(value As Boolean)
                m_no_ping = value
            End Set
        End Property

        Public Property VaRiavvia As Integer
            Get
                Return (m_vaRiavvia)
            End Get
            Set(value As Integer)
                m_vaRiavvia = value
            End Set
        End Property

        Public Property Layout As Byte
            Get
                Return (m_layout)
            End Get
            Set(value As Byte)
                m_layout = value
            End Set
        End Property

        Public Property NonAdatta As Byte
            Get
                Return (m_non_adatta)
            End Get
            Set(value As Byte)
                m_non_adatta = value
            End Set
        End Property

        Public Property PosizioneFinestra As Byte
            Get
                Return (m_posizione_finestra)
            End Get
            Set(value As Byte)
                m_posizione_finestra = value
            End Set
        End Property

        ''' <summary>
        ''' This is an Integer view of a Byte field. The setter's CByte throws OverflowException,
        ''' not caught here, for values outside 0 to 255. LeggiDati does not fill this field, so it
        ''' stays 0 until a caller assigns it.
        ''' </summary>
        Public Property Multimonitor As Integer
            Get
                Return (m_multimonitor)
            End Get
            Set(value As Integer)
                m_multimonitor = CByte(value)
            End Set
        End Property

        ''' <summary>
        ''' Filled from the rss noaccapo attribute and held to 0 or 1. Like the property below, its
        ''' setter throws from CByte for values outside 0 to 255.
        ''' </summary>
        Public Property RigaRSS As Integer
            Get
                Return (m_rigarss)
            End Get
            Set(value As Integer)
                m_rigarss = CByte(value)
            End Set
        End Property

        Public Property DimRigaRSS As Integer
            Get
                Return (m_dimensione_riga_rss)
            End Get
            Set(value As Integer)
                m_dimensione_riga_rss = CByte(value)
            End Set
        End Property

        Public Property AnimazioneRSS As Byte
            Get
                Return (m_animazione_rss)
            End Get
            Set(value As Byte)
                m_animazione_rss = value
            End Set
        End Property

        Public Property AnimazioneSlide As Byte
            Get
                Return (m_animazione_slide)
            End Get
            Set(value As Byte)
                m_animazione_slide = value
            End Set
        End Property

        Public Property LogoSlide As String
            Get
                Return (m_logo_slide)
            End Get
            Set(value As String)
                m_logo_slide = value
            End Set
        End Property

        Public Property GrandezzaLogo As Integer
            Get
                Return (m_g_logo)
            End Get
            Set(value As Integer)
                m_g_logo = value
            End Set
        End Property

        Public Property NoEsterni As Byte
            Get
                Return (m_no_esterni)
            End Get
            Set(value As Byte)
                m_no_esterni = value
            End Set
        End Property

        Public Property AnimazioneMeteo As Byte
            Get
                Return (m_animazione_meteo)
            End Get
            Set(value As Byte)
                m_animazione_meteo = value
            End Set
        End Property

        Public Property ZonaMeteo As Byte
            Get
                Return (m_zona_meteo)
            End Get
            Set(value As Byte)
                m_zona_meteo = value
            End Set
        End Property

        Public Property Eliminacode As Byte
            Get
                Return (m_eliminacode)
            End Get
            Set(value As Byte)
                m_eliminacode = value
            End Set
        End Property

        Public Property ScriviNumero As Byte
            Get
                Return (m_scrivi_numero)
            End Get
            Set(value As Byte)
                m_scrivi_numero = value
            End Set
        End Property

        Public Property Lampeggia As Byte
            Get
                Return (m_lampeggia)
            End Get
            Set(value As Byte)
                m_lampeggia = value
            End Set
        End Property

        Public Property IPEliminacode As String
            Get
                Return (m_ip_eliminacode)
            End Get
            Set(value As String)
                m_ip_eliminacode = value
            End Set
        End Property

        Public Property PortaEliminacode As String
            Get
                Return (m_porta_eliminacode)
            End Get
            Set(value As String)
                m_porta_eliminacode = value
            End Set
        End Property

        Public Property PercNumeRete As String
            Get
                Return (m_perc_numrete)
            End Get
            Set(value As String)
                m_perc_numrete = value
            End Set
        End Property

        Public Property Postazioni As Array
            Get
                Return (m_postazioni)
            End Get
            Set(value As Array)
                m_postazioni = value
            End Set
        End Property


        ''' <summary>
        ''' The class name must be stored before LeggiDati runs, because LeggiDati builds its error
        ''' label from it.
        ''' </summary>
        Public Sub New()
            m_nomeclasse = MethodInfo.GetCurrentMethod().ReflectedType.FullName
            m_debugMode = False
            LeggiDati()
        End Sub

        ''' <summary>
        ''' Reads every setting in one pass inside a single Try. If a conversion throws, the error
        ''' is logged. Fields read before the failure keep their values, and the ones after it keep
        ''' their type defaults.
        ''' </summary>
        Private Sub LeggiDati()
            Dim strMetodo As String = MethodInfo.GetCurrentMethod().Name
            Dim strProcedura As String = m_nomeclasse & "." & strMetodo
            Dim q As Integer
            Try
                ' Both objects are needed to build the path. If either is Nothing, nothing is read
                ' and no message is shown.
                If p_gestore.Percorsi IsNot Nothing And p_gestore.FileArchivi IsNot Nothing Then
                    m_perc = p_gestore.Percorsi.System & p_gestore.FileArchivi.Imp
                    If File.Exists(m_perc) Then
                        m_xDoc = XDocument.Load(m_perc)
                        m_serial = m_xDoc...<impostazioni>.<serial>.Value
                        ' Val gives 0 for missing or non-numeric text, so an absent debug element
                        ' means debug is off. Any non-zero number turns it on; "2" gives True.
                        If CByte(Val(m_xDoc...<impostazioni>.<debug>.Value)) = 0 Then
                            m_debugMode = False
                        Else
                            m_debugMode = True
                        End If
                        ' Only exactly 1 turns no-ping on. "2" or a missing noping attribute
                        ' leaves it False.
                        If CByte(Val(m_xDoc...<impostazioni>.<debug>.@noping)) = 1 Then
                            m_no_ping = True
                        Else
                            m_no_ping = False
                        End If
                        ' Converted with CByte directly, not through Val, so the layout text must
                        ' be a number from 0 to 255. Other text throws and is handled by the Catch
                        ' below.
                        m_layout = CByte(m_xDoc...<impostazioni>.<layout>.Value)
                        m_vaRiavvia = CInt(Val(m_xDoc...<impostazioni>.<riavvio>.Value))

                        ' Each numeric attribute below follows the same pattern. Val turns missing
                        ' or non-numeric text into 0, and CByte rounds it ("1.6" becomes 2). A
                        ' value above the allowed top is reset to 0; for example noaccapo "5" is
                        ' over 1 and becomes 0. A negative number, or one over 255, makes CByte
                        ' throw instead.
                        m_non_adatta = CByte(Val(m_xDoc...<impostazioni>.<layout>.@nonadatta))
                        If m_non_adatta > 1 Then m_non_adatta = 0
                        m_posizione_finestra = CByte(Val(m_xDoc...<impostazioni>.<layout>.@posizione))
                        If m_posizione_finestra > 2 Then m_posizione_finestra = 0
                        m_rigarss = CByte(Val(m_xDoc...<impostazioni>.<rss>.@noaccapo))
                        If m_rigarss > 1 Then m_rigarss = 0
                        m_dimensione_riga_rss = CByte(Val(m_xDoc...<impostazioni>.<rss>.@dimensione))
                        If m_dimensione_riga_rss > 2 Then m_dimensione_riga_rss = 0
                        m_animazione_rss = CByte(Val(m_xDoc...<impostazioni>.<rss>.@animazione))
                        If m_animazione_rss > 1 Then m_animazione_rss = 0
                        m_animazione_slide = CByte(Val(m_xDoc...<impostazioni>.<slide>.@animazione))
                        If m_animazione_slide > 2 Then m_animazione_slide = 0
                        'logo
                        m_logo_slide = m_xDoc...<impostazioni>.<slide>.@logo
                        m_g_logo = CInt(Val(m_xDoc...<impostazioni>.<slide>.@grlogo))
                        ' A missing, zero or non-numeric grlogo falls back to 50. Any other value,
                        ' including a negative one, is kept.
                        If m_g_logo = 0 Then m_g_logo = 50
                        'logo
                        m_no_esterni = CByte(Val(m_xDoc...<impostazioni>.<slide>.@noesterni))
                        If m_no_esterni > 2 Then m_no_esterni = 0
                        m_animazione_meteo = CByte(Val(m_xDoc...<impostazioni>.<meteo>.@animazione))
                        If m_animazione_meteo > 1 Then m_animazione_meteo = 0
                        m_zona_meteo = CByte(Val(m_xDoc...<impostazioni>.<meteo>.@zona))
                        ' The weather zone is the one setting whose fallback is 1, not 0. "4"
                        ' becomes 1, but a missing attribute still gives 0, because 0 is within
                        ' range.
                        If m_zona_meteo > 3 Then m_zona_meteo = 1
                        m_eliminacode = CByte(Val(m_xDoc...<impostazioni>.<eliminacode>.Value))
                        If m_eliminacode > 2 Then m_eliminacode = 0
                        m_scrivi_numero = CByte(Val(m_xDoc...<impostazioni>.<eliminacode>.@memorizza))
                        If m_scrivi_numero > 1 Then m_scrivi_numero = 0
                        m_lampeggia = CByte(Val(m_xDoc...<impostazioni>.<eliminacode>.@lampeggia))
                        If m_lampeggia > 1 Then m_lampeggia = 0
                        ' IP and port are kept as raw strings, and are Nothing when the attributes
                        ' are absent.
                        m_ip_eliminacode = m_xDoc...<impostazioni>.<eliminacode>.@ip
                        m_porta_eliminacode = m_xDoc...<impostazioni>.<eliminacode>.@porta
                        ' An absent or empty percnumrete attribute falls back to numrete.xml in
                        ' the system folder. Any other text is used as given, and the code does
                        ' not check that the file exists.
                        If m_xDoc...<impostazioni>.<eliminacode>.@percnumrete Is Nothing Or m_xDoc...<impostazioni>.<eliminacode>.@percnumrete = "" Then
                            m_perc_numrete = p_gestore.Percorsi.System & "numrete.xml"
                        Else
                            m_perc_numrete = m_xDoc...<impostazioni>.<eliminacode>.@percnumrete
                        End If
                        ' The array is sized from the number of postazione elements. With none,
                        ' the upper bound is -1, which gives an empty array rather than an error.
                        Dim t(m_xDoc...<impostazioni>.<postazioni>.<postazione>.Count - 1) As String
                        For q = 0 To t.Length - 1
                            ' Each pass re-runs the query and takes the q-th match, so the order
                            ' follows the document.
                            t(q) = m_xDoc...<impostazioni>.<postazioni>.<postazione>(q).Value
                        Next q
                        m_postazioni = t
                    Else
                        ' A missing file ends the run: the user sees the message,
                        ' p_gestore.Chiusura is called, and the fields stay unset.
                        MessageBox.Show("File Impostazioni non presente, il programma verrà chiuso...", "Controllo Impostazioni", MessageBoxButton.OK)
                        p_gestore.Chiusura()

                    End If
                End If
            Catch ex As Exception
                ' Errors are logged under the Namespace.Class.Method label built above and are not
                ' rethrown, so the constructor does not see them.
                Dim go As New Errori
                Call go.RegistraErrore(ex.ToString, strProcedura)
            End Try
        End Sub

        ''' <summary>
        ''' Writes a new serial into the loaded document and saves it over m_perc. Nothing or empty
        ''' text leaves both the file and Serial unchanged. Serial is read back from the document,
        ''' so it matches what was saved. If the document was never loaded, the call fails and the
        ''' error is only logged.
        ''' </summary>
        Public Sub AggiornaSeriale(tx As String)
            Dim strMetodo As String = MethodInfo.GetCurrentMethod().Name
            Dim strProcedura As String = m_nomeclasse & "." & strMetodo
            Try
                If tx IsNot Nothing AndAlso tx <> "" Then
                    m_xDoc...<impostazioni>.<serial>.Value = tx
                    m_serial = m_xDoc...<impostazioni>.<serial>.Value
                    m_xDoc.Save(m_perc)
                End If
            Catch ex As Exception
                Dim go As New Errori
                Call go.RegistraErrore(ex.ToString, strProcedura)
            End Try
        End Sub

        ''' <summary>
        ''' After this, Postazioni returns Nothing and AggiornaSeriale can no longer save; its
        ''' failure is logged instead.
        ''' </summary>
        Public Sub Dispose()
            Dim metodo As String = MethodInfo.GetCurrentMethod().Name
            Dim procedura As String = m_nomeclasse & "." & metodo
            Try
                m_xDoc = Nothing
                m_postazioni = Nothing
            Catch ex As Exception
                Dim objErr As New Errori
                Call objErr.RegistraErrore(ex.ToString, procedura)
            End Try
        End Sub

    End Class
End Namespace
