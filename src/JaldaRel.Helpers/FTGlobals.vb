' Works out the file name of the default PST for a device folder. It first looks in devicePstPath
' for an existing file named "* (Default).pst". If there is none, it builds the name from the path
' of the Redemption session's default store. A fixed fallback name is used when that also fails.
Imports System.IO
Imports JaldaRel.Utils
Imports JaldaRel.Log

Namespace JaldaRel.Helpers
Public Module FTGlobals

    Public Const SyncID_File As String = "SyncID.id"

    Public Function GetDefaultPstName(ByRef rdoSession As Redemption.IRDOSession, ByVal devicePstPath As String) As String
        Dim pstFileName As String = String.Empty
        Try
            ' first look into pst folder ...
            Dim di As New DirectoryInfo(devicePstPath)
            ' If several files match, the first entry GetFiles returns is used, and that order is
            ' not guaranteed.
            Dim fiArr As FileInfo() = di.GetFiles("* (Default).pst")
            If fiArr.Length > 0 Then
                pstFileName = Path.GetFileName(fiArr(0).FullName)
            End If

        Catch ex As Exception
            ' A missing or unreadable folder is only logged, and the code falls through to the
            ' session lookup.
            FTLog.Error(ex.Message)
        End Try

        If String.IsNullOrEmpty(pstFileName) Then
            Try
                Dim rdoDefaultStore As Redemption.RDOPstStore = DirectCast(rdoSession.Stores.DefaultStore, Redemption.RDOPstStore)
                pstFileName = Path.GetFileNameWithoutExtension(rdoDefaultStore.PstPath)
                ' For example, "C:\Mail\Outlook.pst" gives "Outlook (Default).pst", and "J.Smith.pst"
                ' gives "J.Smith (Default).pst".
                pstFileName = pstFileName & " (Default).pst"

                Try
                    ' A failure while releasing the COM object is ignored, because the name has
                    ' already been computed.
                    FTComObjects.ReleaseComObject(rdoDefaultStore)
                Catch
                Finally
                    rdoDefaultStore = Nothing
                End Try
            Catch ex As Exception
                ' This is reached when the default store is absent or is not a PST store, since
                ' DirectCast or PstPath then throws.
                pstFileName = "Outlook (Default).pst"
            End Try
        End If
        Return pstFileName
    End Function

End Module
End Namespace
