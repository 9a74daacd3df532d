Imports System.Diagnostics

''' <summary>
''' Runs PCF2PDN.exe as users do, with the one "LIST;OUT.N;SPGRAVITY" argument, on PCF texts that a
''' test writes, and holds the OUT.N and OUT.rpt lines it wrote.
''' </summary>
Friend Class Conversion
    Public N As String()
    Public Rpt As String()

    ''' <summary>
    ''' Each text goes to a PCF file of its own, named in that order in the list file. The folder
    ''' name is lower case, as the converter lowers the report's path.
    ''' </summary>
    Public Sub New(ParamArray pcfs As String())
        Dim dir As String = Path.Combine(Path.GetTempPath(), "pcf2pdn-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim names(pcfs.Length - 1) As String
        For i As Integer = 0 To pcfs.Length - 1
            names(i) = Path.Combine(dir, "line" & i & ".pcf")
            File.WriteAllText(names(i), pcfs(i))
        Next
        File.WriteAllLines(Path.Combine(dir, "list.txt"), names)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PCF2PDN.exe")
        Dim start As New ProcessStartInfo("mono", """" & exe & """ """ & Path.Combine(dir, "list.txt") & ";" & Path.Combine(dir, "out.n") & ";1.0""")
        start.UseShellExecute = False
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using run As Process = Process.Start(start)
            If Not run.WaitForExit(60000) Then
                run.Kill()
                Throw New TimeoutException("PCF2PDN did not end: it shows a message box.")
            End If
        End Using
        N = File.ReadAllLines(Path.Combine(dir, "out.n"))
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
