Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Public Class mainForm
    ''' <summary>
    ''' Called through Invoke, so progress and the final launch run on the UI thread: 0 advances the
    ''' bar and -1 finishes.
    ''' </summary>
    Protected Delegate Sub ChangeValue(ByVal k As Integer)
    Protected cv As ChangeValue
    Protected rw As ReadWriteINI
    Dim md5 As String = ""
    ' Holds the update timer, so it is not collected before it fires.
    Dim t As System.Threading.Timer
    Private Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As Integer) As Integer

    Private Sub mainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            If Not My.Computer.FileSystem.FileExists(Application.StartupPath + "\vs.exe") Then
                MsgBox("程序已损坏,请重新下载!", vbInformation, "提示")
                Close()
                Return
            Else
                md5 = MD5Encrypt(My.Computer.FileSystem.ReadAllBytes(Application.StartupPath + "\vs.exe"))
            End If
            If needUpdate() Then
                cv = New ChangeValue(AddressOf _cv)
                ' rw was set by verifyFile inside needUpdate, so this read depends on that call
                ' order.
                Dim v() As String = rw.GetSectionNames()
                ' One step per section: with three sections, the bar reaches 3 after three calls
                ' of _cv(0).
                pb.Maximum = v.Length
                ' Fires once after one second (an infinite period disables repeats) on a thread-pool
                ' thread, so run must reach the form through Invoke.
                t = New System.Threading.Timer(AddressOf run, v, 1000, System.Threading.Timeout.Infinite)
                SetForegroundWindow(Me.Handle)
            Else
                Close()
                ' Without an update, vs.exe starts at once and receives the uppercase hex hash of
                ' its own bytes as its argument.
                Process.Start(Application.StartupPath + "\vs.exe", md5)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, "提示")
        End Try
    End Sub

    Private Sub run(ByVal ob As Object)
        Try
            Dim tp As String = Application.StartupPath + "\temp"
            For Each v As String In CType(ob, String())
                Dim path As String = rw.GetValue(v, "path")
                Dim source As String = resolveInside(tp, v)
                Dim target As String = resolveInside(Application.StartupPath, path)
                ' Entries that resolve outside temp or outside the startup folder are skipped, yet
                ' they still advance the progress bar.
                If source IsNot Nothing AndAlso target IsNot Nothing Then
                    My.Computer.FileSystem.MoveFile(source, target, True)
                End If
                Me.Invoke(cv, 0)
            Next
            System.Threading.Thread.Sleep(500)
            My.Computer.FileSystem.DeleteDirectory(tp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Me.Invoke(cv, -1)
        Catch ex As Exception
            ' Any failure still finishes with -1, so vs.exe is launched and the form closes even
            ' after a partial move.
            Me.Invoke(cv, -1)
        End Try
    End Sub

    Private Sub _cv(ByVal k As Integer)
        Try
            If k = -1 Then
                ' The hash is computed again because the move may have replaced vs.exe.
                md5 = MD5Encrypt(My.Computer.FileSystem.ReadAllBytes(Application.StartupPath + "\vs.exe"))
                Process.Start(Application.StartupPath + "\vs.exe", md5)
            Else
                pb.Value += 1
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, "提示")
        Finally
            ' Closing sits in Finally, so the form goes away even when vs.exe fails to start.
            If k = -1 Then Close()
        End Try

    End Sub

    Private Function needUpdate() As Boolean
        Try
            Dim a As String = Application.StartupPath
            ' A temp_ folder cancels the update: it and temp are deleted, and no files move.
            If My.Computer.FileSystem.DirectoryExists(a + "\temp_") Then
                My.Computer.FileSystem.DeleteDirectory(a + "\temp_", FileIO.DeleteDirectoryOption.DeleteAllContents)
                If My.Computer.FileSystem.DirectoryExists(a + "\temp") Then
                    My.Computer.FileSystem.DeleteDirectory(a + "\temp", FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
                Return False
            End If
            If Not My.Computer.FileSystem.DirectoryExists(a + "\temp") Then
                Return False
            End If
            If Not My.Computer.FileSystem.FileExists(a + "\temp\update.ini") Then
                Return False
            End If
            If Not verifyFile() Then
                ' A temp folder that fails verification is removed, so it is not tried again on
                ' the next start.
                My.Computer.FileSystem.DeleteDirectory(a + "\temp", FileIO.DeleteDirectoryOption.DeleteAllContents)
                Return False
            End If
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Function verifyFile() As Boolean
        Dim tp As String = Application.StartupPath + "\temp"
        rw = New ReadWriteINI(tp + "\update.ini")
        Dim array() As String = rw.GetSectionNames()
        ' An update.ini with no sections is rejected; otherwise every section must pass, since any
        ' failure returns False at once.
        If array.Length = 0 Then
            Return False
        Else
            Dim valid As Boolean = False
            For Each v As String In array
                Dim path As String = rw.GetValue(v, "path")
                If (path.Length = 0) Then
                    Return False
                End If
                If resolveInside(Application.StartupPath, path) Is Nothing Then
                    Return False
                End If
                If resolveInside(tp, v) Is Nothing Then
                    Return False
                End If
                If Not My.Computer.FileSystem.FileExists(tp + "\" + v) Then
                    Return False
                Else
                    valid = True
                End If
            Next
            Return valid
        End If
    End Function

    Private Function resolveInside(ByVal baseDir As String, ByVal name As String) As String
        Try
            ' Normalizing to exactly one trailing separator keeps a sibling such as C:\app2 from
            ' passing a prefix check against C:\app.
            Dim root As String = System.IO.Path.GetFullPath(baseDir).TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar
            ' Combine returns a rooted name unchanged and GetFullPath collapses .., so for C:\app
            ' and ..\x.dll, full becomes C:\x.dll and is refused; an empty name gives C:\app,
            ' which also lacks the prefix.
            Dim full As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(root, name))
            If Not full.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If
            Return full
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function MD5Encrypt(ByVal bytes() As Byte) As String
        Dim md5 As HashAlgorithm = CryptoConfig.CreateFromName("MD5")
        Dim tmparray() As Byte = md5.ComputeHash(bytes)
        Dim sb As New StringBuilder
        For i As Integer = 0 To tmparray.Length - 1
            ' X2 gives two uppercase hex digits per byte, so the 16-byte MD5 becomes 32
            ' characters.
            sb.Append(tmparray(i).ToString("X2"))
        Next
        Return sb.ToString
    End Function
End Class
