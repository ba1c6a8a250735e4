' Stores weather text for today and tomorrow for each place name, in three parallel lists. Add
' always grows all three together, so one index points to the same place in each list. Item looks
' up a name and returns its pair, and Dispose empties and drops the lists.
Imports System.Reflection
Imports BradeNor.Comunicazione


Namespace GestioneDati
    Public Class ListMeteo
        Private m_nomeclasse As String
        Private m_nome As ArrayList
        Private m_oggi As ArrayList
        Private m_domani As ArrayList
        Public Enum e_tipo As Integer
            e_nome = 0
            e_oggi = 1
            e_domani = 2
        End Enum

        Public Sub New()
            m_nomeclasse = MethodInfo.GetCurrentMethod().ReflectedType.FullName
            m_nome = New ArrayList
            m_oggi = New ArrayList
            m_domani = New ArrayList
        End Sub

        ''' <summary>
        ''' Nothing values are accepted and stored, which keeps the three lists aligned.
        ''' </summary>
        Public Sub Add(_nome As String, _oggi As String, _domani As String)
            Dim metodo As String = MethodInfo.GetCurrentMethod().Name
            Dim procedura As String = m_nomeclasse & "." & metodo
            Try
                m_nome.Add(_nome)
                m_oggi.Add(_oggi)
                m_domani.Add(_domani)
            Catch ex As Exception
                Dim obj_errore As New Errori
                Call obj_errore.RegistraErrore(ex.ToString, procedura)
            End Try
        End Sub

        ''' <summary>
        ''' Returns a two-slot array, with today at 0 and tomorrow at 1. An unknown name still
        ''' returns the array, with both slots Nothing. IndexOf finds the first equal string,
        ''' matching case, so if a name was added twice the first entry wins.
        ''' </summary>
        Public Function Item(_citta As String) As Array
            Dim metodo As String = MethodInfo.GetCurrentMethod().Name
            Dim procedura As String = m_nomeclasse & "." & metodo
            Try
                Dim pre(1) As String
                Dim w As Integer = m_nome.IndexOf(_citta)
                If w > -1 Then
                    pre(0) = CStr(m_oggi(w))
                    pre(1) = CStr(m_domani(w))
                End If
                Item = pre
            Catch ex As Exception
                Dim obj_errore As New Errori
                Call obj_errore.RegistraErrore(ex.ToString, procedura)
                Item = Nothing
            End Try
        End Function
        ''' <summary>
        ''' After this, Add and Item hit Nothing lists; the errors are logged and Item returns
        ''' Nothing.
        ''' </summary>
        Public Sub Dispose()
            Dim metodo As String = MethodInfo.GetCurrentMethod().Name
            Dim procedura As String = m_nomeclasse & "." & metodo
            Try
                If m_nome IsNot Nothing Then
                    m_nome.Clear()
                    m_nome = Nothing
                End If
                If m_oggi IsNot Nothing Then
                    m_oggi.Clear()
                    m_oggi = Nothing
                End If
                If m_domani IsNot Nothing Then
                    m_domani.Clear()
                    m_domani = Nothing
                End If
            Catch ex As Exception
                Dim objErr As New Errori
                Call objErr.RegistraErrore(ex.ToString, procedura)
            End Try
        End Sub
    End Class
End Namespace
