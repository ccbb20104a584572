' Reads facts about the machine, the user and running processes, mostly turning exceptions into an
' empty string or False. computer, User, OSVersion and Domainname declare no return type and so
' return Object. OSVersion returns the OperatingSystem object itself rather than text.
Imports System.IO
Imports System.Security.Principal
Imports System.Threading


Public Class Class_h_environment
    Public Shared Function computer()
        Try
            computer = My.Computer.Name
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Shared Function User()
        Try
            User = Environment.UserName
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Switches the whole AppDomain to the Windows principal policy before reading the thread's
    ''' principal, a setting that persists for later code in that domain.
    ''' </summary>
    Public Shared Function isAdmin() As Boolean
        Try
            AppDomain.CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal)
            Dim wp As WindowsPrincipal = CType(Thread.CurrentPrincipal, WindowsPrincipal)
            Return wp.IsInRole(WindowsBuiltInRole.Administrator)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function OSVersion()
        Try
            OSVersion = Environment.OSVersion
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function specialfolder_temp() As String
        specialfolder_temp = Path.GetTempPath
    End Function

    Public Shared Function specialfolder_system32() As String
        specialfolder_system32 = Environment.GetFolderPath(Environment.SpecialFolder.System)
    End Function

    Public Shared Function specialfolder_userprofile() As String
        specialfolder_userprofile = Environment.GetEnvironmentVariable("userprofile")
    End Function

    Public Shared Function specialfolder_windir() As String
        specialfolder_windir = Environment.GetEnvironmentVariable("windir")
    End Function

    ''' <summary>
    ''' Undefined environment variables come back as Nothing, for example ProgramFiles(x86) on a
    ''' system without it.
    ''' </summary>
    Public Shared Function specialfolder_ProgramFiles_x86() As String
        specialfolder_ProgramFiles_x86 = Environment.GetEnvironmentVariable("ProgramFiles(x86)")
    End Function

    Public Shared Function specialfolder_ProgramFiles() As String
        specialfolder_ProgramFiles = Environment.GetEnvironmentVariable("ProgramFiles")
    End Function

    ''' <summary>
    ''' A domain equal to the machine name means a local account, which is reported as an empty
    ''' string.
    ''' </summary>
    Public Shared Function Domainname()
        Try
            Dim xdomain As String = Environment.UserDomainName
            If xdomain = computer() Then
                Return ""
            End If
            Return xdomain
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Counts processes whose name matches case-insensitively; ProcessName has no .exe extension. 0
    ''' means none are running and 2 means two instances.
    ''' </summary>
    Public Shared Function Process_is_running(ByVal xprocess_name As String) As Integer
        Dim n As Integer = 0
        Dim p As Process() = Process.GetProcesses()
        Dim i As Integer
        For i = 0 To p.Length - 1
            If LCase(xprocess_name) = LCase(p(i).ProcessName) Then
                n = n + 1
            End If
        Next
        Return n
    End Function

End Class
