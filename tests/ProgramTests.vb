' Each test starts the built program under mono, as a user would, with its own empty config folder
' (so an empty CurrentUser Root store). The LocalMachine Root store is shared, so the program's
' certificates are taken out of it before and after each test. Needs root.
Public Class ProgramTests
    Implements IDisposable

    Const RDC = "OU=RDC, O=FINA, C=HR"
    Const FinaRoot = "CN=Fina Root CA, O=Financijska agencija, C=HR"
    Const FinaRDC2015 = "CN=Fina RDC 2015, O=Financijska agencija, C=HR"
    Const DemoRoot = "CN=Fina Demo Root CA, O=Financijska agencija, C=HR"
    Const Demo2014 = "CN=Fina Demo CA 2014, O=Financijska agencija, C=HR"
    ReadOnly Production As String() = {RDC, FinaRoot, FinaRDC2015}
    ReadOnly DemoSet As String() = {RDC, DemoRoot, Demo2014}

    ''' <summary>
    ''' A fresh random folder per test instance, used as HOME so each run sees an empty CurrentUser
    ''' store; Dispose deletes it recursively together with any certificate files written there.
    ''' </summary>
    ReadOnly Home As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Quoted so that a base directory containing spaces still reaches mono as one argument.
    ''' </summary>
    ReadOnly Exe As String = """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FiskalizacijaCheck.exe") & """"

    Public Sub New()
        Directory.CreateDirectory(Home)
        ' Clearing here as well as in Dispose removes leftovers from an earlier run that stopped
        ' before cleaning up.
        ClearMachineStore()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ClearMachineStore()
        Directory.Delete(Home, True)
    End Sub

    Private Shared Function MachineSubjects() As List(Of String)
        Dim store As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadOnly)
        ' The names are collected into a list before Close, so callers never touch the store
        ' itself.
        Dim names = store.Certificates.Cast(Of X509Certificate2).Select(Function(c) c.SubjectName.Name).ToList()
        store.Close()
        Return names
    End Function

    Private Shared Sub ClearMachineStore()
        Dim store As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadWrite)
        ' ToList takes a snapshot first, so removing certificates does not change the collection
        ' being iterated.
        For Each c In store.Certificates.Cast(Of X509Certificate2).ToList()
            If {RDC, FinaRoot, FinaRDC2015, DemoRoot, Demo2014}.Contains(c.SubjectName.Name) Then store.Remove(c)
        Next
        store.Close()
    End Sub

    ' Starts a program with this test's own HOME and config folder.
    Private Function Start(file As String, args As String) As Process
        Dim info As New ProcessStartInfo(file, args) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' Both variables point into Home, which puts mono's CurrentUser stores under
        ' Home/.config/.mono/certs, the folder the user-store test inspects.
        info.EnvironmentVariables("HOME") = Home
        info.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(Home, ".config")
        Return Process.Start(info)
    End Function

    Private Function Run(args As String) As String
        Dim p = Start("mono", Exe & " " & args)
        ' Closing stdin at once means any prompt the program reads gets end of input instead of
        ' blocking the test.
        p.StandardInput.Close()
        ' Output is read to the end before WaitForExit, so a full output pipe cannot stall the
        ' child while the test waits.
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    Private Shared Sub AssertInMachineStore(expected As String(), Optional absent As String() = Nothing)
        Dim names = MachineSubjects()
        For Each s In expected
            Assert.Contains(s, names)
        Next
        ' A missing absent list is treated as empty.
        For Each s In If(absent, {})
            Assert.DoesNotContain(s, names)
        Next
    End Sub

    <Fact>
    Public Sub ProductionSetIsAddedOnceThenReportedInstalled()
        Dim first = Run("1")
        AssertInMachineStore(Production, {DemoRoot, Demo2014})
        Assert.Contains("Certifikati su uspješno dodani...", first)

        ' On the second run all three certificates already exist, so each must be reported and
        ' none added.
        Dim second = Run("1")
        Assert.Contains("Certifikat Fina Root CA je već instaliran u lokaciji LocalMachine", second)
        Assert.Contains("Certifikat Fina RDC 2015 je već instaliran u lokaciji LocalMachine", second)
        Assert.Contains("Certifikat RDC je već instaliran u lokaciji LocalMachine", second)
        Assert.DoesNotContain("Dodajem", second)
    End Sub

    <Fact>
    Public Sub DemoSetIsAddedWithArgumentZero()
        Assert.Contains("Certifikati su uspješno dodani...", Run("0"))
        AssertInMachineStore(DemoSet, {FinaRoot, FinaRDC2015})
    End Sub

    <Fact>
    Public Sub UserStoreCopyIsMovedToMachineStore()
        ' Started through Start, certmgr writes the RDC certificate into this test's own
        ' CurrentUser Trust store.
        Dim certmgr = Start("certmgr", "-add -c Trust """ & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RDCca.cer") & """")
        certmgr.StandardOutput.ReadToEnd()
        certmgr.WaitForExit()
        Assert.Contains("Certifikat RDC je već instaliran u lokaciji CurrentUser", Run("1"))
        ' An empty Trust folder shows the user-store copy was removed, not merely copied.
        Assert.Empty(Directory.GetFiles(Path.Combine(Home, ".config", ".mono", "certs", "Trust")))
        AssertInMachineStore(Production)
    End Sub

    <Fact>
    Public Sub InteractiveRunWaitsForEnterBeforeAdding()
        ' With no arguments the program prompts and reads ENTER from stdin, which stays open here.
        Dim p = Start("mono", Exe)
        Dim line As String
        Do
            line = p.StandardOutput.ReadLine()
        Loop Until line Is Nothing OrElse line = "Za dodavanje certifikate pritisnite tipku ENTER"
        Assert.NotNull(line)
        ' WaitForExit returning False after 500 ms shows the process is still waiting, and the
        ' next line checks nothing was added yet.
        Assert.False(p.WaitForExit(500))
        Assert.DoesNotContain(RDC, MachineSubjects())

        ' ENTER as a Windows console sends it: CR LF. The exit prompt must still wait.
        p.StandardInput.Write(vbCrLf)
        p.StandardInput.Flush()
        Do
            line = p.StandardOutput.ReadLine()
        Loop Until line Is Nothing OrElse line = "Za izlazak pritisnite tipku ENTER"
        Assert.NotNull(line)
        Assert.False(p.WaitForExit(500))
        AssertInMachineStore(Production)

        ' The second ENTER answers the exit prompt so the process can finish.
        p.StandardInput.WriteLine()
        p.WaitForExit()
    End Sub

    ' Arguments are joined, "<SPACE>" becomes a space, and only exactly "0" selects the demo set.
    <Theory>
    <InlineData("0 0")>
    <InlineData("<SPACE>0")>
    Public Sub OnlyExactlyZeroSelectsDemo(args As String)
        ' The output is ignored; only the LocalMachine store contents decide the result.
        Run(args)
        AssertInMachineStore(Production, {DemoRoot, Demo2014})
    End Sub
End Class
