' Small working replacement for the mail server's synchronisation map, which is not available
' here: server item ids mapped to local file names, one plain file per folder.
Imports System.IO

Namespace CylaTia.Administration.Migration

    Public Class SynchronisationMapper
        Private ReadOnly Items As New Dictionary(Of String, String)

        Public bHasChanges As Boolean

        Private Shared Function GetMapFile(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String) As String
            Return Path.Combine(GetMailConfigDirectory("Synchronisation"), $"{Mailbox}@{Postoffice}.{Folder}.txt")
        End Function

        Public Sub LoadItems(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String)
            Dim MapFile As String = GetMapFile(Postoffice, Mailbox, Folder)
            If Not File.Exists(MapFile) Then Return
            For Each Line As String In File.ReadAllLines(MapFile)
                Dim Fields As String() = Line.Split(vbTab(0))
                If Fields.Length = 2 Then Items(Fields(0)) = Fields(1)
            Next
        End Sub

        Public Sub SaveItems(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String)
            File.WriteAllLines(GetMapFile(Postoffice, Mailbox, Folder), Items.Select(Function(Entry) Entry.Key & vbTab & Entry.Value))
            bHasChanges = False
        End Sub

        Public Sub AddItem(ByVal ItemId As String, ByVal FileName As String)
            Items(ItemId) = FileName
            bHasChanges = True
        End Sub

        Public Function ClientItemExists(ByVal ItemId As String) As Boolean
            Return Items.ContainsKey(ItemId)
        End Function
    End Class

End Namespace
