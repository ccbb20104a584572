' Wraps System.IO directory calls so that each returns False or an empty string instead of
' throwing, and derives a path's parent. exists, create and delete only report success; the
' exception details are dropped.
Imports System.IO

Public Class class_h_directory

    Public Shared Function exists(ByVal xverz As String) As Boolean
        exists = False
        Try
            If Directory.Exists(xverz) = True Then
                exists = True
            End If

        Catch ex As Exception
            exists = False
        End Try
    End Function

    Public Shared Function create(xverz As String) As Boolean
        create = False

        Try
            Directory.CreateDirectory(xverz)
            create = True
        Catch ex As Exception
            create = False
        End Try
    End Function

    Public Shared Function delete(ByVal xverz As String, ByVal xrecursive As Boolean) As Boolean
        delete = False
        Try
            Directory.Delete(xverz, xrecursive)
            delete = True
        Catch ex As Exception
            delete = False
        End Try
    End Function

    ''' <summary>
    ''' After one trailing backslash is dropped, returns the path up to and including its last
    ''' backslash. This happens only when instr_count's backslash result exceeds xstart, which is 3
    ''' for a UNC path (its \\server\share prefix holds three) and 1 otherwise; else the result is
    ''' empty.
    ''' </summary>
    Public Shared Function get_upper_dir(ByVal xverz As String) As String
        get_upper_dir = ""

        Try
            Dim xallgemein As New Class_Allgemein
            If Right(xverz, 1) = "\" Then
                xverz = Left(xverz, Len(xverz) - 1)
            End If

            Dim xstart As Integer = 1
            If Left(xverz, 2) = "\\" Then
                'ein UNC-Name sieht so aus: \\server\share
                xstart = 3
            End If
            If xallgemein.instr_count(xverz, "\") > xstart Then
                get_upper_dir = Left(xverz, InStrRev(xverz, "\"))
            End If

        Catch ex As Exception
            get_upper_dir = ""
        End Try
    End Function

End Class
