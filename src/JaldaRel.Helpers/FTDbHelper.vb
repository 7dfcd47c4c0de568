' Stores and looks up one password per file path in the SQLite table tblStores, using a single
' connection held in the module-wide SQLConnection property. A caller must assign SQLConnection
' before either method runs. If it is unset, the resulting exception is logged like any other.
' Each method opens the connection when it is not already open and leaves it open afterwards.
' Errors are logged and swallowed, so a caller sees only an empty string or an unchanged table.
Imports System
Imports System.Data
Imports System.Data.SQLite
Imports JaldaRel.Log

Namespace JaldaRel.Helpers
Public Module FTDbHelper

    Private _SQLConnection As SQLiteConnection

    Public Property SQLConnection() As SQLiteConnection
        Get
            Return _SQLConnection
        End Get
        Set(ByVal Value As SQLiteConnection)
            _SQLConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads only the first matching row. Result stays "" when no row matches or when reading
    ''' fails, so "" also stands for "unknown".
    ''' </summary>
    Public Function GetPassword(ByVal FilePath As String) As String
        Dim Result As String = ""
        Try
            If SQLConnection.State <> ConnectionState.Open Then
                SQLConnection.Open()
            End If
            Using dbCmd As SQLiteCommand = SQLConnection.CreateCommand()
                dbCmd.CommandText = "SELECT Password from tblStores WHERE FilePath = @FilePath"
                Dim FilePathParam As New SQLiteParameter("@FilePath", FilePath)
                dbCmd.Parameters.Add(FilePathParam)
                Using dbReader As SQLiteDataReader = dbCmd.ExecuteReader()
                    If dbReader.Read() Then
                        Result = dbReader.GetString(0)
                    End If
                    dbReader.Close()
                End Using
            End Using
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Both parameters are bound before the lookup, so the same command can run the UPDATE or
    ''' INSERT afterwards without being rebuilt.
    ''' </summary>
    Public Sub SetPassword(ByVal FilePath As String, ByVal Password As String)
        Try
            If SQLConnection.State <> ConnectionState.Open Then
                SQLConnection.Open()
            End If
            Using dbCmd As SQLiteCommand = SQLConnection.CreateCommand()
                dbCmd.CommandText = "SELECT Password from tblStores WHERE FilePath = @FilePath"
                Dim FilePathParam As New SQLiteParameter("@FilePath", FilePath)
                dbCmd.Parameters.Add(FilePathParam)
                Dim PasswordParam As New SQLiteParameter("@Password", Password)
                dbCmd.Parameters.Add(PasswordParam)
                Dim SqlText As String = ""
                ' For example, a stored "abc" with a new "abc" leaves SqlText empty and nothing is
                ' written, a new "xyz" picks the UPDATE, and a path with no row picks the INSERT.
                Using dbReader As SQLiteDataReader = dbCmd.ExecuteReader()
                    If dbReader.Read() Then
                        Dim OldPassword As String = dbReader.GetString(0)
                        If Password <> OldPassword Then SqlText = "UPDATE tblStores SET Password = @Password WHERE FilePath = @FilePath"
                    Else
                        SqlText = "INSERT INTO tblStores (FilePath, Password) VALUES(@FilePath, @Password)"
                    End If
                    dbReader.Close()
                End Using
                ' The write runs only after the reader's Using block has disposed it, so the
                ' command is free to be reused.
                If (Not String.IsNullOrEmpty(SqlText)) Then
                    dbCmd.CommandText = SqlText
                    dbCmd.ExecuteNonQuery()
                End If
            End Using
        Catch ex As Exception
            FTLog.Error(ex.Message)
        End Try
    End Sub

End Module
End Namespace
