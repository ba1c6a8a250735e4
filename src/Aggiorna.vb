''' <summary>
''' Pairs two WPF text blocks with two cached strings and an optional storyboard, and copies text
''' between them in either direction. AggiornaTesto writes the cached strings into the blocks and
''' may start the storyboard. LeggiTesto captures what the blocks currently show. Both text block
''' properties must be assigned before either method runs.
''' </summary>
Friend Class Aggiorna


    Private m_text_block As System.Windows.Controls.TextBlock
    Private m_text_block2 As System.Windows.Controls.TextBlock

    Private m_testo As String
    Private m_testo2 As String

    ''' <summary>
    ''' This is optional. When it is left as Nothing, AggiornaTesto still updates both texts but
    ''' starts no animation.
    ''' </summary>
    Private m_animazione As System.Windows.Media.Animation.Storyboard

    Public Sub New()

    End Sub

    Public Property TextBlock As System.Windows.Controls.TextBlock
        Get
            Return m_text_block
        End Get
        Set(ByVal value As System.Windows.Controls.TextBlock)
            m_text_block = value
        End Set
    End Property

    Public Property TextBlock2 As System.Windows.Controls.TextBlock
        Get
            Return m_text_block2
        End Get
        Set(ByVal value As System.Windows.Controls.TextBlock)
            m_text_block2 = value
        End Set
    End Property

    Public Property Testo As String
        Get
            Return m_testo
        End Get
        Set(ByVal value As String)
            m_testo = value
        End Set
    End Property

    Public Property Testo2 As String
        Get
            Return m_testo2
        End Get
        Set(ByVal value As String)
            m_testo2 = value
        End Set
    End Property

    Public Property Animazione As System.Windows.Media.Animation.Storyboard
        Get
            Return m_animazione
        End Get
        Set(ByVal value As System.Windows.Media.Animation.Storyboard)
            m_animazione = value
        End Set
    End Property

    Public Sub AggiornaTesto()
        m_text_block.Text = m_testo
        m_text_block2.Text = m_testo2
        ' The storyboard starts only when p_gestore.Imp.Lampeggia equals exactly 1; any other
        ' value leaves it idle.
        If p_gestore.Imp.Lampeggia = 1 Then
            If m_animazione IsNot Nothing Then
                m_animazione.Begin()
            End If

        End If
    End Sub

    Public Sub LeggiTesto()
        ' This overwrites both cached strings, so a later AggiornaTesto writes back exactly what
        ' was read, unless Testo or Testo2 changes in between.
        m_testo = m_text_block.Text
        m_testo2 = m_text_block2.Text
    End Sub


End Class
