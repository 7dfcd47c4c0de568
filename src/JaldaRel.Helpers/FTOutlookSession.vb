' Opens PST stores through a Redemption session and supplies a password when the file needs one.
' LogonPSTStore first tries the given password, or none. When FTPasswordProvider recognises the
' error message as password protection, it retries with a password cached here for the path, then
' with one from FTPasswordProvider, and finally asks the user through FormLogon. A password is
' cached for the path only after a logon with it succeeds.
Imports System
Imports System.Reflection
Imports System.Windows.Forms
Imports Redemption
Imports JaldaRel.Utils
Imports JaldaRel.Log
Imports JaldaRel.Helpers

Namespace JaldaRel.Helpers
Public Module FTOutlookSession

    Private Passwords As New Collection

    Public Function LogonPSTStore(ByRef Session As RDOSession, ByVal FilePath As String, ByRef DisplayName As Object, Optional ByVal Password As String = "", Optional ByVal SavePassword As Boolean = False) As RDOStore
        Dim pstStore As RDOStore = Nothing
        Try
            If String.IsNullOrEmpty(Password) Then
                pstStore = DirectCast(Session.LogonPstStore(FilePath, rdoStoreType.olStoreDefault, DisplayName, Missing.Value, Missing.Value), RDOStore)
            Else
                pstStore = DirectCast(Session.LogonPstStore(FilePath, Missing.Value, DisplayName, Password, Missing.Value), RDOStore)
                ' Reached only after LogonPstStore has returned, so a wrong password is never
                ' cached.
                AddPassword(FilePath, Password)
                If SavePassword Then FTPasswordProvider.AddPassword(FilePath, Password)
            End If
        Catch ex As System.Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If CBool(FTPasswordProvider.IsPstPasswordProtected(ex.Message)) Then
                    ' The stored passwords are tried only on a first attempt without a password. A
                    ' failing retry arrives here with a password set and goes straight to the
                    ' dialog.
                    If String.IsNullOrEmpty(Password) Then
                        Password = GetPassword(FilePath)
                        If String.IsNullOrEmpty(Password) Then
                            Password = FTPasswordProvider.GetPassword(FilePath)
                        End If
                        If Not String.IsNullOrEmpty(Password) Then
                            ' SavePassword is not passed, so a password recovered from storage is
                            ' not saved again.
                            Return LogonPSTStore(Session, FilePath, DisplayName, Password)
                        End If
                    End If
                    ' Using disposes the dialog on every way out: the retry, the rethrow and the
                    ' empty password.
                    Using frmLogon As New FormLogon
                        frmLogon.FileName = IO.Path.GetFileName(FilePath)
                        If (ex.Message.Length > 70) Then
                            ' The text after the first 70 characters of the error message is shown
                            ' as the dialog's PSTName.
                            frmLogon.PSTName = ex.Message.Substring(70, ex.Message.Length - 70)
                        End If
                        Dim resVal As DialogResult = frmLogon.ShowDialog
                        If (resVal = DialogResult.OK) Then
                            ' OK with an empty password falls out of the Catch, and the method
                            ' returns Nothing.
                            If Not String.IsNullOrEmpty(frmLogon.Password) Then
                                Return LogonPSTStore(Session, FilePath, DisplayName, frmLogon.Password, frmLogon.SavePassword)
                            End If
                        Else
                            Throw ex
                        End If
                    End Using
                Else
                    Throw ex
                End If
            Else
                Throw ex
            End If
        End Try
        Return pstStore
    End Function

    ''' <summary>
    ''' Key lookup ignores case, so paths differing only in case share one entry.
    ''' </summary>
    Private Function GetPassword(ByVal FilePath As String) As String
        Try
            If Passwords.Contains(FilePath) Then
                Return CStr(Passwords(FilePath))
            End If
        Catch
        End Try
        Return ""
    End Function

    Private Sub AddPassword(ByVal FilePath As String, ByVal Password As String)
        Try
            If Not Passwords.Contains(FilePath) Then
                ' The first password cached for a path is kept, and later ones for the same path
                ' are not stored here.
                Passwords.Add(Password, FilePath)
            End If
        Catch
        End Try
    End Sub

End Module
End Namespace
