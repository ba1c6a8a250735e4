' Code-behind for a XAML view that hosts a Windows Forms WebBrowser, webBro, inside the grid
' grdGrid. The constructor turns off the browser's script error dialogs, and CaricaSitoWeb loads a
' given address. RimuoviBrowser tears the browser down, and AdattaGrandezza resizes the view from
' the stored Larghezza and Altezza values. Each method catches its own exceptions and passes them
' to Errori.RegistraErrore, labelled with a class.method path, instead of rethrowing them.
Imports WF = System.Windows.Forms
Imports System.Windows.Forms.Integration
Imports System.Windows.Forms

Partial Public Class News

#Region " PROPRIETA' "

    ''' <summary>
    ''' Set in a field initializer, so ReflectedType is this class; its full name prefixes each
    ''' logged method path, e.g. "BradeNor.News.CaricaSitoWeb".
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    ''' <summary>
    ''' Backing fields for Larghezza and Altezza. Their default of 0 means AdattaGrandezza leaves
    ''' that dimension alone.
    ''' </summary>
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
    ''' Applies only positive stored sizes, so a dimension at 0 or below keeps its current value.
    ''' For example, Larghezza 800 with Altezza 0 changes only Width, to 800.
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

    ''' <summary>
    ''' Navigating to about:blank unloads the current page before Stop halts any pending load and
    ''' the control is disposed and removed from grdGrid. After this runs webBro is disposed, so a
    ''' later CaricaSitoWeb fails inside its Try and is only logged.
    ''' </summary>
    Public Sub RimuoviBrowser()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim percorso As String = m_nomeclasse + "." + nome_metodo

        Try

            Dim uri As New Uri("about:blank")
            webBro.Navigate(uri)

            uri = Nothing

            webBro.Stop()
            webBro.Dispose()
            grdGrid.Children.Clear()

        Catch ex As Exception

            Dim objErrori As New BradeNor.Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString, percorso)

        End Try

    End Sub

    ''' <summary>
    ''' _link must be an absolute address. A relative or malformed string, or Nothing, makes the Uri
    ''' constructor throw, which is logged and nothing is loaded.
    ''' </summary>
    Public Sub CaricaSitoWeb(ByVal _link As String)

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim percorso As String = m_nomeclasse + "." + nome_metodo

        Try

            Dim uri As New Uri(_link)
            webBro.Navigate(uri)

            uri = Nothing

        Catch ex As Exception

            Dim objErrori As New BradeNor.Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString, percorso)

        End Try


    End Sub

#End Region

#Region " METODI "

    ''' <summary>
    ''' webBro exists only after InitializeComponent, so script errors are suppressed straight after
    ''' it.
    ''' </summary>
    Sub New()
        InitializeComponent()
        HideScriptErrors(webBro, True)
    End Sub

    ''' <summary>
    ''' Hides the script error dialogs of the page's WinForms WebBrowser.
    ''' </summary>
    Public Sub HideScriptErrors(ByVal wb As System.Windows.Forms.WebBrowser, ByVal Hide As Boolean)

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim percorso As String = m_nomeclasse + "." + nome_metodo

        Try

            ' Hide False turns the dialogs back on.
            wb.ScriptErrorsSuppressed = Hide

        Catch ex As Exception

            Dim objErrori As New BradeNor.Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString, percorso)

        End Try

    End Sub

    Public Sub Dispose()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim percorso As String = m_nomeclasse + "." + nome_metodo

        Try


        Catch ex As Exception

            Dim objErrori As New BradeNor.Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString, percorso)

        End Try

    End Sub


#End Region

End Class
