' Copies one mailbox's remote data into local mail storage: IMAP mail through a native library
' call, and CardDAV contacts or CalDAV calendar entries fetched with the DAV client and written as
' one file per item. Both DAV imports follow the same path. They parse the server address,
' discover the collection and fetch every item with its content. Each item not yet recorded in a
' SynchronisationMapper is then written into a folder under GetMailRoot for the postoffice and
' mailbox. When Flags is non-zero the mapper is loaded before the loop and saved afterwards if it
' changed, so a later run with Flags set skips items recorded earlier. Progress and errors go to
' the optional TextWriter, and the DAV imports report failure through their Boolean result instead
' of by throwing.
Imports System.Runtime.InteropServices
Imports System.IO
Imports PriraTo.DAVLIB
Imports CylaTia.Administration
Imports CylaTia.Administration.Migration

Public Class MailboxFolderMigration
    ''' <summary>
    ''' The wrapper below passes the buffer's capacity in FailureMessageBufferSize and, after the
    ''' call, reads that same variable as the length of the failure text held in the buffer.
    ''' </summary>
    Private Declare Function MigrateIMAPMailboxWithStatus Lib "MEAIAU.dll" Alias "MigrateIMAPMailboxWithStatus" (ByVal szHost As String, ByVal dwPort As Integer, ByVal Mailbox As String, ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal dwUseSSL As Integer, ByVal FailureMessage As String, ByRef FailureMessageBufferSize As Integer, ByVal Flags As Integer) As Integer

    ''' <summary>
    ''' Returns True when the native call leaves no failure text and otherwise throws an Exception
    ''' carrying that text, so callers see failure only as an exception.
    ''' </summary>
    Public Shared Function ImportIMAPMailbox(ByVal szHost As String, ByVal dwPort As Integer, ByVal sMailbox As String, ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal dwUseSSL As Integer, Optional ByVal Flags As Integer = 0) As Boolean
        Dim sMessage As String
        Dim nMessageSize As ULong = 1024
        Dim bResult As Boolean

        ' A buffer of 1024 spaces, matching the starting value of nMessageSize, gives the native
        ' call room for a failure message.
        sMessage = New String(" ", nMessageSize)
        bResult = True

        ' The call's own return value is not read; the outcome is judged only from nMessageSize
        ' afterwards.
        MigrateIMAPMailboxWithStatus(szHost, dwPort, sMailbox, Postoffice, UserName, Password, dwUseSSL, sMessage, nMessageSize, Flags)

        ' A non-zero size means failure text came back; for example a size of 25 makes the
        ' exception message the first 25 characters of the buffer, dropping the trailing padding
        ' spaces.
        If nMessageSize > 0 Then
            Throw New Exception(sMessage.Substring(0, nMessageSize))
        End If

        Return bResult
    End Function

