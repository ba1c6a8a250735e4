' Keeps three separate lists of strings and picks one per call by the e_tipo value. Add appends to
' the chosen list, Count gives its length, and Item reads one entry by position. Positions belong
' to each list, so position 0 of one type has no link to position 0 of another. Errors in any
' method are logged through Errori rather than thrown.
Imports System.Reflection
Imports BradeNor.Comunicazione


Namespace GestioneDati
    Public Class ListID
        Private m_nomeclasse As String
        Private m_off As ArrayList
        Private m_ser As ArrayList
        Private m_cmn As ArrayList
        Public Enum e_tipo As Integer
            e_off = 0
            e_ser = 1
            e_cmn = 2
        End Enum

        Public Sub New()
            m_nomeclasse = MethodInfo.GetCurrentMethod().ReflectedType.FullName
            m_off = New ArrayList
            m_ser = New ArrayList
            m_cmn = New ArrayList
        End Sub

        ''' <summary>
        ''' An e_tipo value other than the three named ones matches no Case, so the string is
        ''' dropped without notice. Nothing and duplicate strings are stored as given.
        ''' </summary>
        Public Sub Add(tip As e_tipo, num As String)
            Dim metodo As String = MethodInfo.GetCurrentMethod().Name
            Dim procedura As String = m_nomeclasse & "." & metodo
            Try
                Select Case tip
                    Case e_tipo.e_off
                        m_off.Add(num)
                    Case e_tipo.e_ser
                        m_ser.Add(num)
                    Case e_tipo.e_cmn
                        m_cmn.Add(num)
                End Select
            Catch ex As Exception
                Dim objErr As New Errori
                Call objErr.RegistraErrore(ex.ToString, procedura)
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing for an out-of-range index instead of throwing. With two entries of a
        ''' type, ind 0 and 1 return them, and ind 2 or -1 return Nothing. The bound comes from
        ''' Count, so an unknown type always gives Nothing.
        ''' </summary>
        Public Function Item(tip As e_tipo, ind As Integer) As String
            Dim metodo As String = MethodInfo.GetCurrentMethod().Name
            Dim procedura As String = m_nomeclasse & "." & metodo
            Try
                Item = Nothing
                Dim t As Integer = Count(tip)
                Select Case tip
                    Case e_tipo.e_off
                        If ind > -1 And ind < t Then
                            Item = CStr(m_off(ind))
                        End If
                    Case e_tipo.e_ser
                        If ind > -1 And ind < t Then
                            Item = CStr(m_ser(ind))
                        End If
                    Case e_tipo.e_cmn
                        If ind > -1 And ind < t Then
                            Item = CStr(m_cmn(ind))
                        End If
                End Select
                Item = Item
            Catch ex As Exception
                Dim obj As New Errori
                Call obj.RegistraErrore(ex.ToString, procedura)
                Item = Nothing
            End Try
        End Function

        ''' <summary>
        ''' An unknown type matches no Case and returns 0.
        ''' </summary>
        Public Function Count(tip As e_tipo) As Integer
            Dim metodo As String = MethodInfo.GetCurrentMethod().Name
            Dim procedura As String = m_nomeclasse & "." & metodo
            Try
                Count = 0
                Select Case tip
                    Case e_tipo.e_off
                        Count = m_off.Count
                    Case e_tipo.e_ser
                        Count = m_ser.Count
                    Case e_tipo.e_cmn
                        Count = m_cmn.Count
                End Select
                Count = Count
            Catch ex As Exception
                Dim objError As New Errori
                Call objError.RegistraErrore(ex.ToString, procedura)
                Count = 0
            End Try
        End Function

    End Class
End Namespace
