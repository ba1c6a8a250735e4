' Asks for a license serial and records whether the user confirmed or left. Enter or the confirm
' button lead to Conferma; Escape or the exit button lead to Esci. Both set Risultato and then
' close. The caller reads Risultato and Seriale once the window has closed.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Partial Public Class InserisciLicenza

    ''' <summary>
    ''' The class name is found by reflection for error-log labels.
    ''' </summary>
    Private m_nomeclasse As String = MethodBase.GetCurrentMethod().ReflectedType.FullName
    Public Enum e_risultati
        e_esci = 0
        e_conferma = 1
    End Enum

    ''' <summary>
    ''' This defaults to e_esci, so closing the window by any other means reports an exit.
    ''' </summary>
    Private m_risultato As e_risultati = e_risultati.e_esci
    ''' <summary>
    ''' Only Conferma or the setter change this; Esci leaves any earlier value in place.
    ''' </summary>
    Private m_seriale As String
    'Costruttore
    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Proprietà"
    Public Property Risultato() As e_risultati
        Set(ByVal value As e_risultati)
            m_risultato = value
        End Set
        Get
            Return m_risultato
        End Get
    End Property

    Public Property Seriale() As String
        Set(ByVal value As String)
            m_seriale = value
        End Set
        Get
            Return m_seriale
        End Get
    End Property


#End Region

#Region "Eventi"

    Private Sub InserisciLicenza_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Focus goes to the box so the serial can be typed at once.
        txtSeriale.Focus()
    End Sub

    ''' <summary>
    ''' PreviewKeyDown sees Enter and Escape before the TextBox handles them.
    ''' </summary>
    Private Sub txtSeriale_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtSeriale.PreviewKeyDown
        If e.Key = Key.Enter Then Conferma()
        If e.Key = Key.Escape Then Esci()
    End Sub

    Private Sub btnConferma_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnConferma.Click
        Conferma()
    End Sub

    Private Sub btnEsci_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnEsci.Click
        Esci()
    End Sub

#End Region

#Region "Funzioni/Sub"
    Private Sub Conferma()
        Dim _method_name As String = MethodBase.GetCurrentMethod().Name
        Dim _descr_method As String = m_nomeclasse + "." + _method_name
        Try
            ' The text is taken as typed, without trimming or checks; an empty string is accepted.
            m_seriale = txtSeriale.Text
            ' The result is set before Close so it is already final when the caller reads it.
            m_risultato = e_risultati.e_conferma
            Me.Close()
        Catch ex As Exception
            Dim objerror As New Comunicazione.Errori
            objerror.RegistraErrore(ex.ToString, _descr_method)
        End Try
    End Sub

    Private Sub Esci()
        Dim _method_name As String = MethodBase.GetCurrentMethod().Name
        Dim _descr_method As String = m_nomeclasse + "." + _method_name
        Try
            m_risultato = e_risultati.e_esci
            Me.Close()
        Catch ex As Exception
            Dim objerror As New Comunicazione.Errori
            objerror.RegistraErrore(ex.ToString, _descr_method)
        End Try
    End Sub
#End Region

End Class
