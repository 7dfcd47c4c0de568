' Provides helpers for Redemption/MAPI folders. They map item message classes to folder classes,
' strip the top segment of a folder path, and fingerprint a folder's items as an MD5 hex string.
' They also read an on/off flag from the registry and keep a module-wide set of locked entry IDs.
' AddLockedItem records IDs only while that flag is 1, whereas RemoveLockedItem and
' ClearLockedItems act on whatever set exists. The set is created lazily and is shared with no
' locking. Both GetIsExchange overloads report True only for the public-folders store kind.
Imports System
Imports System.Collections
Imports System.Diagnostics

Imports System.Text
Imports System.Security.Cryptography
Imports Redemption
Imports JaldaRel.Utils

Namespace JaldaRel.Helpers
Public Module FTOutlookProviderHelper
    Public IgnoredOutlookFolders As Collection

    ''' <summary>
    ''' The search for a dot starts at index 4, so the second dot is found. For example,
    ''' "IPM.Note.SMIME" becomes "IPM.Note" and returns "IPF.Note", while "IPM.Schedule.Meeting"
    ''' becomes "IPM.Schedule" and falls to the default "IPF.Note". Matching ignores case. Input
    ''' shorter than four characters makes IndexOf throw.
    ''' </summary>
    Public Function GetRdoFolderTypeFromItemType(ByVal itemType As String) As String
        Dim i As Integer
        Dim entryType As String = "IPF.Note"
        Dim lowerEntryType As String

        i = itemType.IndexOf(".", 4)
        If (i > 0) Then
            entryType = itemType.Substring(0, i)
        Else
            entryType = itemType
        End If

        lowerEntryType = entryType.ToLower()
        If (lowerEntryType = "ipm.appointment") Then
            Return "IPF.Appointment"
        ElseIf (lowerEntryType = "ipf.appointment") Then
            Return "IPF.Appointment"
        ElseIf (lowerEntryType = "ipm.contact") Then
            Return "IPF.Contact"
        ElseIf (lowerEntryType = "ipf.contact") Then
            Return "IPF.Contact"
        ElseIf (lowerEntryType = "ipm.activity") Then
            Return "IPF.Journal"
        ElseIf (lowerEntryType = "ipm.journal") Then
            Return "IPF.Journal"
        ElseIf (lowerEntryType = "ipf.journal") Then
            Return "IPF.Journal"
        ElseIf (lowerEntryType = "ipm.note") Then
            Return "IPF.Note"
        ElseIf (lowerEntryType = "ipf.note") Then
            Return "IPF.Note"
        ElseIf (lowerEntryType = "ipm.post") Then
            Return "IPF.Note"
        ElseIf (lowerEntryType = "ipf.post") Then
            Return "IPF.Note"
        ElseIf (lowerEntryType = "ipm.stickynote") Then
            Return "IPF.StickyNote"
        ElseIf (lowerEntryType = "ipf.stickynote") Then
            Return "IPF.StickyNote"
        ElseIf (lowerEntryType = "ipm.task") Then
            Return "IPF.Task"
        ElseIf (lowerEntryType = "ipf.task") Then
            Return "IPF.Task"
        Else
            Return "IPF.Note"
        End If
    End Function

    ''' <summary>
    ''' Drops the first two characters and then everything up to the next backslash. For example,
    ''' "\\Personal Folders\Inbox\Sub" gives "Inbox\Sub", and "\\Personal Folders" gives "". Input
    ''' shorter than two characters throws.
    ''' </summary>
    Public Function PathWithoutTopName(ByVal FolderPath As String) As String
        Dim i As Integer
        FolderPath = FolderPath.Substring(2)
        i = FolderPath.IndexOf("\")
        If (i >= 0) Then
            Return FolderPath.Substring(i + 1)
        ElseIf (i = -1) Then
            Return ""
        Else
            Return FolderPath
        End If
    End Function

    ''' <summary>
    ''' The hash changes when any item's value in the two chosen columns changes, or when FilterHash
    ''' changes. The result is 32 lowercase hex characters.
    ''' </summary>
    Public Function GetFolderHash(ByVal Folder As RDOFolder, ByVal FilterHash As String) As String
        Dim md5 As MD5 = System.Security.Cryptography.MD5.Create()
        Dim FolderHash As String = ""
        Try
            Dim TimerTable As MAPITable

            ' The modification time and message flags property tags
            ' Set the columns to the table so we can read actual values
            Dim Columns As IRDOColumns
            Dim PropsArray As ArrayList
            Dim TotalRows As Integer


            ' Grab all the timestamps

            TimerTable = CType(Folder.Items, IRDOItems).MAPITable

            PropsArray = New ArrayList

            PropsArray.Add(&H30080040)
            PropsArray.Add(&HE070003)

            ' The column order fixes the row layout: index 0 is the time and index 1 is the flags.
            CType(TimerTable, _IMAPITable).Columns = PropsArray.ToArray()

            ' Start reading the table from the beginning

            CType(TimerTable, _IMAPITable).GoToFirst()

            TotalRows = 0

            Do

                Dim ItemsArray As Array = Nothing

                ' Get the rows in the table 2000 at a time
                ItemsArray = CType(TimerTable, _IMAPITable).GetRows(2000)


                ' make sure there are items in the array
                If (Not (ItemsArray Is Nothing)) Then

                    ' Get the total number of rows in the returned array
                    TotalRows = ItemsArray.GetLength(0)

                Else

                    ' An empty batch ends the loop, so rows are read 2000 at a time until the
                    ' table is exhausted.
                    TotalRows = 0

                End If


                Dim i As Integer

                For i = 1 To TotalRows

                    ' get the row for the current entry
                    Dim RowArray As Array
                    RowArray = ItemsArray(i - 1)

                    ' Append both property values
                    If (Not RowArray Is Nothing) Then
                        FolderHash = FolderHash & RowArray(0).ToString
                        FolderHash = FolderHash & RowArray(1).ToString
                    End If

                Next i 'next row


            Loop While TotalRows > 0 ' until zero rows retrieved from the table

        Catch ex As Exception

        End Try

        ' Any error while reading the table is swallowed, and the hash is then built from whatever
        ' rows were appended before it.
        FolderHash = FolderHash & FilterHash

        ' Values become text through the current culture and bytes through the system default code
        ' page, so equal folders hash equally only under the same settings.
        Dim ComputedHashBytes As Byte() = md5.ComputeHash(Encoding.Default.GetBytes(FolderHash))

        Dim sHash as New StringBuilder

        For i as Integer = 0 To ComputedHashBytes.Length - 1
            sHash.Append(ComputedHashBytes(i).ToString("x2"))
        Next

        Return sHash.ToString()

    End Function

    Public Function IsAdvancedPushEnabled() As Boolean
        Try
            Dim oNewData As Object
            ' A missing value is written as 0 and reported as False. Only a value that converts to
            ' 1 gives True, and any read or conversion error gives False.
            Dim oKey As Object = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\braveBex\Plug2Sync", "AdvancedImmediateMode", Nothing)
            If oKey Is Nothing Then
                ' save new key value
                oNewData = 0
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\braveBex\Plug2Sync", "AdvancedImmediateMode", oNewData)
            Else
               If CInt(oKey) = 1 Then Return True
            End If
        Catch
            Return False
        End Try
        Return False
    End Function


    Public LockedItems As Microsoft.VisualBasic.Collection
    Public SyncInProgres As Boolean

    ''' <summary>
    ''' The registry is read on every call. While the flag is off, nothing is recorded.
    ''' </summary>
    Public Sub AddLockedItem(ByVal EntryID As String) 'make immediate items
        If Not FTOutlookProviderHelper.IsAdvancedPushEnabled Then
            Return
        End If
        Try
            If LockedItems Is Nothing Then
                LockedItems = New Microsoft.VisualBasic.Collection
            End If
            If Not LockedItems.Contains(EntryID) Then
                ' The entry ID is used as the collection key. Collection keys ignore case, so IDs
                ' differing only in case count as one.
                LockedItems.Add(EntryID, EntryID)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when an ID was actually removed. An exception falls through to the
    ''' function's default of False.
    ''' </summary>
    Public Function RemoveLockedItem(ByVal EntryID As String) As Boolean
        Try
            If LockedItems Is Nothing Then
                Return False
            End If
            If LockedItems.Contains(EntryID) Then
                LockedItems.Remove(EntryID)
                Return True
            Else
                Return False
            End If
        Catch
        End Try
    End Function

    Public Sub ClearLockedItems()
        Try
            If Not LockedItems Is Nothing Then
                LockedItems.Clear()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Any failure while reading the store kind yields False.
    ''' </summary>
    Public Function GetIsExchange(ByRef RdoFolderLeft As RDOFolder) As Boolean
        Dim isExchange As Boolean = False
        Try
            If (RdoFolderLeft Is Nothing) Then
                Return False
            End If
            Dim storeKind As TxStoreKind = RdoFolderLeft.Store.StoreKind
            If ((TxStoreKind.skPublicFolders) = storeKind) Then
                isExchange = True
            End If
        Catch e As Exception

        End Try
        Return isExchange
    End Function

    Public Function GetIsExchange(ByRef Store As RDOStore) As Boolean
        Dim isExchange As Boolean = False
        Try
            If (Store Is Nothing) Then
                Return False
            End If
            Dim storeKind As TxStoreKind = Store.StoreKind
            If ((TxStoreKind.skPublicFolders) = storeKind) Then
                isExchange = True
            End If
        Catch e As Exception

        End Try
        Return isExchange
    End Function

End Module
End Namespace
