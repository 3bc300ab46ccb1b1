' Holds the connection string from the ConnectSQLString app setting and, unless _ProgramVersion is
' "C", hands it out pointed at the local server.
Imports System.Configuration
Imports System.Data.SqlClient
Public Class DataObject

    Private _ProgramVersion As String = "L" 'P2:為遠端資料庫，L2:主機資料庫
    Private _ConnectionString As String = ConfigurationSettings.AppSettings("ConnectSQLString")

    Public ReadOnly Property ConnectionString() As String
        Get
            'P2:為遠端資料庫，L2:本機資料庫
            If _ProgramVersion <> "C" Then
                ' Keeps the text from the character before "database", e.g.
                ' "Server=abc;Database=X" becomes "Server=(local);;Database=X"; the result is
                ' stored, and reading it again gives the same string.
                _ConnectionString = "Server=(local);" & _
                    Mid(_ConnectionString, _ConnectionString.ToLower.IndexOf("database"))
            End If
            Return _ConnectionString
        End Get
    End Property

    Public ReadOnly Property ProgramVersion() As String
        Get
            Return _ProgramVersion
        End Get
    End Property

    Public Function ServerName() As String

        Dim strServerName As String = ""               '連接字串中不需使用單引號。
        Dim ServerEndIndex As Integer
        Dim equalIndex As Integer


        equalIndex = _ConnectionString.ToLower.IndexOf("=")
        If equalIndex >= 0 Then
            ServerEndIndex = _ConnectionString.ToLower.IndexOf(";", equalIndex)
            ' Reads the stored string, so it gives "(local)" once ConnectionString has been read;
            ' for "Server=abc;..." the equals sign is at 6 and the semicolon at 10, giving "abc".
            strServerName = Mid(_ConnectionString, equalIndex + 2, ServerEndIndex - equalIndex - 1)
        End If


        Return strServerName
    End Function

End Class
