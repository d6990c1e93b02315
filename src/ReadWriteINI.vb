' Wraps the Win32 private-profile API to read and write the one INI file whose path is held in
' File. SetValue and GetValue pass section and entry names straight through. GetSectionNames and
' GetEntryNames call the reader with 0 in place of a name, which makes the API return a list of
' names separated by nulls. Each reader retries with a doubled buffer until the result provably
' fits, so no value or list comes back cut short.
Imports System
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.Permissions


Public Class ReadWriteINI

    ' --- Constructors ---
    Public Sub New(ByVal file As String)
        _file = file
    End Sub

    ''' <summary>
    ''' Leaves File as Nothing, so File must be assigned before any read or write.
    ''' </summary>
    Public Sub New()

    End Sub


    ' --- Win32 API imports ---
    <DllImport("kernel32", EntryPoint:="WritePrivateProfileString", SetLastError:=True)> _
    Private Shared Function WritePrivateProfileString(ByVal section As String, _
                                           ByVal key As String, ByVal value As String, ByVal fileName As String) As Integer
    End Function
    ''' <summary>
    ''' These overloads take an Integer where the API expects a string pointer, so passing 0 sends a
    ''' null name, which switches the API into its list-all-names mode.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="WritePrivateProfileString", SetLastError:=True)> _
    Private Shared Function WritePrivateProfileString(ByVal section As String, _
                                           ByVal key As String, ByVal value As Integer, ByVal fileName As String) As Integer
    End Function
    <DllImport("kernel32", EntryPoint:="WritePrivateProfileString", SetLastError:=True)> _
    Private Shared Function WritePrivateProfileString(ByVal section As String, _
                                           ByVal key As Integer, ByVal value As String, ByVal fileName As String) As Integer
    End Function
    ' string reader
    <DllImport("kernel32", EntryPoint:="GetPrivateProfileString")> _
    Private Shared Function GetPrivateProfileString(ByVal section As String, ByVal key As String, ByVal defaultValue As String, _
         ByVal result As StringBuilder, ByVal size As Integer, ByVal fileName As String) As Integer
    End Function
    ' byte array reader
    <DllImport("kernel32", EntryPoint:="GetPrivateProfileString")> _
    Private Shared Function GetPrivateProfileString(ByVal section As String, ByVal key As Integer, ByVal defaultValue As String, _
         <MarshalAs(UnmanagedType.LPArray)> ByVal result As Byte(), ByVal size As Integer, ByVal fileName As String) As Integer
    End Function
    <DllImport("kernel32", EntryPoint:="GetPrivateProfileString")> _
    Private Shared Function GetPrivateProfileString(ByVal section As Integer, ByVal key As String, ByVal defaultValue As String, _
         <MarshalAs(UnmanagedType.LPArray)> ByVal result As Byte(), ByVal size As Integer, ByVal fileName As String) As Integer
    End Function


    ' --- Class Properties ---
    Private _file As String
    Public Property File() As String
        Get
            Return _file
        End Get
        Set(ByVal value As String)
            _file = value
        End Set
    End Property


    ' --- Writes a value ---
    Public Function SetValue(ByVal section As String, ByVal entry As String, _
        ByVal value As String) As Boolean
        ' The API returns nonzero on success, so a zero result becomes False; a Nothing value
        ' reaches it as null, which removes the entry.
        Return (Not WritePrivateProfileString(section, entry, value, Me.File) = 0)
    End Function


    ' --- Reads a value ---
    Public Function GetValue(ByVal section As String, ByVal entry As String) As String
        Dim length As Integer = 250
        Do
            Dim builder As System.Text.StringBuilder = New System.Text.StringBuilder(length)
            Dim resultLength As Integer = GetPrivateProfileString(section, entry, "", builder, length, Me.File)
            ' When the buffer is too small, the API returns size minus one, so reaching that value
            ' means truncation: a 249-character value read with length 250 returns 249, and the
            ' loop retries with 500.
            If resultLength < length - 1 Then
                ' A missing section or entry yields the empty default, so a resultLength of 0 maps
                ' to String.Empty.
                Return If(resultLength = 0, String.Empty, builder.ToString)
            End If
            length *= 2
        Loop
    End Function


    ' --- Reads a list of //entries/// in a section
    Public Function GetEntryNames(ByVal section As String) As String()
        Dim bufferSize As Integer = 500
        Do
            Dim result(bufferSize - 1) As Byte
            Dim resultLength As Integer = GetPrivateProfileString(section, 0, "", result, bufferSize, Me.File)
            ' For list reads, a full buffer is reported as size minus two, hence the -2 margin:
            ' with 500 bytes, a return of 498 doubles the buffer to 1000.
            If (resultLength < bufferSize - 2) Then
                ' Dropping the last character removes the trailing separator, so "a\0b\0" splits
                ' into {"a", "b"}. The names are in the system's ANSI code page, as strings are passed.
                Dim sBuf As String = (System.Text.Encoding.Default.GetString(result, 0, resultLength - (If(resultLength > 0, 1, 0))))
                ' An empty section or a missing file gives resultLength 0 and an empty string, and
                ' so an empty array rather than one blank name.
                If sBuf = "" Then
                    Return New String() {}
                Else
                    Return sBuf.Split(ChrW(0))
                End If
            End If
            bufferSize *= 2
        Loop
    End Function

    ' --- Reads a list of //sections/// ---
    Public Function GetSectionNames() As String()
        Dim bufferSize As Integer = 500
        Do
            Dim result(bufferSize - 1) As Byte
            ' Section 0 with an empty key asks for every section name in the file, returned with
            ' the same separators and trailing null as entry names.
            Dim resultLength As Integer = GetPrivateProfileString(0, "", "", result, bufferSize, Me.File)
            If (resultLength < (bufferSize - 2)) Then
                Dim sBuf As String = (System.Text.Encoding.Default.GetString(result, 0, resultLength - (If(resultLength > 0, 1, 0))))
                If sBuf = "" Then
                    Return New String() {}
                Else
                    Return sBuf.Split(ChrW(0))
                End If
            End If
            bufferSize *= 2
        Loop
    End Function
End Class
