''' <summary>
''' File name helpers. Invalid names give False or "" instead of an exception.
''' </summary>
Public Class class_h_file

    Public Shared Function exists(ByVal xdatei As String) As Boolean
        exists = False
        Try
            exists = System.IO.File.Exists(xdatei)
        Catch ex As Exception
            exists = False
        End Try
    End Function

    ''' <summary>
    ''' The folder of a file name, without the last separator.
    ''' </summary>
    Public Shared Function directory_get(ByVal xdatei As String) As String
        directory_get = ""
        Try
            directory_get = System.IO.Path.GetDirectoryName(xdatei)
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function filename_get(ByVal xdatei As String) As String
        filename_get = ""
        Try
            filename_get = System.IO.Path.GetFileName(xdatei)
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function filename_without_extension_get(ByVal xdatei As String) As String
        filename_without_extension_get = ""
        Try
            filename_without_extension_get = System.IO.Path.GetFileNameWithoutExtension(xdatei)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' The extension with its dot, e.g. ".evtx".
    ''' </summary>
    Public Shared Function extension_get(ByVal xdatei As String) As String
        extension_get = ""
        Try
            extension_get = System.IO.Path.GetExtension(xdatei)
        Catch ex As Exception
        End Try
    End Function

End Class
