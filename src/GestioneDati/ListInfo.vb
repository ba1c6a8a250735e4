' Holds small data containers used elsewhere in the program: a list that pairs an image name with
' a text per row, a sound descriptor made of a type code and a string, and a store that keeps
' three integer values per entry (numero, servizio, cassa). The two list types keep their values
' in parallel ArrayLists that grow only through Add, which appends to every list at once, so one
' index addresses one row in each. Reading a row either returns it as an array or loads it into
' the object's own properties for the caller to read next. Methods that trap errors log them
' through Errori under the class full name joined to the method name.
Imports BradeNor.Comunicazione

Namespace GestioneDati

''' <summary>
''' Cotiene il nome dell'immagine da visualizzare sulla lista (nella prima colonna) e il testo (seconda colonna)
''' </summary>
Public Class ListInfo
    ''' <summary>
    ''' Full type name captured once in the constructor and prefixed to each method name when an
    ''' error is logged.
    ''' </summary>
    Private m_nomeclasse As String
    Private m_img As ArrayList
    Private m_testo As ArrayList
    Private m_iopromo As Boolean
    Public Property IoPromo() As Boolean
        Get
            Return m_iopromo
        End Get
        Set(ByVal value As Boolean)
            m_iopromo = value
        End Set
    End Property
    Public Sub New()
        m_nomeclasse = Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
        m_img = New ArrayList
        m_testo = New ArrayList
    End Sub
    ''' <summary>
    ''' Appends to both lists in the same call, which keeps them the same length so that
    ''' CountElementi and Item can use one index for both. After Dispose both lists are Nothing, so
    ''' the call fails, is logged and adds nothing.
    ''' </summary>
    Public Sub Add(ByVal _immagine As String, ByVal _testo As String)
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            m_img.Add(_immagine)
            m_testo.Add(_testo)
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
        End Try
    End Sub
    ''' <summary>
    ''' Empties and drops both lists; afterwards CountElementi gives 0, Item gives a pair of Nothing
    ''' values and Add only logs an error.
    ''' </summary>
    Public Sub Dispose()
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            If Not m_img Is Nothing Then
                m_img.Clear()
                m_img = Nothing
            End If
            If Not m_testo Is Nothing Then
                m_testo.Clear()
                m_testo = Nothing
            End If
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
        End Try
    End Sub
    ''' <summary>
    ''' Counts the text list only, relying on Add to keep the image list the same length.
    ''' </summary>
    Public Function CountElementi() As Integer
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            CountElementi = 0
            If Not m_testo Is Nothing Then
                CountElementi = m_testo.Count
            End If
            Return CountElementi
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
            ' Nothing returned from an Integer function reaches the caller as 0.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a two-element String array with the image name at index 0 and the text at index 1.
    ''' An index outside 0 to count minus 1 makes ArrayList throw; the exception is logged and
    ''' Nothing comes back instead of the array.
    ''' </summary>
    Public Function Item(ByVal ind As Integer) As Array
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            Dim dati(1) As String
            If Not m_img Is Nothing And Not m_testo Is Nothing Then
                dati(0) = m_img.Item(ind)
                dati(1) = m_testo.Item(ind)
            End If
            Return dati
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
            Return Nothing
        End Try
    End Function


End Class


''' <summary>
''' Cotiene informazioni sul file audio da suonare
''' 0=msgbox
''' 1=testo da pronunciare
''' 2=percorso file da suonare
''' 3=pacchetto FindOffset dati pronuncia
''' 4=percorso file melodia sonora 1 avvisatore acustico
''' 5=percorso file melodia sonora 2 avvisatore acustico
''' </summary>
Public Class Suoni
    Private m_nomeclasse As String
    ''' <summary>
    ''' Holds one of the codes listed in the class summary; nothing here checks its range.
    ''' </summary>
    Private m_tipo As Byte
    Private m_suono As String
    Public Property Tipo() As Byte
        Get
            Return m_tipo
        End Get
        Set(ByVal value As Byte)
            m_tipo = value
        End Set
    End Property
    Public Property Suono() As String
        Get
            Return m_suono
        End Get
        Set(ByVal value As String)
            m_suono = value
        End Set
    End Property
    Public Sub New()
        m_nomeclasse = Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    End Sub
    ''' <summary>
    ''' Clears only the string; the type code keeps its value.
    ''' </summary>
    Public Sub Dispose()
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            m_suono = Nothing
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
        End Try
    End Sub
End Class


''' <summary>
''' Keeps three values per entry in parallel lists and exposes one entry at a time through Numero,
''' Servizio and Cassa, which Item fills.
''' </summary>
Public Class NumeriEliminacodeComplesso
    Private m_numeri As ArrayList
    Private m_servizi As ArrayList
    Private m_casse As ArrayList
    Private m_numero As String
    Private m_servizio As String
    Private m_cassa As String
    Public Property Numero() As String
        Get
            Return m_numero
        End Get
        Set(ByVal value As String)
            m_numero = value
        End Set
    End Property
    Public Property Servizio() As String
        Get
            Return m_servizio
        End Get
        Set(ByVal value As String)
            m_servizio = value
        End Set
    End Property
    Public Property Cassa() As String
        Get
            Return m_cassa
        End Get
        Set(ByVal value As String)
            m_cassa = value
        End Set
    End Property
    Public Sub New()
        m_numeri = New ArrayList
        m_servizi = New ArrayList
        m_casse = New ArrayList
    End Sub

    ''' <summary>
    ''' Values are stored as boxed Integers; Item later assigns them to String fields, so a stored 7
    ''' comes back as "7".
    ''' </summary>
    Public Sub Add(ByVal _numero As Integer, ByVal _servizio As Integer, ByVal _cassa As Integer)
        m_numeri.Add(_numero)
        m_servizi.Add(_servizio)
        m_casse.Add(_cassa)
    End Sub

    ''' <summary>
    ''' Works like a cursor: it first clears the three properties, then loads the entry at _ind, so
    ''' an index at or past the count leaves all three Nothing. A negative index passes the check
    ''' and ArrayList throws; with no handler here, the exception reaches the caller.
    ''' </summary>
    Public Sub Item(ByVal _ind As Integer)
        m_numero = Nothing
        m_servizio = Nothing
        m_cassa = Nothing
        If _ind < m_numeri.Count Then
            m_numero = m_numeri.Item(_ind)
            m_servizio = m_servizi.Item(_ind)
            m_cassa = m_casse.Item(_ind)
        End If
    End Sub

End Class

End Namespace
