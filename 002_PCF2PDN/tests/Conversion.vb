Imports System.Diagnostics

''' <summary>
''' Runs PCF2PDN.exe as users do, with the one "LIST;OUT.N;SPGRAVITY" argument, on PCF texts that a
''' test writes, and holds the OUT.N and OUT.rpt lines it wrote. A message box is closed with Return,
''' as a user clicks OK.
''' </summary>
Friend Class Conversion
    Public N As String()
    Public Rpt As String()

    ''' <summary>
    ''' Each text goes to a PCF file of its own, named in that order in the list file.
    ''' </summary>
    Public Sub New(ParamArray pcfs As String())
        Me.New("out.n;1.0", pcfs)
    End Sub

    ''' <summary>
    ''' outAndRest is the argument after LIST, with OUT.N named in the test's folder. N is empty when
    ''' no OUT.N was written.
    ''' </summary>
    Public Sub New(ByVal outAndRest As String, ByVal pcfs As String())
        Dim dir As String = Path.Combine(Path.GetTempPath(), "pcf2pdn-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim names(pcfs.Length - 1) As String
        For i As Integer = 0 To pcfs.Length - 1
            names(i) = Path.Combine(dir, "line" & i & ".pcf")
            File.WriteAllText(names(i), pcfs(i))
        Next
        File.WriteAllLines(Path.Combine(dir, "list.txt"), names)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PCF2PDN.exe")
        Dim start As New ProcessStartInfo("mono", """" & exe & """ """ & Path.Combine(dir, "list.txt") & ";" & Path.Combine(dir, outAndRest) & """")
        start.UseShellExecute = False
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using run As Process = Process.Start(start)
            For second As Integer = 1 To 60
                If run.WaitForExit(1000) Then Exit For
                Process.Start(New ProcessStartInfo("xdotool", "search --name PCF-to-PDN key --window %@ Return") With {.UseShellExecute = False, .RedirectStandardError = True}).WaitForExit()
            Next
            If Not run.HasExited Then
                run.Kill()
                Throw New TimeoutException("PCF2PDN did not end.")
            End If
        End Using
        Dim out As String = Path.Combine(dir, outAndRest.Split(";"c)(0))
        N = If(File.Exists(out), File.ReadAllLines(out), New String() {})
        Rpt = File.ReadAllLines(Path.Combine(dir, "out.rpt"))
    End Sub

    ''' <summary>
    ''' The fields of every OUT.N line whose first field is card.
    ''' </summary>
    Public Function Records(ByVal card As String) As String()()
        Return N.Where(Function(l) l.StartsWith(card & ",")).Select(Function(l) l.Split(","c)).ToArray()
    End Function

    ''' <summary>
    ''' The number of the node written at x, y, z ("" when there is none).
    ''' </summary>
    Public Function NodeAt(ByVal x As Double, ByVal y As Double, ByVal z As Double) As String
        Dim node As String() = N.Select(Function(l) l.Split(","c)).FirstOrDefault(
            Function(f) (f(0) = "MNODE" Or f(0) = "NODE") AndAlso Val(f(2)) = x AndAlso Val(f(3)) = y AndAlso Val(f(4)) = z)
        Return If(node Is Nothing, "", node(1))
    End Function
End Class
