' Checks whether a fixed set of root and intermediate CA certificates is present in the trusted
' root store of the local machine or the current user. It then installs any missing ones into the
' local machine store from embedded resources. Main reads the command line to pick the demo or
' production set, calls CheckCertificate for both store locations and combines the results into
' module-level flags. Only if something is missing does it call DeleteCertificate and
' AddCertificate. Certificates found only in the current user store are removed there first, so
' they are re-added to the local machine store. Without arguments the console waits for ENTER
' before acting and before exiting.
Imports System.Security.Cryptography.X509Certificates

Module Program
    ''' <summary>
    ''' True selects the demo certificate set. It is set once in Main from the command line and read
    ''' by every later branch.
    ''' </summary>
    Dim _InstalirajDemo As Boolean
    ''' <summary>
    ''' Each certificate has three flags: found in the machine store, found in the user store, and a
    ''' combined result. The combined result takes the machine value and falls back to the user
    ''' value, and the install phase overwrites it with the outcome of adding.
    ''' </summary>
    Dim _InstaliranRDCUser, _InstaliranRDCMachine, _InstaliranRDC As Boolean
    Dim _InstaliranFinaRDCCA2015User, _InstaliranFinaRDCCA2015Machine, _InstaliranFinaRDCCA2015 As Boolean
    Dim _InstaliranFinaRootCAUser, _InstaliranFinaRootCAMachine, _InstaliranFinaRootCA As Boolean
    Dim _InstaliranFinaDemoRootCAUser, _InstaliranFinaDemoRootCAMachine, _InstaliranFinaDemoRootCA As Boolean
    Dim _InstaliranFinaDemoCA2014User, _InstaliranFinaDemoCA2014Machine, _InstaliranFinaDemoCA2014 As Boolean
    Public Sub Main()
        Dim argm As String = String.Empty
        Dim SB As New Text.StringBuilder

        ' Arguments are joined with no separator and each literal <SPACE> becomes a space, so the
        ' args 0 and 1 give 01, not 0.
        For Each s As String In My.Application.CommandLineArgs
            If s.Length > 0 Then SB.Append(s.Replace("<SPACE>", " "))
        Next
        argm = SB.ToString
        ' Only the exact text 0 selects the demo set. Any other text, or no argument at all,
        ' selects the production set.
        If argm.Length > 0 Then
            If argm = "0" Then
                _InstalirajDemo = True
            Else
                _InstalirajDemo = False
            End If
        Else
            _InstalirajDemo = False
        End If

        Console.WriteLine("Provjeravam certifikate...")
        ' Both locations are checked separately because the install phase needs to know whether a
        ' certificate exists only in the user store.
        _InstaliranRDCMachine = CheckCertificate("RDC", "OU=RDC, O=FINA, C=HR", StoreLocation.LocalMachine)
        _InstaliranRDCUser = CheckCertificate("RDC", "OU=RDC, O=FINA, C=HR", StoreLocation.CurrentUser)
        _InstaliranRDC = _InstaliranRDCMachine
        If _InstaliranRDC = False Then
            _InstaliranRDC = _InstaliranRDCUser
        End If

        ' Only the chosen set is checked. The other set's flags stay False and are never read
        ' afterwards.
        If _InstalirajDemo Then
            '----------------------------
            _InstaliranFinaDemoRootCAMachine = CheckCertificate("Fina Demo Root CA", "CN=Fina Demo Root CA, O=Financijska agencija, C=HR", StoreLocation.LocalMachine)
            _InstaliranFinaDemoRootCAUser = CheckCertificate("Fina Demo Root CA", "CN=Fina Demo Root CA, O=Financijska agencija, C=HR", StoreLocation.CurrentUser)
            _InstaliranFinaDemoRootCA = _InstaliranFinaDemoRootCAMachine
            If _InstaliranFinaDemoRootCA = False Then
                _InstaliranFinaDemoRootCA = _InstaliranFinaDemoRootCAUser
            End If
            '----------------------------
            _InstaliranFinaDemoCA2014Machine = CheckCertificate("Fina Demo CA 2014", "CN=Fina Demo CA 2014, O=Financijska agencija, C=HR", StoreLocation.LocalMachine)
            _InstaliranFinaDemoCA2014User = CheckCertificate("Fina Demo CA 2014", "CN=Fina Demo CA 2014, O=Financijska agencija, C=HR", StoreLocation.CurrentUser)
            _InstaliranFinaDemoCA2014 = _InstaliranFinaDemoCA2014Machine
            If _InstaliranFinaDemoCA2014 = False Then
                _InstaliranFinaDemoCA2014 = _InstaliranFinaDemoCA2014User
            End If
        Else
            _InstaliranFinaRDCCA2015Machine = CheckCertificate("Fina RDC 2015", "CN=Fina RDC 2015, O=Financijska agencija, C=HR", StoreLocation.LocalMachine)
            _InstaliranFinaRDCCA2015User = CheckCertificate("Fina RDC 2015", "CN=Fina RDC 2015, O=Financijska agencija, C=HR", StoreLocation.CurrentUser)
            _InstaliranFinaRDCCA2015 = _InstaliranFinaRDCCA2015Machine
            If _InstaliranFinaRDCCA2015 = False Then
                _InstaliranFinaRDCCA2015 = _InstaliranFinaRDCCA2015User
            End If
            '----------------------------
            _InstaliranFinaRootCAMachine = CheckCertificate("Fina Root CA", "CN=Fina Root CA, O=Financijska agencija, C=HR", StoreLocation.LocalMachine)
            _InstaliranFinaRootCAUser = CheckCertificate("Fina Root CA", "CN=Fina Root CA, O=Financijska agencija, C=HR", StoreLocation.CurrentUser)
            _InstaliranFinaRootCA = _InstaliranFinaRootCAMachine
            If _InstaliranFinaRootCA = False Then
                _InstaliranFinaRootCA = _InstaliranFinaRootCAUser
            End If
        End If
        Dim AllCertificatesInstaled As Boolean
        If _InstalirajDemo Then
            ' All three certificates of the chosen set must be present, in either store location,
            ' for nothing to be installed.
            AllCertificatesInstaled = _InstaliranRDC And _InstaliranFinaDemoCA2014 And _InstaliranFinaDemoRootCA
        Else
            AllCertificatesInstaled = _InstaliranRDC And _InstaliranFinaRDCCA2015 And _InstaliranFinaRootCA
        End If
        ' An empty argument string means an interactive run, so the program pauses. With any
        ' argument it proceeds without waiting.
        If argm.Length = 0 Then
            If AllCertificatesInstaled = False Then
                Console.WriteLine("Za dodavanje certifikate pritisnite tipku ENTER")
                Console.ReadLine()
            Else
                Console.WriteLine("Za izlazak pritisnite tipku ENTER")
                Console.Read()
            End If

        End If
        If AllCertificatesInstaled = False Then

            Console.WriteLine()
            Console.WriteLine("Dodajem certifikate...")
            ' A certificate found only in the user store is deleted there and its combined flag
            ' cleared, so the next step adds it to the machine store. If the delete fails, the
            ' flag stays True and no machine copy is added.
            If (_InstaliranRDCMachine = False) And _InstaliranRDCUser Then
                If DeleteCertificate("RDC", "OU=RDC, O=FINA, C=HR", StoreLocation.CurrentUser) Then _InstaliranRDC = False
            End If
            If _InstaliranRDC = False Then
                _InstaliranRDC = AddCertificate("RDC", My.Resources.RDCca, StoreLocation.LocalMachine)
            End If
            ' In both sets the root certificate is handled before the intermediate one.
            If _InstalirajDemo = True Then
                If (_InstaliranFinaDemoRootCAMachine = False) And _InstaliranFinaDemoRootCAUser Then
                    If DeleteCertificate("Fina Demo Root CA", "CN=Fina Demo Root CA, O=Financijska agencija, C=HR", StoreLocation.CurrentUser) Then _InstaliranFinaDemoRootCA = False
                End If
                If _InstaliranFinaDemoRootCA = False Then
                    _InstaliranFinaDemoRootCA = AddCertificate("Fina Demo Root CA", My.Resources.FinaDemoRootCA, StoreLocation.LocalMachine)
                End If
                If (_InstaliranFinaDemoCA2014Machine = False) And _InstaliranFinaDemoCA2014User Then
                    If DeleteCertificate("Fina Demo CA 2014", "CN=Fina Demo CA 2014, O=Financijska agencija, C=HR", StoreLocation.CurrentUser) Then _InstaliranFinaDemoCA2014 = False
                End If
                If _InstaliranFinaDemoCA2014 = False Then
                    _InstaliranFinaDemoCA2014 = AddCertificate("Fina Demo CA 2014", My.Resources.FinaDemoCA2014, StoreLocation.LocalMachine)
                End If
            Else
                If (_InstaliranFinaRootCAMachine = False) And _InstaliranFinaRootCAUser Then
                    If DeleteCertificate("Fina Root CA", "CN=Fina Root CA, O=Financijska agencija, C=HR", StoreLocation.CurrentUser) Then _InstaliranFinaRootCA = False
                End If
                If _InstaliranFinaRootCA = False Then
                    _InstaliranFinaRootCA = AddCertificate("Fina Root CA", My.Resources.FinaRootCA, StoreLocation.LocalMachine)
                End If
                If (_InstaliranFinaRDCCA2015Machine = False) And _InstaliranFinaRDCCA2015User Then
                    If DeleteCertificate("Fina RDC 2015", "CN=Fina RDC 2015, O=Financijska agencija, C=HR", StoreLocation.CurrentUser) Then _InstaliranFinaRDCCA2015 = False
                End If
                If _InstaliranFinaRDCCA2015 = False Then
                    _InstaliranFinaRDCCA2015 = AddCertificate("Fina RDC 2015", My.Resources.FinaRDCCA2015, StoreLocation.LocalMachine)
                End If

            End If
            ' Recomputed from the combined flags, which now hold AddCertificate's result for every
            ' certificate that was missing.
            If _InstalirajDemo Then
                AllCertificatesInstaled = _InstaliranRDC And _InstaliranFinaDemoCA2014 And _InstaliranFinaDemoRootCA
            Else
                AllCertificatesInstaled = _InstaliranRDC And _InstaliranFinaRDCCA2015 And _InstaliranFinaRootCA
            End If
            If AllCertificatesInstaled = True Then
                Console.WriteLine()
                Console.WriteLine("Certifikati su uspješno dodani...")
            Else
                Console.WriteLine()
                Console.WriteLine("Certifikati NISU uspješno dodani...")
            End If
            If argm.Length = 0 Then
                Console.WriteLine("Za izlazak pritisnite tipku ENTER")
                Console.ReadLine()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Parses the byte array as a certificate and adds it to the Root store of the given location.
    ''' Any exception, such as unreadable certificate bytes or no right to write the machine store,
    ''' is printed and turned into False, so the caller treats that certificate as not installed.
    ''' </summary>
    Private Function AddCertificate(ByVal message As String, ByVal certificate() As Byte, ByVal location As StoreLocation) As Boolean
        Console.WriteLine(String.Format("Dodajem certifikat {1} u lokaciju {0}", location, message))
        Dim cert As X509Certificate2
        Dim store As X509Store
        Try
            cert = New X509Certificate2(certificate)
            store = New X509Store(StoreName.Root, location)
            store.Open(OpenFlags.ReadWrite)
            store.Add(cert)
            store.Close()
            Console.WriteLine(String.Format("OK ({0}): {1}", location, message))
            Return True
        Catch ex As Exception
            Console.WriteLine("Greška: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans the Root store of the location for a certificate whose subject distinguished name
    ''' equals IssuerSubject by plain case-sensitive string comparison. The text must therefore
    ''' match the store's own formatting exactly, including the comma-space separators. IssuerName
    ''' is used only for messages. An exception while opening or reading the store is printed and
    ''' reported as not found.
    ''' </summary>
    Private Function CheckCertificate(ByVal IssuerName As String, ByVal IssuerSubject As String, ByVal location As StoreLocation) As Boolean
        Dim retVal As Boolean = False
        Console.WriteLine(String.Format("Provjeravam {0} u lokaciji {1}", IssuerName, location))
        Try
            Dim store As New X509Store(StoreName.Root, location)
            store.Open(OpenFlags.IncludeArchived)
            ' Stops at the first match, so duplicate certificates with the same subject do not
            ' change the result.
            For i As Integer = 0 To store.Certificates.Count - 1
                If store.Certificates(i).SubjectName.Name = IssuerSubject Then
                    retVal = True
                    Exit For
                End If
            Next
            store.Close()
            ' The confirmation is printed only when a match was found; a missing certificate
            ' produces no extra line here.
            If retVal = True Then Console.WriteLine(String.Format("Certifikat {1} je već instaliran u lokaciji {0}", location, IssuerName))
        Catch ex As Exception
            Console.WriteLine("Greška: " & ex.Message)
            retVal = False
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Uses the same exact subject match as CheckCertificate but removes only the first matching
    ''' certificate. It returns True only if one was removed; an empty store, no match or an
    ''' exception all give False.
    ''' </summary>
    Private Function DeleteCertificate(ByVal IssuerName As String, ByVal IssuerSubject As String, ByVal location As StoreLocation) As Boolean
        Dim retVal As Boolean = False
        Console.WriteLine(String.Format("Brišem {0} u lokaciji {1}", IssuerName, location))
        Try
            Dim store As New X509Store(StoreName.Root, location)
            ' ReadWrite is needed here, unlike in CheckCertificate, because the store is modified.
            store.Open(OpenFlags.ReadWrite Or OpenFlags.IncludeArchived)
            For i As Integer = 0 To store.Certificates.Count - 1
                If store.Certificates(i).SubjectName.Name = IssuerSubject Then
                    store.Remove(store.Certificates(i))
                    retVal = True
                    Exit For
                End If
            Next
            store.Close()
            If retVal = True Then Console.WriteLine(String.Format("Certifikat {1} je obrisan iz lokacije {0}", location, IssuerName))
        Catch ex As Exception
            Console.WriteLine("Greška: " & ex.Message)
            retVal = False
        End Try
        Return retVal
    End Function
End Module
