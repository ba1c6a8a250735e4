' Code-behind for a XAML view that keeps a requested width and height and applies them when
' AdattaGrandezza is called. Exceptions are logged through Errori.RegistraErrore under a
' class.method path rather than rethrown, and the constructor only runs InitializeComponent.
Partial Public Class Nuvola

#Region " PROPRIETA' "

    ''' <summary>
    ''' Set in a field initializer, so the logged path reads "BradeNor.Nuvola.&lt;method&gt;".
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    Private m_larghezza As Single
    Private m_altezza As Single

    Public Property Larghezza As Single
        Get
            Return m_larghezza
        End Get
        Set(ByVal value As Single)
            m_larghezza = value
        End Set
    End Property

    Public Property Altezza As Single
        Get
            Return m_altezza
        End Get
        Set(ByVal value As Single)
            m_altezza = value
        End Set
    End Property

    ''' <summary>
    ''' Zero or negative stored sizes leave the matching dimension unchanged. For example, Altezza
    ''' 300 with Larghezza 0 sets only Height.
    ''' </summary>
    Public Sub AdattaGrandezza()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim percorso As String = m_nomeclasse + "." + nome_metodo

        Try

            If m_larghezza > 0 Then Me.Width = m_larghezza
            If m_altezza > 0 Then Me.Height = m_altezza

        Catch ex As Exception

            Dim objErrori As New BradeNor.Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString, percorso)

        End Try

    End Sub


#End Region

#Region " METODI "

    Sub New()
        InitializeComponent()
    End Sub

 
#End Region

End Class
