' Keeps one WMI instrumentation object (WmiT) for each stored item of type CommT. It publishes the
' object when the store adds such an item and revokes it when the item is removed or the store is
' reset. Items of the types returned by WmiT.GetAssociatedTypes get no object of their own. Adding
' or changing one of them walks up the store's parent chain to the nearest ancestor that has an
' object, and calls Changed on that ancestor. All access to the map happens under Lock.
Imports System.Management.Instrumentation
Imports CoveUtil.OmniStore

Public Class CommInstances(Of CommT As IStorable, WmiT As {New, Info.CommInfo})

    Private WithEvents Store As Store

    Private Instances As New Dictionary(Of IStorable, WmiT)
    Private Lock As New Object

    Private AssociatedTypes() As Type

    Public Sub New(TheStore As Store)
        Store = TheStore
        ' A throwaway WmiT is built because GetAssociatedTypes is an instance method. The CommInfo
        ' base returns an empty array, and then only CommT items are tracked.
        AssociatedTypes = New WmiT().GetAssociatedTypes
    End Sub

    Private Sub Store_ItemAddedWeak(ByVal sender As Object, ByVal e As Store.ItemAddedWeakEventArgs) Handles Store.ItemAddedWeak
        ' An item that is not a CommT matters only if it matches an associated type. Otherwise
        ' Found stays False and the handler exits without doing anything.
        If Not GetType(CommT).IsAssignableFrom(e.StoredType) Then
            Dim Found As Boolean
            For Each AssociatedType As Type In AssociatedTypes
                If AssociatedType.IsAssignableFrom(e.StoredType) Then
                    Found = True
                    Exit For
                End If
            Next
            If Found Then
                Dim Item As IStorable = e.Item
                Dim Instance As WmiT = Nothing
                SyncLock Lock
                    Using Store.UsingLockContext
                        ' The item is checked under the store's lock context, so an item that has
                        ' already left the store notifies no one.
                        If Not Store.IsInStore(Item) Then Exit Sub
                        ' The walk starts at the parent, so the item itself is never looked up.
                        ' For example, with a file in a folder on a tracked disk, the folder
                        ' misses, the disk hits, and the loop stops. If no ancestor is tracked,
                        ' GetParent returns Nothing and Instance stays Nothing.
                        Do
                            Item = Store.GetParent(Item)
                            If Item IsNot Nothing Then
                                Instances.TryGetValue(Item, Instance)
                            End If
                        Loop Until Item Is Nothing OrElse Instance IsNot Nothing
                        If Instance IsNot Nothing Then
                            Instance.Changed()
                        End If
                    End Using
                End SyncLock
            End If
            Exit Sub
        End If

        ' A CommT item gets a new WmiT wired to the item and the store. Dictionary.Add throws if
        ' the item is already a key.
        SyncLock Lock
            Dim Instance As WmiT = New WmiT
            Instance.CommItem = e.Item
            Instance.Store = Store
            Instances.Add(e.Item, Instance) 'Should not fail, add before publish
            InstrumentationManager.Publish(Instance)
        End SyncLock
    End Sub

    Private Sub Store_ItemChangedWeak(ByVal sender As Object, ByVal e As Store.ItemChangedWeakEventArgs) Handles Store.ItemChangedWeak
        If Not GetType(CommT).IsAssignableFrom(e.StoredType) Then
            Dim Found As Boolean
            For Each AssociatedType As Type In AssociatedTypes
                If AssociatedType.IsAssignableFrom(e.StoredType) Then
                    Found = True
                    Exit For
                End If
            Next
            If Found Then

                Dim Item As IStorable = e.NewItem
                Dim Instance As WmiT = Nothing
                SyncLock Lock
                    Using Store.UsingLockContext
                        If Not Store.IsInStore(Item) Then Exit Sub
                        Do
                            Item = Store.GetParent(Item)
                            If Item IsNot Nothing Then
                                Instances.TryGetValue(Item, Instance)
                            End If
                        Loop Until Item Is Nothing OrElse Instance IsNot Nothing
                        If Instance IsNot Nothing Then
                            Instance.Changed()
                        End If
                    End Using
                End SyncLock
            End If
            Exit Sub
        End If

        SyncLock Lock
            Dim Instance As WmiT = Nothing
            ' A changed CommT item that has no object is ignored.
            If Instances.TryGetValue(e.NewItem, Instance) Then
                Instance.Changed()
            End If
        End SyncLock
    End Sub

    Private Sub Store_ItemRemovedWeak(ByVal sender As Object, ByVal e As Store.ItemRemovedWeakEventArgs) Handles Store.ItemRemovedWeak
        ' Removing an associated-type item does not notify its ancestor.
        If Not GetType(CommT).IsAssignableFrom(e.StoredType) Then Exit Sub
        SyncLock Lock
            Dim Instance As WmiT = Nothing
            If Instances.TryGetValue(e.Item, Instance) Then
                InstrumentationManager.Revoke(Instance)
                Instances.Remove(e.Item)
            End If
        End SyncLock
    End Sub

    Private Sub Store_StoreResetWeak(ByVal sender As Object, ByVal e As Store.StoreResetWeakEventArgs) Handles Store.StoreResetWeak
        SyncLock Lock
            ' Every object gets a final Changed before it is revoked. The map is then cleared, so
            ' events for earlier items find nothing until those items are added again.
            For Each Instance In Instances
                Instance.Value.Changed()
                InstrumentationManager.Revoke(Instance.Value)
            Next
            Instances.Clear()
        End SyncLock
    End Sub

End Class
