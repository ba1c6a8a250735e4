' Stores title and text pairs and looks up a text by its title. Add appends to both lists
' together, Item finds the title's position and reads the text at that same position, and Dispose
' clears and releases both lists. Add, Item and Dispose each build a "class.method" name and pass
' any exception to Errori.RegistraErrore instead of rethrowing it.
Imports System.Reflection
Imports BradeNor.Comunicazione


Namespace GestioneDati
    ''' <summary>
    ''' Titles and texts are parallel lists matched by index.
    ''' </summary>
    Public Class ListOroscopo
        ''' <summary>
        ''' Full type name, read once in New and used as the prefix of the procedure name in error
        ''' logs.
        ''' </summary>
        Private m_nomeclasse As String
        Private m_titolo As ArrayList
        Private m_testo As ArrayList
        Public Enum e_tipo As Integer
            e_titolo = 0
            e_testo = 1
        End Enum

        Public Sub New()
            m_nomeclasse = MethodInfo.GetCurrentMethod().ReflectedType.FullName
            m_titolo = New ArrayList
            m_testo = New ArrayList
        End Sub

        Public Sub Add(_titolo As String, _testo As String)
            Dim metodo As String = MethodInfo.GetCurrentMethod().Name
            Dim procedura As String = m_nomeclasse & "." & metodo
            Try
                ' Appending to both lists in the same call keeps their positions aligned, which
                ' Item depends on.
                m_titolo.Add(_titolo)
                m_testo.Add(_testo)
            Catch ex As Exception
                Dim objErr As New Errori
                Call objErr.RegistraErrore(ex.ToString, procedura)
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing when no title matches exactly, case included. With duplicate titles the
        ''' first one wins.
        ''' </summary>
        Public Function Item(_segno As String) As String
            Dim metodo As String = MethodInfo.GetCurrentMethod().Name
            Dim procedura As String = m_nomeclasse & "." & metodo
            Try
                Item = Nothing
                ' IndexOf gives -1 when the title is absent, so Item stays Nothing. For titles
                ' "A", "B", "A", looking up "A" gives 0.
                Dim w As Integer = m_titolo.IndexOf(_segno)
                If w > -1 Then
                    Item = CStr(m_testo(w))
                End If
                Item = Item
            Catch ex As Exception
                Dim objErr As New Errori
                Call objErr.RegistraErrore(ex.ToString, procedura)
                ' Reset so that a failure partway through returns no text.
                Item = Nothing
            End Try
        End Function

        ''' <summary>
        ''' After this, Add and Item fail and are only logged, and Item returns Nothing.
        ''' </summary>
        Public Sub Dispose()
            Dim metodo As String = MethodInfo.GetCurrentMethod().Name
            Dim procedura As String = m_nomeclasse & "." & metodo
            Try
                ' The Nothing checks let Dispose run a second time without raising an exception.
                If m_titolo IsNot Nothing Then
                    m_titolo.Clear()
                    m_titolo = Nothing
                End If
                If m_testo IsNot Nothing Then
                    m_testo.Clear()
                    m_testo = Nothing
                End If
            Catch ex As Exception
                Dim objErr As New Errori
                Call objErr.RegistraErrore(ex.ToString, procedura)
            End Try
        End Sub
    End Class
End Namespace
