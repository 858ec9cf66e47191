' Keeps a named set of CacheItem records in a SortedList keyed case-insensitively, and offers a
' lazily built ArrayList view of the same items that can be sorted by one column in either
' direction. Add and Remove go straight to the SortedList and never touch the view, so callers
' call Refresh (or Clear, which drops the view) before reading View after changes. A private
' comparer holds the sort column and direction and is shared by View sorting, Clone and the prefix
' search in Partial. One lock object guards view building and Partial, and Option Compare Text
' makes the plain string operators in Partial ignore case.
Option Compare Text

Imports System.Globalization
Imports System.Collections
Imports System.Threading

Namespace Caching

    <Serializable()> _
    Public Class Cache

#Region " Implement enumerable to loop over cache "

        ' Loop over cache using For Each ... Next
        Public Function GetEnumerator() As System.Collections.IEnumerator
            ' Wraps the SortedList enumerator so For Each yields CacheItem values in key order
            ' instead of DictionaryEntry pairs.
            Return New CacheEnumerator(_cache.GetEnumerator)
        End Function

        <Serializable()> _
        Private Class CacheEnumerator : Implements System.Collections.IEnumerator

            Private ReadOnly _Enumerator As System.Collections.IEnumerator

            Public Sub New(ByVal enumerator As System.Collections.IEnumerator)
                _Enumerator = enumerator
            End Sub

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _Enumerator.Reset()
            End Sub

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    ' Each element of the SortedList enumerator is a DictionaryEntry; only its
                    ' Value is handed out, so the key string is not exposed.
                    Dim dictionary As System.Collections.DictionaryEntry = DirectCast(_Enumerator.Current, System.Collections.DictionaryEntry)
                    Return DirectCast(dictionary.Value, CacheItem)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                Return _Enumerator.MoveNext
            End Function
        End Class

