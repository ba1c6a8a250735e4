' Groups machine-level operations: changing the screen resolution through an external program,
' bringing this process's window to the front, parking the mouse cursor, and reading the machine's
' network identity (MAC addresses and a local IPv4 address). Each public method catches its own
' exceptions and logs them through Errori under the class full name and the method name, so
' callers get Nothing or a silent no-op instead of an exception. A MAC address can be read three
' ways: from WMI adapter configuration, by matching a caller-supplied list against the local
' interfaces, or by picking an interface by index.
Imports BradeNor.Comunicazione


Public Class GestioneHardware
    Private m_nomeclasse As String

#Region "API CARICATE DINAMICAMENTE"
    ''' <summary>
    ''' Win32 calls used by PortaInPrimoPiano; with Declare they are resolved from user32.dll when
    ''' first called.
    ''' </summary>
    Private Declare Function SetActiveWindow Lib "user32.dll" (hWnd As IntPtr) As IntPtr

    Private Declare Sub SwitchToThisWindow Lib "user32.dll" (hWnd As IntPtr, fAltTab As Boolean)
#End Region


    Public Sub New()
        m_nomeclasse = Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
    End Sub

    ''' <summary>
    ''' Runs the executable named by Generale.p_gestore.FileExe.ResSwitch from the application
    ''' folder with arguments such as "/WIDTH:1024 /HEIGHT:768" and blocks until it ends. If the
    ''' file is missing, nothing happens and nothing is logged.
    ''' </summary>
    Public Sub CambiaRisoluzione(ByVal w As Int32, ByVal h As Int32)
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            Dim proc As Process
            Dim percorso_applicazione As String = AppDomain.CurrentDomain.BaseDirectory & Generale.p_gestore.FileExe.ResSwitch
            If System.IO.File.Exists(percorso_applicazione) Then
                proc = New Process()
                proc = Process.Start(percorso_applicazione, "/WIDTH:" & w.ToString & " /HEIGHT:" & h.ToString)
                ' WaitForExit already blocks until the process ends, so the DoEvents loop below
                ' runs its body once and stops.
                proc.WaitForExit()
                Do
                    System.Windows.Forms.Application.DoEvents()
                Loop Until proc.HasExited
                proc.Dispose()
                proc = Nothing
            End If
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
        End Try
    End Sub

    Public Sub PortaInPrimoPiano()
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            ' MainWindowHandle is IntPtr.Zero when the process has no visible main window, and the
            ' two calls then have no window to act on.
            Dim hwnd As IntPtr = Process.GetCurrentProcess.MainWindowHandle
            SetActiveWindow(hwnd)
            ' Passing True for fAltTab asks for the switch to behave as if the window were chosen
            ' with Alt+Tab.
            SwitchToThisWindow(hwnd, True)
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
        End Try
    End Sub

    ''' <summary>
    ''' Toglie il cursore dall'interfaccia utente (si posiziona in un punto non visibile dell'interfaccia)
    ''' </summary>
    Public Sub TogliCursore()
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            ' Moves the cursor to x 0 on the last pixel row of the primary screen; on a 1920x1080
            ' screen that is (0, 1079).
            System.Windows.Forms.Cursor.Position = New System.Drawing.Point(0, My.Computer.Screen.Bounds.Height - 1)
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
        End Try
    End Sub

    ''' <summary>
    ''' Restituisce il mac address se la scheda di rete ha l'IP
    ''' </summary>
    Public Function LeggiMAC() As String
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            Dim finale As String = ""
            Dim oMC As System.Management.ManagementClass = New System.Management.ManagementClass("Win32_NetworkAdapterConfiguration")
            Dim colMOC As System.Management.ManagementObjectCollection
            Dim objMO As System.Management.ManagementObject

            ' Takes the first adapter configuration that WMI reports with IPEnabled true and
            ' returns its MacAddress as WMI formats it. With no such adapter the result stays the
            ' empty string, while a failure returns Nothing.
            colMOC = oMC.GetInstances
            For Each objMO In colMOC
                If objMO("IPEnabled") = True Then
                    finale = objMO("MacAddress").ToString
                    Exit For
                End If
            Next
            LeggiMAC = finale
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' _mac holds colon-separated addresses; the result is the first of them, in _mac order, that
    ''' also belongs to an interface of this machine, or Nothing when none does.
    ''' </summary>
    Public Function LeggiMAC2(ByVal _mac As Array) As String
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            Dim mac_lista As IEnumerable(Of String)
            Dim finale As String = Nothing

            Dim interface_info As System.Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

            ' PhysicalAddress.ToString gives bare uppercase hex such as "001A2B3C4D5E", so the
            ' query below strips colons from the input before comparing; the match is exact, so
            ' lower-case input does not match.
            mac_lista = From dati In interface_info Let m_interfaccia = dati.GetPhysicalAddress.ToString Select m_interfaccia

            'Selezionati i mac presenti sia nelle schede di rete della macchina sia in _mac
            'Se la selezione restituisce almeno 1 valore viene restituito il primo, separato dai due punti
            Dim macc = From dati In _mac Let mac_singolo = dati.Replace(":", "") Where mac_lista.Contains(mac_singolo) Select mac_singolo
            If macc.Count > 0 Then
                ' Puts the colons back by inserting at 2, 5, 8, 11 and 14, each position counting
                ' the colons already added, so "001A2B3C4D5E" becomes "00:1A:2B:3C:4D:5E". A match
                ' shorter than ten characters makes Insert throw, which is logged.
                finale = CStr(macc(0)).Insert(2, ":").Insert(5, ":").Insert(8, ":").Insert(11, ":").Insert(14, ":")
            End If

            LeggiMAC2 = finale
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' num indexes the interfaces in the order GetAllNetworkInterfaces returns them; an index past
    ''' the end throws, is logged and yields Nothing.
    ''' </summary>
    Public Function LeggiMacAlt(ByVal num As Byte) As String
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            Dim Adapters As System.Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            LeggiMacAlt = Adapters(num).GetPhysicalAddress.ToString
            ' Splits the bare hex into six pairs joined by colons. An interface without an
            ' address, where ToString is empty, gives ":::::" because Mid returns an empty string
            ' past the end.
            LeggiMacAlt = Mid(LeggiMacAlt, 1, 2) & ":" & Mid(LeggiMacAlt, 3, 2) & ":" & Mid(LeggiMacAlt, 5, 2) & ":" & Mid(LeggiMacAlt, 7, 2) & ":" & Mid(LeggiMacAlt, 9, 2) & ":" _
            & Mid(LeggiMacAlt, 11, 2)
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Legge indirizzo IP locale in formato stringa
    ''' </summary>
    Public Function LeggiIndirizzoIP() As String
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_procedura As String = m_nomeclasse & "." & metodo
        Try
            Dim IPAddress As System.Net.IPAddress = System.Net.IPAddress.None
            Dim IPs() As System.Net.IPAddress
            IPs = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName)
            ' The loop reuses the outer variable, so after it ends it holds the first IPv4
            ' address, or the last address listed when none is IPv4.
            For Each IPAddress In IPs
                If IPAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    'ho trovato un indirizzo IPv4, finisco qui
                    Exit For
                End If
            Next

            LeggiIndirizzoIP = IPAddress.ToString
        Catch ex As Exception
            Dim e As New Errori
            e.RegistraErrore(ex.ToString, nome_procedura)
            Return Nothing
        End Try
    End Function

End Class
