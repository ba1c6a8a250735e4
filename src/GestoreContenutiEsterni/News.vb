' Shows and removes the news web page. NavigaSito records the news page in the slide manager and
' then loads the link in the interface's browser, and TogliPageNews removes that browser and then
' tries to hand the freed memory back to Windows. Exceptions are logged with the class.method path
' instead of propagating.
Imports System.Windows.Threading


Namespace GestoreContenutiEsterni
    Public Class News
        Private m_nomeclasse As String              'variabile contenente il namespace e il nome della classe

        Public Sub New()
            'imposto il nome della classe
            m_nomeclasse = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
        End Sub

        Public Sub NavigaSito(ByVal _link As String)
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                ' Salvo il tipo di pagine che sto caricando : "Video o News"
                Generale.p_gestore.GestioneSlide.AvvioCaricaPageNews()
                'Carica il WebBrowser
                Generale.p_gestore.GestInterfacce.News.CaricaSitoWeb(_link)
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        Public Sub TogliPageNews()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                ' With no news interface nothing is removed and no collection runs.
                If Generale.p_gestore.GestInterfacce.News IsNot Nothing Then
                    Generale.p_gestore.GestInterfacce.News.RimuoviBrowser()
                    ' Collecting and then waiting for finalizers lets the objects released with
                    ' the browser be finalized before the working set is trimmed.
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                        ' Passing -1 for both sizes asks Windows to remove as many pages as
                        ' possible from the process working set, and the call exists only on NT
                        ' platforms, hence the check.
                        SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, -1, -1)
                    End If
                End If
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        Public Sub Dispose()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                'Non dovrebbe servire
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' SetLastError keeps the Win32 error code so it can be read with
        ''' Marshal.GetLastWin32Error.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("kernel32.dll",
        EntryPoint:="SetProcessWorkingSetSize", CharSet:=Runtime.InteropServices.CharSet.Auto,
        SetLastError:=True)>
        Private Shared Function SetProcessWorkingSetSize(ByVal procHandle As IntPtr,
                                                         ByVal min As IntPtr, ByVal max As IntPtr) _
                                                      As Boolean
        End Function
    End Class
End Namespace
