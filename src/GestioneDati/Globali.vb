' Holds five display and cache settings as plain read/write properties with no checks or side
' effects. The class has no constructor, so each value stays at its type default (False or 0)
' until a caller assigns it. Nothing here reads or saves them.
Imports BradeNor.GestioneDati
Imports BradeNor.LeggiDati
Imports BradeNor.Comunicazione
Imports Ionic.Zip


Namespace GestioneDati
    Public Class Globali
        Private m_sw_cache As Boolean
        ''' <summary>
        ''' The resolution pair and the starting pair are separate fields. Setting one width does
        ''' not change its height or the other pair.
        ''' </summary>
        Private m_larghezza_risoluzione As Integer
        Private m_altezza_risoluzione As Integer
        Private m_larghezza_partenza As Integer
        Private m_altezza_partenza As Integer

        Public Property SwCache As Boolean
            Get
                Return (m_sw_cache)
            End Get
            Set(value As Boolean)
                m_sw_cache = value
            End Set
        End Property

        Public Property LarghezzaRisoluzione As Integer
            Get
                Return (m_larghezza_risoluzione)
            End Get
            Set(value As Integer)
                m_larghezza_risoluzione = value
            End Set
        End Property

        Public Property AltezzaRisoluzione As Integer
            Get
                Return (m_altezza_risoluzione)
            End Get
            Set(value As Integer)
                m_altezza_risoluzione = value
            End Set
        End Property


        Public Property LarghezzaPartenza As Integer
            Get
                Return (m_larghezza_partenza)
            End Get
            Set(value As Integer)
                m_larghezza_partenza = value
            End Set
        End Property

        Public Property AltezzaPartenza As Integer
            Get
                Return (m_altezza_partenza)
            End Get
            Set(value As Integer)
                m_altezza_partenza = value
            End Set
        End Property

    End Class


End Namespace
