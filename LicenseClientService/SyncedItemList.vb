''' <summary>
''' Keeps a private list of Item2 objects in step with newer lists, matching items by the id from
''' uv().bzz() and raising callbacks for removals and additions. Synchronize first splits the
''' incoming items into new ones and already-known ones, then marks current items whose id is absent
''' from the incoming list. It removes those, raising ItemRemoved, before adding the new ones,
''' raising ItemAdded. Handler registration uses compare-exchange retry loops on the two delegate
''' fields instead of locks. GetView returns the read-only wrapper built over the internal list in
''' the constructor.
''' </summary>
Friend NotInheritable Class SyncedItemList
    Friend Delegate Sub ItemAddedHandler(ByVal item As Item2)
    Friend Delegate Sub ItemRemovedHandler(ByVal item As Item2)

    Friend Sub New(ByVal logger As TuTLogger.Logger, ByVal items As List(Of Item2))
        Me.m_Logger = logger.CreateSubLogger(StringTable.axx(1223366677), 0)

        Me.m_Items = New List(Of Item2)
        ' Copies the caller's items into a new list, so later changes to the caller's list do not
        ' alter this one.
        Me.m_Items.AddRange(items)
        Me.m_View = New ReadOnlyList(Of Item2)(Me.m_Items)
    End Sub

    ''' <summary>
    ''' Retries whenever another thread replaced m_ItemAdded between the read and the
    ''' CompareExchange. On a clash, current holds the newer delegate and the combine is redone
    ''' against it.
    ''' </summary>
    Friend Sub AddItemAddedHandler(ByVal handler As ItemAddedHandler)
        Dim current As ItemAddedHandler = Me.m_ItemAdded
        Dim previous As ItemAddedHandler
        Do
            previous = current
            Dim combined As ItemAddedHandler = DirectCast([Delegate].Combine(previous, handler), ItemAddedHandler)
            current = Threading.Interlocked.CompareExchange(Of ItemAddedHandler)(Me.m_ItemAdded, combined, previous)
        Loop While current IsNot previous
    End Sub
    ''' <summary>
    ''' Uses the same retry loop with Delegate.Remove. Removing a handler that was never added
    ''' leaves the delegate unchanged, and removing the last one leaves Nothing.
    ''' </summary>
    Friend Sub RemoveItemAddedHandler(ByVal handler As ItemAddedHandler)
        Dim current As ItemAddedHandler = Me.m_ItemAdded
        Dim previous As ItemAddedHandler
        Do
            previous = current
            Dim reduced As ItemAddedHandler = DirectCast([Delegate].Remove(previous, handler), ItemAddedHandler)
            current = Threading.Interlocked.CompareExchange(Of ItemAddedHandler)(Me.m_ItemAdded, reduced, previous)
        Loop While current IsNot previous
    End Sub
    Friend Sub AddItemRemovedHandler(ByVal handler As ItemRemovedHandler)
        Dim current As ItemRemovedHandler = Me.m_ItemRemoved
        Dim previous As ItemRemovedHandler
        Do
            previous = current
            Dim combined As ItemRemovedHandler = DirectCast([Delegate].Combine(previous, handler), ItemRemovedHandler)
            current = Threading.Interlocked.CompareExchange(Of ItemRemovedHandler)(Me.m_ItemRemoved, combined, previous)
        Loop While current IsNot previous
    End Sub
    Friend Sub RemoveItemRemovedHandler(ByVal handler As ItemRemovedHandler)
        Dim current As ItemRemovedHandler = Me.m_ItemRemoved
        Dim previous As ItemRemovedHandler
        Do
            previous = current
            Dim reduced As ItemRemovedHandler = DirectCast([Delegate].Remove(previous, handler), ItemRemovedHandler)
            current = Threading.Interlocked.CompareExchange(Of ItemRemovedHandler)(Me.m_ItemRemoved, reduced, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Returns the first item with that id, or Nothing when there is none.
    ''' </summary>
    Friend Function FindById(ByVal id As Integer) As Item2
        Return Me.m_Items.Find(Function(item) item.uv().bzz() = id)
    End Function
    ''' <summary>
    ''' Returns a new list, possibly empty, of every item whose uv().agp() equals category.
    ''' </summary>
    Friend Function FindAllByCategory(ByVal category As Integer) As List(Of Item2)
        Return Me.m_Items.FindAll(Function(item) item.uv().agp() = category)
    End Function

    ''' <summary>
    ''' Synchronizes the items.
    ''' </summary>
    ''' <param name="items"></param>
    ''' <returns>returns true if there were changes</returns>
    ''' <remarks></remarks>
    Friend Function Synchronize(ByVal items As List(Of Item2)) As Boolean
        Dim newItems As New List(Of Item2)
        Dim sameItems As New List(Of Item2)
        Dim deleteItems As New List(Of Item2)
        ' An incoming item counts as known when any current item has its id. Its contents are not
        ' compared and the current instance stays in the list, so a changed item with a known id
        ' does not count as a change.
        For Each candidate As Item2 In items
            If Me.m_Items.Find(Function(other As Item2) other.uv().bzz() = candidate.uv().bzz()) Is Nothing Then
                newItems.Add(candidate)
            Else
                sameItems.Add(candidate)
            End If
        Next
        ' Example: current ids {1,2,3} and incoming ids {2,4} give new {4}, known {2} and delete
        ' {1,3}, and the list ends as {2,4}.
        For Each inplaceItem As Item2 In Me.m_Items.ToArray()
            ' And evaluates both FindIndex calls without short-circuiting, which gives the same
            ' result as AndAlso here.
            If newItems.FindIndex(Function(other As Item2) other.uv().bzz() = inplaceItem.uv().bzz()) = -1 And _
                    sameItems.FindIndex(Function(other As Item2) other.uv().bzz() = inplaceItem.uv().bzz()) = -1 Then

                deleteItems.Add(inplaceItem)
            End If
        Next
        For Each del As Item2 In deleteItems
            Me.m_Items.Remove(del)
            ' The handler is copied to a local before the Nothing check, so a concurrent removal
            ' cannot clear it between the check and the call.
            Dim removedHandler As ItemRemovedHandler = Me.m_ItemRemoved
            If removedHandler IsNot Nothing Then removedHandler.Invoke(del)
        Next
        ' Additions run after all removals and append at the end. Duplicate new ids in the
        ' incoming list are each added.
        For Each add As Item2 In newItems
            Me.m_Items.Add(add)
            Dim addedHandler As ItemAddedHandler = Me.m_ItemAdded
            If addedHandler IsNot Nothing Then addedHandler.Invoke(add)
        Next
        ' Returns True when anything was removed or added. An incoming list made up only of known
        ' ids, in any order, returns False.
        Return deleteItems.Count > 0 Or newItems.Count > 0
    End Function

    Friend Function GetView() As ReadOnlyList(Of Item2)
        Return Me.m_View
    End Function

    Private m_Items As List(Of Item2)

    ''' <summary>
    ''' This collection is used to provide simple access to the items
    ''' </summary>
    Private m_View As ReadOnlyList(Of Item2)

    Private m_Logger As TuTLogger.Logger

    Private m_ItemAdded As ItemAddedHandler
    Private m_ItemRemoved As ItemRemovedHandler

End Class