#End Region

        Public Sub New(ByVal name As String)
            _Name = name
            ' Keys are matched ignoring case under the invariant culture, so "Abc" and "ABC" are
            ' one entry, and the list is kept ordered by that same comparison.
            _cache = New SortedList(New CaseInsensitiveComparer(CultureInfo.InvariantCulture))
        End Sub

        <Serializable()> _
        Private Class CompareColumnValue : Implements IComparer

            Public Sub New(ByVal sortingColumn As CacheColumn)
                _SortingColumn = sortingColumn
            End Sub

            Private _SortDescending As Boolean

            Public Property SortDescending() As Boolean
                Get
                    Return _SortDescending
                End Get
                Set(ByVal value As Boolean)
                    _SortDescending = value
                End Set
            End Property

            Private _SortingColumn As CacheColumn

            Public Property SortingColumn() As CacheColumn
                Get
                    Return _SortingColumn
                End Get
                Set(ByVal value As CacheColumn)
                    _SortingColumn = value
                End Set
            End Property

            ''' <summary>
            ''' Orders two items by the string in the chosen column using String.Compare; descending
            ''' just negates the result, so "apple" before "banana" ascending becomes "banana"
            ''' first. If either argument is Nothing the result is fixed at 1 when descending or -1
            ''' when ascending, whichever one is missing.
            ''' </summary>
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
                If _SortDescending Then
                    If x Is Nothing OrElse y Is Nothing _
                    Then Return 1 Else Return -String.Compare(DirectCast(x, CacheItem)(_SortingColumn), DirectCast(y, CacheItem)(_SortingColumn))
                Else
                    If x Is Nothing OrElse y Is Nothing _
                    Then Return -1 Else Return String.Compare(DirectCast(x, CacheItem)(_SortingColumn), DirectCast(y, CacheItem)(_SortingColumn))
                End If
            End Function
        End Class

        Private ReadOnly _cache As SortedList
        Private _view As ArrayList
        Private _compareColumnValue As CompareColumnValue

        ' We need to sync when doing operations on multiple elements over several levels
        ' Synchronizing different objects may cause deadlocks, so we need an additional lock.
        ' The exception is retreiving the ArrayList and then use it outside Cache;
        ' If the view object is null it needs to be expanded to its ArrayList. I tried a structure
        ' where other objects could read the old view while it was updated but that meant
        ' too complex code in the implementations using it. It also does not work with an object monitor
        ' only, although that was the reason to why I wanted a single view monitor object here...
        ' Since this object uses a Monitors based implementation if the implementation does not 
        ' provide against multiple writing to the View object they should provide a critical section
        ' per Cache object themselves.
        Private ReadOnly _semaphore As New Object

        Private _Name As String

        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        ''' <summary>
        ''' Counter that other code can compare to notice changes; within this class only Clear
        ''' advances it.
        ''' </summary>
        Private _LastUpdated As Long

        Public Property LastUpdated() As Long
            Get
                Return _LastUpdated
            End Get
            Set(value As Long)
                _LastUpdated = value
            End Set
        End Property

        ''' <summary>
        ''' Only valid after a sorting column has been set, since this reads the comparer directly.
        ''' The overload below falls back to Key instead. Setting it keeps the current direction.
        ''' </summary>
        Public Property SortingColumn() As CacheColumn
            Get
                Return _compareColumnValue.SortingColumn
            End Get
            Set(ByVal value As CacheColumn)
                ' Delegates to the indexed setter with the current direction, which is False when
                ' no comparer exists yet.
                SortingColumn(SortDescending) = value
            End Set
        End Property

        Public Property SortingColumn(ByVal descending As Boolean) As CacheColumn
            Get
                Return If(_compareColumnValue Is Nothing, CacheColumn.Key, _compareColumnValue.SortingColumn)
            End Get
            Set(ByVal value As CacheColumn)
                ' The first column assignment creates the comparer; later ones reuse it, and the
                ' direction is then overwritten on the next line.
                If _compareColumnValue Is Nothing Then
                    _compareColumnValue = New CompareColumnValue(value)
                Else
                    _compareColumnValue.SortingColumn = value
                End If
                _compareColumnValue.SortDescending = descending
                ' Reading View builds it first if needed, then sorts it in place; the SortedList
                ' itself stays ordered by key.
                View.Sort(_compareColumnValue)
            End Set
        End Property

        Public Property SortDescending() As Boolean
            Get
                Return If(_compareColumnValue Is Nothing, False, _compareColumnValue.SortDescending)
            End Get
            Set(ByVal value As Boolean)
                ' Without a comparer the direction is dropped. With one, the view is not resorted
                ' here; the new direction takes effect on the next column set or Refresh.
                If Not _compareColumnValue Is Nothing Then
                    _compareColumnValue.SortDescending = value
                End If
            End Set
        End Property

        Public ReadOnly Property View() As ArrayList
            Get
                ' Monitor locks are re-entrant, so RefreshView taking the same lock from inside
                ' this block does not block.
                SyncLock _semaphore
                    ' Built lazily on first read; after that the same list is returned until
                    ' Refresh or Clear, even if items were added or removed since.
                    If _view Is Nothing Then RefreshView()
                    Return _view
                End SyncLock
            End Get
        End Property

        Public Sub Clear()
            _cache.Clear()
            ' The view is emptied as well as dropped, so a caller still holding the old ArrayList
            ' sees it empty rather than stale.
            If _view IsNot Nothing Then
                _view.Clear()
                _view = Nothing
            End If
            ' Make sure combo boxes etc are kept in sync.
            _LastUpdated += 1
        End Sub