#Region " Contacts "
    ''' <summary>
    ''' Returns True on success, and a missing or empty collection also counts as success, while a
    ''' failed discovery, a failed file write or any exception gives False.
    ''' </summary>
    Public Shared Function ImportCardDAVCollection(ByVal sServerAddress As String, ByVal sUserName As String, ByVal sPassword As String, ByVal sMailbox As String, ByVal sPostoffice As String, Optional ByVal sFolderName As String = "Contacts", Optional ByVal w As TextWriter = Nothing, Optional ByVal Flags As Integer = 0) As Boolean

        Dim bStatus As Boolean = True
        Dim oDavClient As DAVClient
        Dim uri As DAVURI
        Dim result As DAVResult
        Dim babContainer As DAVContainer
        Dim oSynchronisation As SynchronisationMapper
        Dim sInfoPath As String

        Try
            oDavClient = Nothing

            If oDavClient Is Nothing Then
                uri = New DAVURI(sServerAddress)

                ' Only the URI's scheme selects TLS: "https", compared in lower case, turns it on,
                ' and host and port come from the same parsed address.
                oDavClient = New DAVClient(uri.Host, uri.Port, (uri.Protocol.ToLower = "https"), sUserName, sPassword, "")
                ' Client logging is switched on only when there is a writer to receive it.
                oDavClient.bLog = Not w Is Nothing

                babContainer = New DAVContainer
                ' Discover an existing address book collection.(DiscoverResource)
                result = DAVResult.OK
                result = oDavClient.discoverResource(babContainer, DAVContainerType.Collection, uri.Path)

                ' The client's accumulated log is copied to the writer with a timestamp and then
                ' cleared, so later writes start with fresh entries.
                If oDavClient.LogString.Length > 0 Then
                    If Not w Is Nothing Then
                        w.WriteLine($"{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}{vbTab}{oDavClient.LogString}")
                    End If
                    oDavClient.LogString = ""
                End If

                If result = DAVResult.OK Then
                    ' Retrieve a list of all items and additionally the contents (VCF) of these contacts from the collection. (GetContactItems)
                    result = oDavClient.getContactItems(babContainer, Nothing, True, 50)

                    If result = DAVResult.OK Then
                        If Not w Is Nothing Then
                            w.WriteLine($"{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}{vbTab}Migrating {babContainer.Items.Count} contact items from {sServerAddress}")
                        End If

                        ' For example mailbox "sales" in postoffice "main" with the default folder
                        ' gives GetMailRoot() followed by \main\MAILROOT\sales\Contacts.
                        sInfoPath = $"{GetMailRoot()}\{sPostoffice}\MAILROOT\{sMailbox}\{sFolderName}"

                        Try
                            ' MkDir fails when the folder exists; every error is swallowed here,
                            ' so a folder that cannot be made only shows up later as a failed
                            ' write.
                            MkDir(sInfoPath)
                        Catch ex As Exception
                            'Ignore - folder may already exist.
                        End Try

                        oSynchronisation = New SynchronisationMapper

                        If Flags <> 0 Then
                            ' Earlier mappings are loaded only with Flags set, so only then are
                            ' items imported by a previous run skipped instead of written again.
                            oSynchronisation.LoadItems(sPostoffice, sMailbox, sFolderName)
                        End If

                        For Each oItem As DAVItem In babContainer.Items

                            If Not oSynchronisation.ClientItemExists(oItem.ItemId) Then

                                Dim sFilePath As String
                                Dim sFileName As String

                                ' File name derivation: for example ItemId "ab:12.eml" loses
                                ' ".eml", gains ".VCF" and has ":" replaced, giving "ab-12.VCF"; a
                                ' name already ending in ".vcf" in any letter case keeps its own
                                ' extension.
                                sFileName = oItem.ItemId

                                If sFileName.ToLower.EndsWith(".eml") Or sFileName.ToLower.EndsWith(".mai") Then
                                    sFileName = sFileName.Remove(sFileName.Length - 4)
                                End If

                                If Not sFileName.ToLower.EndsWith(".vcf") Then
                                    sFileName += ".VCF"
                                End If

                                sFileName = sFileName.Replace(":", "-")

                                ' Names of 64 or more characters, or still holding a character not
                                ' allowed in file names, are replaced by a fresh 32-digit
                                ' upper-case GUID plus ".VCF".
                                If sFileName.Length >= 64 OrElse sFileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                                    sFileName = $"{Guid.NewGuid().ToString("N").ToUpper}.VCF"
                                End If

                                sFilePath = sInfoPath & "\" & sFileName

                                Try
                                    ' Line endings are made uniform CRLF, and the order matters:
                                    ' turning LF into CRLF first would make existing CRLF pairs
                                    ' into CR CR LF; for example "a CRLF b CR c LF" ends as "a
                                    ' CRLF b CRLF c CRLF".
                                    oItem.Data = Replace(oItem.Data, vbCrLf, vbLf)
                                    oItem.Data = Replace(oItem.Data, vbCr, vbLf)
                                    oItem.Data = Replace(oItem.Data, vbLf, vbCrLf)

                                    ' WriteAllText overwrites any file of the same name and, with
                                    ' no encoding given, writes UTF-8 without a byte order mark.
                                    System.IO.File.WriteAllText(sFilePath, oItem.Data)
                                Catch ex As Exception
                                    ' The first failed write stops the loop; files written before
                                    ' it stay on disk and their mappings are still saved below.
                                    result = DAVResult.Failed
                                    If Not w Is Nothing Then
                                        w.WriteLine($"{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}{vbTab}ImportCardDAVCollection::Failed to save: {sFilePath}")
                                    End If
                                    Exit For
                                End Try

                                Try
                                    ' The mapping links the server ItemId to the local file name.
                                    ' Only a saved item is added, and exceptions from AddItem are
                                    ' ignored.
                                    Call oSynchronisation.AddItem(oItem.ItemId, sFileName)
                                Catch ex As Exception
                                End Try

                            End If

                        Next


                        ' This runs even after a failed write, so items already stored are
                        ' recorded, but only when Flags is set and the mapper reports changes.
                        If (Flags <> 0) AndAlso oSynchronisation.bHasChanges Then
                            oSynchronisation.SaveItems(sPostoffice, sMailbox, sFolderName)
                        End If

                        ' _index.xml in the folder is removed only when every item was written,
                        ' and an error while deleting it is ignored.
                        If result = DAVResult.OK Then
                            'This is important - if it fails - then it will cause the complete failure of everything
                            Try
                                File.Delete(sInfoPath & "\_index.xml")
                            Catch ex As Exception

                            End Try

                        End If
                    Else
                        ' A failed item fetch is logged but treated as success, so the function
                        ' returns True with nothing imported.
                        result = DAVResult.OK
                        If Not w Is Nothing Then
                            w.WriteLine($"{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}{vbTab}ImportCardDAVCollection::davClient.getContactItems failed. Collection does not exist or is empty.")
                        End If
                    End If

                    bStatus = (result = DAVResult.OK)

                Else
                    If Not w Is Nothing Then
                        w.WriteLine($"{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}{vbTab}{"ImportCardDAVCollection::davClient.discoverResource failed"}{IIf(Not String.IsNullOrEmpty(oDavClient.LogString), $". Result={oDavClient.LogString}", "")}")
                    End If
                    ' A failed discovery returns False; whatever the client had logged was already
                    ' written and cleared above.
                    bStatus = False
                End If
            End If

        Catch ex As Exception
            ' Any exception, including one from parsing the address or creating the client, ends
            ' the import with False and writes nothing to the log.
            bStatus = False
        End Try

        Return (bStatus)

    End Function

