' Holds data classes for license details and for a list of named credentials. ArchivioCredenziali
' grows a Credenziali array one element at a time, decrypting the path, user and password through
' Codici.Crypt as each entry is added, and returns entries by position. Its public methods other
' than the constructor catch every exception, log it through Comunicazione.Errori with a
' "Class.Method" context string, and return 0 or Nothing instead of throwing. DatiLicenza and
' Credenziali are property holders with no validation.
Namespace GestioneDati

    ''' <summary>
    ''' Plain license record. NumMAC and BloccoLicenza are Byte values, so only 0 to 255 can be
    ''' stored.
    ''' </summary>
    Public Class DatiLicenza
        Private m_pi As String
        Private m_numerolic As String
        Private m_nome As String
        Private m_mac As String
        Private m_nummac As Byte
        Private m_bloccolic As Byte
        Private m_mac_attuale As String

        Public Property PI() As String
            Get
                Return m_pi
            End Get
            Set(ByVal value As String)
                m_pi = value
            End Set
        End Property

        Public Property NumeroLic() As String
            Get
                Return m_numerolic
            End Get
            Set(ByVal value As String)
                m_numerolic = value
            End Set
        End Property

        Public Property Nome() As String
            Get
                Return m_nome
            End Get
            Set(ByVal value As String)
                m_nome = value
            End Set
        End Property

        Public Property MAC() As String
            Get
                Return m_mac
            End Get
            Set(ByVal value As String)
                m_mac = value
            End Set
        End Property

        Public Property NumMAC() As Byte
            Get
                Return m_nummac
            End Get
            Set(ByVal value As Byte)
                m_nummac = value
            End Set
        End Property

        Public Property BloccoLicenza() As Byte
            Get
                Return m_bloccolic
            End Get
            Set(ByVal value As Byte)
                m_bloccolic = value
            End Set
        End Property

        Public Property MacAttuale() As String
            Get
                Return m_mac_attuale
            End Get
            Set(ByVal value As String)
                m_mac_attuale = value
            End Set
        End Property
    End Class

    Public Class ArchivioCredenziali
        ''' <summary>
        ''' Computed once in the constructor and prefixed to each method name to build the context
        ''' string passed to RegistraErrore.
        ''' </summary>
        Private m_nomeclasse As String
        ''' <summary>
        ''' Starts as a zero-length array and becomes Nothing after Dispose; CountCredenziali
        ''' reports 0 in both cases.
        ''' </summary>
        Private m_cred() As Credenziali

        Public Sub New()
            ' The ReflectedType of the running constructor is this class, and FullName includes
            ' its namespace.
            m_nomeclasse = System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName
            ' An upper bound of -1 creates an empty array rather than Nothing, so Length is 0
            ' before the first add.
            ReDim m_cred(-1)
        End Sub

        ''' <summary>
        ''' Appends one entry at the end. With 2 entries, num is 2, ReDim Preserve m_cred(2) gives
        ''' length 3, and the new entry lands at index 2. _nome is stored as given, while the other
        ''' three arguments are expected in encrypted form.
        ''' </summary>
        Public Sub AggiungiCredenziali(ByVal _nome As String, ByVal _percorso As String, ByVal _user As String, ByVal _pass As String)
            Dim _nome_procedura As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim _msg_err As String = m_nomeclasse & "." & _nome_procedura
            Try
                Dim num As Integer = CountCredenziali()
                ' ReDim Preserve copies the whole array on every add. Because the array grows
                ' before decryption, an exception from Decripta is logged rather than thrown and
                ' leaves the new last slot as Nothing.
                ReDim Preserve m_cred(num)

                Dim _crypt As New Codici.Crypt
                m_cred(num) = New Credenziali(_nome, _crypt.Decripta(_percorso), _crypt.Decripta(_user), _crypt.Decripta(_pass))
            Catch ex As Exception
                Dim regerr As New Comunicazione.Errori
                regerr.RegistraErrore(ex.ToString, _msg_err)
            End Try
        End Sub

        ''' <summary>
        ''' Only drops the array reference, and is not part of an IDisposable contract. Afterwards
        ''' CountCredenziali returns 0 and LeggiCredenziali returns Nothing.
        ''' </summary>
        Public Sub Dispose()
            Dim _nome_procedura As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim _msg_err As String = m_nomeclasse & "." & _nome_procedura
            Try
                m_cred = Nothing
            Catch ex As Exception
                Dim regerr As New Comunicazione.Errori
                regerr.RegistraErrore(ex.ToString, _msg_err)
            End Try
        End Sub

        Public Function CountCredenziali() As Integer
            Dim _nome_procedura As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim _msg_err As String = m_nomeclasse & "." & _nome_procedura
            Try
                If Not (m_cred Is Nothing) Then
                    Return m_cred.Length
                Else
                    Return 0
                End If
            Catch ex As Exception
                Dim regerr As New Comunicazione.Errori
                regerr.RegistraErrore(ex.ToString, _msg_err)
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Takes a zero-based index. With 3 entries, ind = 3 raises IndexOutOfRangeException, which
        ''' is logged, and the method returns Nothing, so callers must check for Nothing.
        ''' </summary>
        Public Function LeggiCredenziali(ByVal ind As Integer) As Credenziali
            Dim _nome_procedura As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
            Dim _msg_err As String = m_nomeclasse & "." & _nome_procedura
            Try
                If Not (m_cred Is Nothing) AndAlso m_cred.Length > 0 Then
                    Return m_cred(ind)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Dim regerr As New Comunicazione.Errori
                regerr.RegistraErrore(ex.ToString, _msg_err)
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Plain credential record. The four-argument constructor stores its values exactly as
    ''' received, because decryption is done by ArchivioCredenziali before this constructor is
    ''' called.
    ''' </summary>
    Public Class Credenziali
        Private m_nome As String
        Private m_percorso As String
        Private m_user As String
        Private m_password As String

        Public Property Nome() As String
            Get
                Return m_nome
            End Get
            Set(ByVal value As String)
                m_nome = value
            End Set
        End Property

        Public Property Percorso() As String
            Get
                Return m_percorso
            End Get
            Set(ByVal value As String)
                m_percorso = value
            End Set
        End Property

        Public Property User() As String
            Get
                Return m_user
            End Get
            Set(ByVal value As String)
                m_user = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return m_password
            End Get
            Set(ByVal value As String)
                m_password = value
            End Set
        End Property

        ''' <summary>
        ''' Leaves all four fields Nothing, for callers that fill them through the properties.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal _nome As String, ByVal _perc As String, ByVal _user As String, ByVal _pass As String)
            m_nome = _nome
            m_percorso = _perc
            m_user = _user
            m_password = _pass
        End Sub
    End Class
End Namespace
