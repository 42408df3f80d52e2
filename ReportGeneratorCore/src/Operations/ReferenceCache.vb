Imports Solvetix.Core.Mapping

Namespace Operations

    Friend Module ReferenceCache

        ''' <summary>
        ''' Makes every cached object reload its lists of objType, so a newly inserted object shows
        ''' up in the lists of its parent.
        ''' </summary>
        Friend Sub FlushLists(ByVal objType As System.Type)
            SyncLock IdentityMap.GlobalMap.Items.SyncRoot
                For Each entry As MapEntry In IdentityMap.GlobalMap.Items
                    If TypeOf entry.EntryObject Is Solvetix.Core.PersistentObjectBase Then CType(entry.EntryObject, Solvetix.Core.PersistentObjectBase).FlushRefCache(objType)
                Next
            End SyncLock
        End Sub

    End Module

End Namespace
