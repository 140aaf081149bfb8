Imports System.IO
Imports Xunit

''' <summary>
''' Runs the built RSThumbMgr.exe under mono on a job file in a temporary folder, as a user would,
''' and reads the result file and the thumbnails.
''' </summary>
Public Class JobTests
    Implements IDisposable

    Private ReadOnly sDir As String = Directory.CreateTempSubdirectory("rsthumb").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(sDir, True)
    End Sub

    ' Starts a command in the temporary folder and returns what it printed.
    Private Function Run(ByVal sFile As String, ByVal ParamArray args() As String) As String
        Dim psi As New ProcessStartInfo(sFile) With {.WorkingDirectory = sDir, .RedirectStandardOutput = True}
        For Each sArg As String In args
            psi.ArgumentList.Add(sArg)
        Next
        Using p As Process = Process.Start(psi)
            Dim sOut As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return sOut
        End Using
    End Function

    ' Writes the job lines, runs the program on them and returns the result file's lines.
    Private Function RunJobs(ByVal ParamArray lsJobs() As String) As String()
        ' The test assembly lies in tests/bin/CONFIGURATION/net10.0/.
        Dim dirBin As New DirectoryInfo(AppContext.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        Dim sExe As String = Path.Combine(dirBin.Parent.Parent.Parent.Parent.FullName, "src", "bin", dirBin.Parent.Name, "net48", "RSThumbMgr.exe")
        File.WriteAllLines(Path.Combine(sDir, "jobs.txt"), lsJobs)
        Run("mono", sExe, "jobs.txt", "result.txt")
        Return File.ReadAllLines(Path.Combine(sDir, "result.txt"))
    End Function

    ' Asserts that a thumbnail has the format and fits in 64x64 with its longest side 64.
    Private Sub AssertThumb(ByVal sFile As String, ByVal sFormat As String)
        Dim aInfo As String() = Run("identify", "-format", "%m %w %h", sFile).Split(" "c)
        Assert.Equal(sFormat, aInfo(0))
        Assert.Equal(64, Math.Max(CInt(aInfo(1)), CInt(aInfo(2))))
        Assert.True(CInt(aInfo(1)) <= 64 And CInt(aInfo(2)) <= 64)
    End Sub

    ' A blank line, which holds no five quoted fields, fails as a job of its own and the batch goes on.
    <Fact>
    Public Sub ReportHasOneLinePerJobInOrderAndTheCount()
        Dim sSrc As String = Path.Combine(sDir, "none.png")
        Dim lsResult As String() = RunJobs(
            """XYZ"",""a.png"",""a_t.png"",""64"",""first""",
            "",
            """PDF"",""" & sSrc & """,""b_t.png"",""64"",""""")
        Assert.Equal({"""first"",""Fail""", """"",""Fail""", """" & sSrc & """,""Fail""", """0"",""0 Success, 3 Fail, 0 error"""}, lsResult)
    End Sub

    ' Runs jobs of one TYPE on a wide and a tall image that it makes and on a missing source; the
    ' second TYPE is in lower case, which the program also takes.
    Private Sub AssertThumbJobs(ByVal sType As String, ByVal sWide As String, ByVal sTall As String, ByVal sFormat As String)
        Run("convert", "-size", "300x200", "gradient:red-blue", sWide)
        Run("convert", "-size", "100x400", "plasma:", sTall)
        Dim sExt As String = "_t." & sFormat.ToLower
        Dim lsResult As String() = RunJobs(
            String.Format("""{0}"",""{1}"",""{1}{2}"",""64"",""1""", sType, sWide, sExt),
            String.Format("""{0}"",""{1}"",""{1}{2}"",""64"",""2""", sType.ToLower, sTall, sExt),
            String.Format("""{0}"",""none"",""none{1}"",""64"",""3""", sType, sExt))
        Assert.Equal({"""1"",""Success""", """2"",""Success""", """3"",""Fail""", """0"",""2 Success, 1 Fail, 0 error"""}, lsResult)
        AssertThumb(sWide & sExt, sFormat)
        AssertThumb(sTall & sExt, sFormat)
    End Sub

    <Fact>
    Public Sub BmpJobsWriteThumbnailsThroughMagickImage()
        AssertThumbJobs("BMP", "wide.bmp", "tall.bmp", "BMP")
    End Sub

    <Fact>
    Public Sub WinJobsWritePngThumbnailsThroughRSWinThumb()
        AssertThumbJobs("WIN", "wide.png", "tall.jpg", "PNG")
    End Sub
End Class
