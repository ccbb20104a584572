''' <summary>
''' General helpers: program folder and name, ini file, last error text, shell start and hex text.
''' </summary>
Public Class Class_h

    ''' <summary>
    ''' The last error text; each failure overwrites it.
    ''' </summary>
    Public Shared error_description As String = ""

    ''' <summary>
    ''' The folder of the program, ending with a separator.
    ''' </summary>
    Public Shared Function programm_verzeichnis() As String
        programm_verzeichnis = AppDomain.CurrentDomain.BaseDirectory
        If Right(programm_verzeichnis, 1) <> "\" And Right(programm_verzeichnis, 1) <> "/" Then
            programm_verzeichnis = programm_verzeichnis & "\"
        End If
    End Function

    ''' <summary>
    ''' The name of the program file without extension, e.g. "AppLockerLog".
    ''' </summary>
    Public Function programm_datei() As String
        programm_datei = GetType(Class_h).Assembly.GetName().Name
    End Function

    ''' <summary>
    ''' Returns the value of the first line "xschluessel=value" (key compared without case), or ""
    ''' when the file or the key is missing.
    ''' </summary>
    Public Function ini_einlesen(ByVal xdatei As String, ByVal xschluessel As String) As String
        ini_einlesen = ""
        Try
            For Each xzeile As String In System.IO.File.ReadAllLines(xdatei)
                Dim xpos As Integer = InStr(xzeile, "=")
                If xpos > 0 Then
                    If LCase(Trim(Left(xzeile, xpos - 1))) = LCase(xschluessel) Then
                        Return Trim(Mid(xzeile, xpos + 1))
                    End If
                End If
            Next
        Catch ex As Exception
            error_description = Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Opens a file or address with the system's shell; off Windows the desktop's opener xdg-open
    ''' takes that part. xwarten waits for the started program to end; xsichtbar False starts it
    ''' hidden. A failure is kept in error_description and gives False.
    ''' </summary>
    Public Shared Function shell_run_short(ByVal xziel As String, ByVal xwarten As Boolean, ByVal xsichtbar As Boolean) As Boolean
        shell_run_short = False
        Try
            Dim xinfo As ProcessStartInfo
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                xinfo = New ProcessStartInfo("xdg-open", """" & xziel & """") With {.UseShellExecute = False}
            Else
                xinfo = New ProcessStartInfo(xziel) With {.UseShellExecute = True}
            End If
            If xsichtbar = False Then
                xinfo.WindowStyle = ProcessWindowStyle.Hidden
            End If
            Dim xprocess As Process = Process.Start(xinfo)
            If xwarten = True Then
                xprocess.WaitForExit()
            End If
            shell_run_short = True
        Catch ex As Exception
            error_description = Err.Description
        End Try
    End Function

    ''' <summary>
    ''' The bytes as hex text, two upper-case digits each, e.g. {&amp;HA1, &amp;H0B} gives "A10B".
    ''' </summary>
    Public Shared Function Bytes_To_String(ByVal xbytes() As Byte) As String
        Bytes_To_String = ""
        If Not xbytes Is Nothing Then
            Bytes_To_String = Replace(BitConverter.ToString(xbytes), "-", "")
        End If
    End Function

End Class