#End Region

    ''' <summary>
    ''' Same flow as ImportCardDAVCollection for calendar items, with these differences: discovery
    ''' asks for the consolidated container type, ".ics" is also stripped and ".CAL" appended, and
    ''' write-failure lines carry the exception text but no timestamp. Also, _index.xml is removed
    ''' whenever at least one item was written, even if a later write failed.
    ''' </summary>
    Public Shared Function ImportCalDAVCollection(ByVal sServerAddress As String, ByVal sUserName As String, ByVal sPassword As String, ByVal sMailbox As String, ByVal sPostoffice As String, Optional ByVal sFolderName As String = "Calendar", Optional ByVal w As TextWriter = Nothing, Optional ByVal Flags As Integer = 0) As Boolean

        Dim bStatus As Boolean = True
        ' Set by the first successful write, and it alone decides whether _index.xml is deleted at
        ' the end.
        Dim bHasItem As Boolean = False
        Dim oDavClient As DAVClient
        Dim uri As DAVURI
        Dim result As DAVResult
        Dim calContainer As DAVContainer
        Dim oSynchronisation As SynchronisationMapper
        Dim sInfoPath As String

        Try
            oDavClient = Nothing

            If oDavClient Is Nothing Then
                uri = New DAVURI(sServerAddress)

                oDavClient = New DAVClient(uri.Host, uri.Port, (uri.Protocol.ToLower = "https"), sUserName, sPassword, "")

                oDavClient.bLog = Not w Is Nothing

                calContainer = New DAVContainer
                result = DAVResult.OK
                result = oDavClient.discoverResource(calContainer, DAVContainerType.consolidated, uri.Path)

                If oDavClient.LogString.Length > 0 Then
                    If Not w Is Nothing Then
                        w.WriteLine($"{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}{vbTab}{oDavClient.LogString}")
                    End If
                    oDavClient.LogString = ""
                End If

                If result = DAVResult.OK Then
                    result = oDavClient.getCalendarItems(calContainer, Nothing, True)

                    If result = DAVResult.OK Then
                        If Not w Is Nothing Then
                            w.WriteLine($"{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}{vbTab}Migrating {calContainer.Items.Count} calendar items from {sServerAddress}")
                        End If

                        sInfoPath = $"{GetMailRoot()}\{sPostoffice}\MAILROOT\{sMailbox}\{sFolderName}"

                        Try
                            MkDir(sInfoPath)
                        Catch ex As Exception
                            'Ignore - folder may already exist.
                        End Try

                        oSynchronisation = New SynchronisationMapper

                        If Flags <> 0 Then
                            oSynchronisation.LoadItems(sPostoffice, sMailbox, sFolderName)
                        End If

                        For Each oItem As DAVItem In calContainer.Items
                            If Not oSynchronisation.ClientItemExists(oItem.ItemId) Then

                                Dim filePath As String
                                Dim itemFileName As String = oItem.ItemId

                                ' For example ItemId "meeting:7.ics" becomes "meeting:7", then
                                ' "meeting:7.CAL", then "meeting-7.CAL".
                                If itemFileName.ToLower.EndsWith(".eml") Or itemFileName.ToLower.EndsWith(".mai") Or itemFileName.ToLower.EndsWith(".ics") Then
                                    itemFileName = itemFileName.Remove(itemFileName.Length - 4)
                                End If

                                If Not itemFileName.ToLower.EndsWith(".cal") Then
                                    itemFileName = (itemFileName + ".CAL")
                                End If

                                'Replace the invalid filename char ':'
                                itemFileName = itemFileName.Replace(":", "-")

                                If itemFileName.Length >= 64 OrElse itemFileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                                    itemFileName = $"{Guid.NewGuid().ToString("N").ToUpper}.CAL"
                                End If

                                ' Same CRLF normalisation as for contacts, done here before the
                                ' write's try block.
                                oItem.Data = Replace(oItem.Data, vbCrLf, vbLf)
                                oItem.Data = Replace(oItem.Data, vbCr, vbLf)
                                oItem.Data = Replace(oItem.Data, vbLf, vbCrLf)

                                filePath = (sInfoPath & ("\" & itemFileName))

                                Try
                                    System.IO.File.WriteAllText(filePath, oItem.Data)
                                    bHasItem = True
                                Catch pex As PathTooLongException
                                    result = DAVResult.Failed
                                    If Not w Is Nothing Then
                                        w.WriteLine($"ImportCalDAVCollection::Failed to save: {filePath}|{pex.Message}")
                                    End If
                                    Exit For
                                Catch ex As Exception
                                    result = DAVResult.Failed
                                    If Not w Is Nothing Then
                                        w.WriteLine($"ImportCalDAVCollection::Failed to save: {filePath}|{ex.Message}")
                                    End If
                                    Exit For
                                End Try

                                ' Only a saved item is added to the mapping.
                                Try
                                    Call oSynchronisation.AddItem(oItem.ItemId, itemFileName)
                                Catch ex As Exception

                                End Try
                            End If
                        Next

                        ' As with contacts, the mapping is saved even after a failed write, so
                        ' items written before it are recorded.
                        If (Flags <> 0) AndAlso oSynchronisation.bHasChanges Then
                            oSynchronisation.SaveItems(sPostoffice, sMailbox, sFolderName)
                        End If

                        If bHasItem Then
                            Try
                                IO.File.Delete(sInfoPath + "\_index.xml")
                            Catch ex As Exception

                            End Try
                        End If

                    Else
                        ' A failed item fetch is logged and treated as success.
                        result = DAVResult.OK
                        If Not w Is Nothing Then
                            w.WriteLine($"{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}{vbTab}ImportCalDAVCollection::davClient.getCalendarItems failed. Collection inaccessible or does not exist")
                        End If
                    End If

                    bStatus = (result = DAVResult.OK)

                Else

                    If Not w Is Nothing Then
                        w.WriteLine($"{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}{vbTab}{"ImportCalDAVCollection::davClient.discoverResource failed"}{IIf(Not String.IsNullOrEmpty(oDavClient.LogString), $". Result={oDavClient.LogString}", "")}")
                    End If

                    bStatus = False
                End If

            End If
        Catch ex As Exception
            bStatus = False
        End Try

        Return (bStatus)

    End Function

End Class