#Region " Duplicate detection "

        Private _Duplicate As Boolean

        Public ReadOnly Property Duplicate() As Boolean
            Get
                Return _Duplicate
            End Get
        End Property

        ''' <summary>
        ''' The item is stored under the given key, which is not checked against value.Key.
        ''' </summary>
        Public Sub Add(ByVal key As String, ByVal value As CacheItem)
            If String.IsNullOrEmpty(key) _
            OrElse value Is Nothing _
            OrElse String.IsNullOrEmpty(value.Key) Then Return

            ' Duplicate reports only the most recent Add that got past its argument checks; an Add
            ' that returns early leaves the previous value. Because keys ignore case, adding "A"
            ' then "a" sets it True and keeps the first item.
            _Duplicate = _cache.ContainsKey(key)
            ' An existing entry is never replaced by Add; the indexer setter is the way to
            ' overwrite.
            If Not _Duplicate Then _cache.Add(key, value)
        End Sub

        Public Sub Add(ByVal key As String, ByVal description As String)
            If String.IsNullOrEmpty(key) Then Return
            _Duplicate = _cache.ContainsKey(key)
            If Not _Duplicate Then _cache.Add(key, New CacheItem(key, description))
        End Sub

        Public Sub Add(ByVal key As String, ByVal description As Integer)
            If String.IsNullOrEmpty(key) Then Return
            _Duplicate = _cache.ContainsKey(key)
            If Not _Duplicate Then _cache.Add(key, New CacheItem(key, description.ToString(CultureInfo.InvariantCulture)))
        End Sub

        Public Sub Add(ByVal key As String, ByVal description As String, ByVal extra As String)
            If String.IsNullOrEmpty(key) Then Return
            _Duplicate = _cache.ContainsKey(key)
            If Not _Duplicate Then _cache.Add(key, New CacheItem(key, description, extra))
        End Sub

        ''' <summary>
        ''' With an Object third argument the value goes to the item's Obj, not Extra; a String
        ''' argument binds to the overload above instead.
        ''' </summary>
        Public Sub Add(ByVal key As String, ByVal description As String, ByVal extra As Object)
            If String.IsNullOrEmpty(key) Then Return
            _Duplicate = _cache.ContainsKey(key)
            If Not _Duplicate Then _cache.Add(key, New CacheItem(key, description, extra))
        End Sub

        Public Sub Add(ByVal key As String, ByVal description As String, ByVal extra As String, ByVal payload As Object)
            If String.IsNullOrEmpty(key) Then Return
            _Duplicate = _cache.ContainsKey(key)
            If Not _Duplicate Then _cache.Add(key, New CacheItem(key, description, extra, payload))
        End Sub

        Public Sub Add(ByVal item As CacheItem)
            If item Is Nothing _
            OrElse String.IsNullOrEmpty(item.Key) Then Return

            _Duplicate = _cache.ContainsKey(item.Key)
            ' A new item is stored carrying Key, Description and Extra only; the source's Obj is
            ' not carried over and the passed instance itself is not kept.
            If Not _Duplicate Then _cache.Add(item.Key, New CacheItem(item.Key, item.Description, item.Extra))
        End Sub

#End Region

        Public Function Contains(ByVal key As String) As Boolean
            If key Is Nothing Then Return False
            SyncLock _semaphore
                Return _cache.Contains(key)
            End SyncLock
        End Function

        Default Public Property Item(ByVal key As String) As CacheItem
            Get
                If String.IsNullOrEmpty(key) Then Return Nothing
                ' A missing key yields Nothing from the SortedList rather than an exception.
                Return DirectCast(_cache(key), CacheItem)
            End Get
            Set(ByVal value As CacheItem)
                If String.IsNullOrEmpty(key) _
                OrElse value Is Nothing _
                OrElse String.IsNullOrEmpty(value.Key) Then Return
                ' Unlike Add, this replaces an existing entry or inserts a new one, and leaves
                ' Duplicate unchanged.
                _cache(key) = value
            End Set
        End Property

        Default Public ReadOnly Property Item(ByVal key As Object) As CacheItem
            Get
                ' Lets database field values be used directly as keys: DBNull gives Nothing, and
                ' other values are turned into invariant-culture text, so the integer 42 looks up
                ' the key "42".
                If key Is Nothing OrElse key Is Convert.DBNull Then Return Nothing
                Return DirectCast(_cache(Convert.ToString(key, CultureInfo.InvariantCulture)), CacheItem)
            End Get
        End Property

        Public ReadOnly Property Obj(ByVal key As String) As Object
            Get
                Dim item As CacheItem
                If String.IsNullOrEmpty(key) Then Return Nothing
                item = DirectCast(_cache(key), CacheItem)
                ' Nothing comes back both when the key is absent and when the item has no Obj.
                Return If(item Is Nothing, Nothing, item.Obj)
            End Get
        End Property

        Public Sub TrimToSize()
            _cache.TrimToSize()
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _cache.Count
            End Get
        End Property

        Public Function IndexOfKey(ByVal key As String) As Integer
            If String.IsNullOrEmpty(key) Then Return -1
            ' The index is the position in key order, or -1 when the key is absent; it matches
            ' GetByIndex but not positions in a sorted View.
            Return _cache.IndexOfKey(key)
        End Function

        Public Function GetByIndex(ByVal index As Integer) As CacheItem
            ' Out-of-range indexes give Nothing instead of the SortedList's exception, so
            ' FirstItem on an empty cache returns Nothing.
            If index < 0 OrElse index >= _cache.Count _
            Then Return Nothing Else Return DirectCast(_cache.GetByIndex(index), CacheItem)
        End Function

        Public Function FirstItem() As CacheItem
            Return GetByIndex(0)
        End Function

        Public Sub Refresh()
            RefreshView()
        End Sub

        Private Sub RefreshView()
            SyncLock _semaphore
                ' GetValueList is a live list of the items in key order; copying it into the view
                ' gives a snapshot that sorting can reorder.
                Dim list As System.Collections.IList = _cache.GetValueList
                If _view Is Nothing _
                Then _view = New ArrayList(list.Count) _
                Else _view.Clear()
                _view.AddRange(list)
                ' With no comparer set the view stays in key order.
                If Not _compareColumnValue Is Nothing Then _view.Sort(_compareColumnValue)
            End SyncLock
        End Sub

        Public Sub Remove(ByVal key As String)
            If key Is Nothing Then Return
            ' The view is not updated here, so it still holds the removed item until Refresh.
            _cache.Remove(key)
        End Sub

        ' For browsing the sorted sequence
        Public Function [Partial](ByVal text As String, ByVal testOnKeyOnly As Boolean) As String

            ' Prefix lookup for type-ahead: returns the key of an entry whose key, or whose
            ' sort-column value when a comparer is set and testOnKeyOnly is False, starts with
            ' text. It returns "" when nothing matches or when text or the cache is empty. A
            ' binary search narrows down to two neighbouring positions, min and max, and then max
            ' is tested before min. The string operators use Text compare mode, so case is
            ' ignored.
            SyncLock _semaphore

                ' Get view
                Dim view As ArrayList = Me.View

                ' Was text specified?
                Dim matchTo As String
                Dim min As Integer = 0
                Dim max As Integer = _cache.Count - 1
                Dim i As Integer
                Dim foundUnique As Boolean

                If text Is Nothing OrElse text.Length = 0 OrElse max < 0 Then Return ""

                If _compareColumnValue Is Nothing OrElse testOnKeyOnly Then

                    ' Binary search. Assume values are unique.
                    Dim value As String
                    Do
                        ' Get middle of interval
                        i = min + (max - min) \ 2
                        ' Get value
                        value = DirectCast(_cache.GetKey(i), String)
                        ' Decide whether to look to the left or right in the next loop
                        If value < text Then min = i Else max = i
                        If foundUnique Then Exit Do
                        ' Once the interval is down to two neighbours the loop makes one more pass
                        ' and then stops. Trace with keys "ab", "ac", "b" and text "a": i=1 gives
                        ' "ac", so max=1; i=0 gives "ab", so max=0; matchTo is "ab", which starts
                        ' with "a", so "ab" is returned.
                        foundUnique = (max - min <= 1)
                    Loop

                    ' Get match value from found location
                    If max = i Then matchTo = value Else matchTo = DirectCast(_cache.GetKey(max), String)

                    ' Compare to found value
                    Select Case matchTo
                        ' If the nearest candidate is still below text, no entry can start with
                        ' it.
                        Case Is < text : Return ""
                        Case Else
                            If text.Length <= matchTo.Length _
                            AndAlso matchTo.Substring(0, text.Length) = text _
                            Then
                                Return matchTo
                            End If
                    End Select

                    ' Is previous value higher?
                    If min <> i Then value = DirectCast(_cache.GetKey(min), String)
                    ' If the value at max did not start with text, min is the only other neighbour
                    ' worth testing.
                    Select Case value
                        Case Is > text : Return ""
                        Case Else
                            If text.Length <= value.Length _
                            AndAlso value.Substring(0, text.Length) = text _
                            Then
                                Return value
                            End If
                    End Select

                    ' No match
                    Return ""

                Else

                    ' Binary search. Assume values are unique.
                    Dim value As String
                    Dim column As CacheColumn = _compareColumnValue.SortingColumn
                    If _compareColumnValue.SortDescending Then
                        ' A descending view is copied and reversed so the search below can assume
                        ' ascending order without disturbing the shared View.
                        view = New ArrayList(view)
                        view.Reverse()
                    End If
                    ' Bounds now come from the view, whose count can differ from the SortedList
                    ' until Refresh is called.
                    max = view.Count - 1
                    If max < 0 Then Return ""
                    Do
                        ' Get middle of interval
                        i = min + (max - min) \ 2
                        ' Get value
                        value = DirectCast(view(i), CacheItem)(column)
                        ' Decide whether to look to the left or right in the next loop
                        If value < text Then min = i Else max = i
                        If foundUnique Then Exit Do
                        foundUnique = (max - min <= 1)
                    Loop

                    ' Get match value from found location
                    If max = i Then matchTo = value Else matchTo = DirectCast(view(max), CacheItem)(column)

                    ' Compare to found value
                    Select Case matchTo
                        Case Is < text : Return ""
                        Case Else
                            If text.Length <= matchTo.Length _
                            AndAlso matchTo.Substring(0, text.Length) = text _
                            Then
                                ' The match is made on the column text, but the item's key is what
                                ' is returned.
                                Return DirectCast(view(max), CacheItem).Key
                            End If
                    End Select

                    ' Is previous value higher?
                    If min <> i Then value = DirectCast(view(min), CacheItem)(column)
                    Select Case value
                        Case Is > text : Return ""
                        Case Else
                            If text.Length <= value.Length _
                            AndAlso value.Substring(0, text.Length) = text _
                            Then
                                Return DirectCast(view(min), CacheItem).Key
                            End If
                    End Select

                    ' No match
                    Return ""

                End If

            End SyncLock

        End Function

        Public Function Clone() As Cache

            If _cache Is Nothing Then Return Nothing

            ' Items are re-added through Add, so each gets a fresh CacheItem with the same Key,
            ' Description, Extra and Obj, and empty entries are skipped. LastUpdated starts at
            ' zero in the clone.
            Dim res As New Cache(_Name)
            For Each item As CacheItem In _cache.Values
                If item Is Nothing Then Continue For
                res.Add(item.Key, item.Description, item.Extra, item.Obj)
            Next
            ' Sort column and direction are copied only when a comparer exists; setting them sorts
            ' the clone's view, which builds it at once.
            If Not _compareColumnValue Is Nothing _
            Then res.SortingColumn(SortDescending) = SortingColumn

            Return res

        End Function

    End Class

End Namespace
