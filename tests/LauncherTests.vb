Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports Xunit

' StartApp is single-instance: no two tests may run it at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the built StartApp.exe as a user does, under Mono and the display in DISPLAY, in a
''' fresh folder that holds it, its libraries and the vs.exe stand-in.
''' </summary>
Public Class LauncherTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own random folder under the temp path, since xUnit builds a new instance
    ''' for every test, so no two tests share files; Dispose deletes it whole.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The app sits one level below root, so an update path with "..\" would land in root, where
    ''' OneBadSectionOrNoneRejectsTheUpdateWhole looks for stray .txt files.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(root, "app")
    ''' <summary>
    ''' Holds every process Start launched, failed attempts included, so Dispose can end any still
    ''' running.
    ''' </summary>
    Private ReadOnly started As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' The app's files are looked for beside the assembly that defines ReadWriteINI; a pattern
        ' that matches nothing copies nothing.
        Dim built As String = Path.GetDirectoryName(GetType(ReadWriteINI).Assembly.Location)
        For Each pattern As String In {"StartApp.exe*", "System.*.dll", "lib*.so", "vs.exe"}
            For Each f As String In Directory.GetFiles(built, pattern)
                File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
            Next
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In started
            ' Only live processes are killed, but each is waited on, so none is still running in
            ' the folder when it is deleted.
            If Not p.HasExited Then p.Kill()
            p.WaitForExit()
        Next
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Starts StartApp. Now and then, under Mono, the X connection breaks while it opens beside
    ''' the single-instance listener, and StartApp dies at once with an error: that start is made
    ''' again.
    ''' </summary>
    Private Function Start() As Process
        ' UseShellExecute must be False for the EnvironmentVariables set below to reach the
        ' process.
        Dim info As New ProcessStartInfo("mono", "StartApp.exe") With {.WorkingDirectory = dir, .UseShellExecute = False}
        ' MONO_IOMAP lets Mono resolve Windows-style paths, such as the backslashes in update.ini
        ' paths like data\a.txt.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Under Mono the locale gives the ANSI code page; UTF-8 holds the Chinese names.
        info.EnvironmentVariables("LC_ALL") = "C.UTF-8"
        For attempt As Integer = 1 To 3
            Dim p As Process = Process.Start(info)
            started.Add(p)
            ' A process still running after 3 s, or one that ended with code 0, is a good start;
            ' only a quick nonzero exit is tried again, e.g. code 1 after half a second leads to
            ' attempt 2.
            If Not p.WaitForExit(3000) OrElse p.ExitCode = 0 Then Return p
        Next
        Throw New Xunit.Sdk.XunitException("StartApp failed three times")
    End Function

    ''' <summary>Starts StartApp, which must end by itself, and returns what vs.exe was given.</summary>
    Private Function RunToVs() As String
        ' StartApp must start vs.exe and then exit on its own within 60 s.
        Assert.True(Start().WaitForExit(60000), "StartApp did not end")
        Dim log As String = Path.Combine(dir, "vs.log")
        ' vs.exe may still be writing after StartApp ends, so the log is polled up to 200 times at
        ' 100 ms, about 20 s; an empty file counts as not yet written.
        For i As Integer = 1 To 200
            If File.Exists(log) AndAlso New FileInfo(log).Length > 0 Then
                Dim args As String = File.ReadAllText(log).Trim()
                ' Deleting the log keeps a later RunToVs in the same test from reading this run's
                ' arguments.
                File.Delete(log)
                Return args
            End If
            Thread.Sleep(100)
        Next
        Throw New Xunit.Sdk.XunitException("vs.exe was not started")
    End Function

    Private Function Md5Of(ByVal file As String) As String
        Using md5 As MD5 = MD5.Create()
            ' Gives uppercase hex with no dashes, e.g. bytes AB 01 give "AB01"; a trimmed vs.log
            ' equals this only if vs.exe got the hash as its sole argument.
            Return BitConverter.ToString(md5.ComputeHash(IO.File.ReadAllBytes(file))).Replace("-", "")
        End Using
    End Function

    ' Starts StartApp without vs.exe and waits until its message box shows.
    Private Function StartWithoutVs() As Process
        ' With vs.exe gone, StartApp is expected to show a message and stay open rather than exit.
        File.Delete(Path.Combine(dir, "vs.exe"))
        Dim app As Process = Start()
        For i As Integer = 1 To 100
            ' xwininfo lists every window on DISPLAY with its quoted title; this polls up to 100
            ' times at 200 ms for one titled 提示.
            Dim info As New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Using xwininfo As Process = Process.Start(info)
                If xwininfo.StandardOutput.ReadToEnd().Contains("""提示""") Then Return app
            End Using
            Thread.Sleep(200)
        Next
        Throw New Xunit.Sdk.XunitException("StartApp showed no message")
    End Function

    Private Sub WriteUpdate(ByVal ini As String)
        ' Stages an update: temp holds a.txt with "new" beside the given update.ini text.
        Directory.CreateDirectory(Path.Combine(dir, "temp"))
        File.WriteAllText(Path.Combine(dir, "temp", "a.txt"), "new")
        File.WriteAllText(Path.Combine(dir, "temp", "update.ini"), ini)
    End Sub

    <Fact>
    Public Sub WithoutUpdateStartsVsWithItsMd5()
        Assert.Equal(Md5Of(Path.Combine(dir, "vs.exe")), RunToVs())
    End Sub

    <Fact>
    Public Sub WithoutVsShowsItsMessageAndStartsNothing()
        Dim app As Process = StartWithoutVs()
        ' The app is still waiting on its message, and the absence of vs.log shows nothing was
        ' launched.
        Assert.False(app.HasExited)
        Assert.False(File.Exists(Path.Combine(dir, "vs.log")))
    End Sub

    <Fact>
    Public Sub SecondInstanceEndsAtOnce()
        Dim first As Process = StartWithoutVs()
        ' Start accepts the second instance only if it exits with code 0 or outlives 3 s, so a
        ' quick nonzero exit fails here after three tries.
        Assert.True(Start().WaitForExit(10000))
        Assert.False(first.HasExited)
    End Sub

    <Fact>
    Public Sub PendingUpdateIsAppliedAndTheNewVsStarted()
        Directory.CreateDirectory(Path.Combine(dir, "data"))
        File.WriteAllText(Path.Combine(dir, "data", "a.txt"), "old")
        ' Each section names a file in temp and its path the destination under the app folder,
        ' written with backslashes.
        WriteUpdate("[a.txt]" & vbCrLf & "path=data\a.txt" & vbCrLf & "[vs.exe]" & vbCrLf & "path=vs.exe" & vbCrLf &
                    "[数据.txt]" & vbCrLf & "path=data\数据.txt" & vbCrLf)
        File.WriteAllText(Path.Combine(dir, "temp", "数据.txt"), "新")
        ' Two appended bytes give vs.exe different contents and MD5, so the hash checked below
        ' proves the replaced vs.exe was hashed and started.
        Dim newVs As Byte() = File.ReadAllBytes(Path.Combine(dir, "vs.exe")).Concat(New Byte() {0, 1}).ToArray()
        File.WriteAllBytes(Path.Combine(dir, "temp", "vs.exe"), newVs)

        Dim args As String = RunToVs()
        Assert.Equal("new", File.ReadAllText(Path.Combine(dir, "data", "a.txt")))
        Assert.Equal("新", File.ReadAllText(Path.Combine(dir, "data", "数据.txt")))
        Assert.Equal(newVs, File.ReadAllBytes(Path.Combine(dir, "vs.exe")))
        Assert.False(Directory.Exists(Path.Combine(dir, "temp")))
        Assert.Equal(Md5Of(Path.Combine(dir, "vs.exe")), args)
    End Sub

    <Fact>
    Public Sub TempUnderscoreCancelsTheUpdate()
        WriteUpdate("[a.txt]" & vbCrLf & "path=b.txt" & vbCrLf)
        ' A temp_ folder beside temp cancels the update: both folders go, b.txt is never written
        ' and vs.exe is unchanged.
        Directory.CreateDirectory(Path.Combine(dir, "temp_"))

        Assert.Equal(Md5Of(Path.Combine(dir, "vs.exe")), RunToVs())
        Assert.False(Directory.Exists(Path.Combine(dir, "temp_")))
        Assert.False(Directory.Exists(Path.Combine(dir, "temp")))
        Assert.False(File.Exists(Path.Combine(dir, "b.txt")))
    End Sub

    <Fact>
    Public Sub OneBadSectionOrNoneRejectsTheUpdateWhole()
        Dim good As String = "[a.txt]" & vbCrLf & "path=b.txt" & vbCrLf
        Dim md5 As String = Md5Of(Path.Combine(dir, "vs.exe"))
        ' The cases are an empty path, a path leaving the app folder, a section name leaving temp,
        ' a section whose file temp lacks, and no section at all; each must also stop the good
        ' a.txt section.
        For Each ini As String In {good & "[x.txt]" & vbCrLf & "path=",
                                   good & "[x.txt]" & vbCrLf & "path=..\x.txt",
                                   good & "[..\vs.exe]" & vbCrLf & "path=x.txt",
                                   good & "[missing.txt]" & vbCrLf & "path=x.txt",
                                   "path=b.txt"}
            WriteUpdate(ini)
            File.WriteAllText(Path.Combine(dir, "temp", "x.txt"), "x")

            Assert.Equal(md5, RunToVs())
            Assert.False(Directory.Exists(Path.Combine(dir, "temp")), ini)
            ' No .txt anywhere under root means b.txt was not written, nothing escaped via "..\",
            ' and the staged files left with temp.
            Assert.Empty(Directory.GetFiles(root, "*.txt", SearchOption.AllDirectories))
        Next
    End Sub
End Class
