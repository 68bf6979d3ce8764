' Stores one object ID for each pair of link key and item name, held in a single StringCollection.
' The pair is joined with a pipe to form the collection key. Lookup, existence check and addition
' all build the same composite key, so both parts must match exactly as they were added.
Imports ZalvaRen.Cimera.Common

Public Class SavedLinkedItems

    Private mzSavedItemList As New StringCollection
    '---------------------------------------------------------------------------------
    Public Function GetLinkedItem(ByVal rstrValidLinkKey As String, _
                                  ByVal rstrItemName As String) As String

        ' Because the pipe is also the separator, link key "a|b" with name "c" and link key "a"
        ' with name "b|c" both produce "a|b|c" and share one entry.
        Return mzSavedItemList.Item(rstrValidLinkKey & "|" & rstrItemName)

    End Function
    '---------------------------------------------------------------------------------
    Public Function Exists(ByVal rstrValidLinkKey As String, _
                           ByVal rstrItemName As String) As Boolean

        Return mzSavedItemList.Exists(rstrValidLinkKey & "|" & rstrItemName)

    End Function
    '---------------------------------------------------------------------------------
    Public Sub AddLinkedItem(ByVal rstrValidLinkKey As String, _
                             ByVal rstrItemName As String, _
                             ByVal rstrCIObjID As String)

        mzSavedItemList.Add(rstrCIObjID, rstrValidLinkKey & "|" & rstrItemName)

    End Sub
    '---------------------------------------------------------------------------------
End Class
