' Loads SQL query results into Cache objects and keeps the ones registered as dynamic up to date
' from a background timer that fires every 10 seconds. AddCache fills a cache through the main
' command, which takes its connection from the first AddCache call, and stores a descriptor for
' it. StartRefreshment copies that connection string to a private connection, opens it and starts
' the timer, whose callback RefreshDynamicCaches walks the descriptors under a shared lock.
' UpdateDynamicCache compares the table's highest SequenceNumber with the cache's LastUpdated to
' choose a full reload, an incremental fetch or nothing. GetDataView turns a cache into a
' read-only DataView; Option Compare Text makes string comparisons such as cache names
' case-insensitive.
Option Compare Text

#Region "Imports directives"
Imports System.Threading
Imports Jalvedor.Database
#End Region


Namespace Caching

  Public Class CacheManager : Implements IDisposable

#Region "CacheDescriptor Class [Private]"

    ''' <summary>
    ''' Holds a cache together with the select that fills it and the optional row filler; Cache is
    ''' writable so a failed refresh can set it to Nothing, after which every later refresh skips
    ''' this descriptor.
    ''' </summary>
    Private Class CacheDescriptor

      Private _Cache As Cache
      Public Property Cache() As Cache
        Get
          Return _Cache
        End Get
        Set(ByVal Value As Cache)
          _Cache = Value
        End Set
      End Property


      Private _SelectSql As String
      Public ReadOnly Property SelectSql() As String
        Get
          Return _SelectSql
        End Get
      End Property


      Private _ExtraObjectFiller As FillCacheObj
      Public ReadOnly Property ExtraObjectFiller() As FillCacheObj
        Get
          Return _ExtraObjectFiller
        End Get
      End Property


      Public Sub New(ByVal newSelectSQL As String, ByVal newExtraObjectFiller As FillCacheObj)

        _Cache = New Cache(Strings.Utility.AfterFirst(newSelectSQL, "FROM", True))
        _SelectSql = newSelectSQL
        _ExtraObjectFiller = newExtraObjectFiller
      End Sub


    End Class

#End Region

    Private ReadOnly _name As String

    Private _dynCaches As ArrayList
    Private _mainCmd As PritalorCommand
    Private _refreshCmd As PritalorCommand

    ''' <summary>
    ''' Shared, so suspending periodic refresh affects every CacheManager instance at once.
    ''' </summary>
    Private Shared _suspendPeriodicRefresh As Boolean


    Public Sub New(ByVal name As String)
      MyBase.New()
      _name = name
      _dynCaches = New ArrayList
      _mainCmd = New PritalorCommand
      _refreshCmd = New PritalorCommand
      _connection = New PritalorDataConnection
      _refreshCmd.Connection = _connection
      ' The timer starts disabled (Infinite due time and period) until StartRefreshment, and its
      ' callbacks pass Nothing as state, which RefreshDynamicCaches treats as a periodic, unforced
      ' refresh.
      Dim timerCallBack As New TimerCallback(AddressOf Me.RefreshDynamicCaches)
      _timer = New Timer(timerCallBack, Nothing, Timeout.Infinite, Timeout.Infinite)
    End Sub


    Public Shared Property SuspendPeriodicRefresh() As Boolean
      Get
        Return _suspendPeriodicRefresh
      End Get
      Set(ByVal Value As Boolean)
        _suspendPeriodicRefresh = Value
      End Set
    End Property



    ''' <summary>
    ''' A string state forces the refresh and limits it to caches whose Name matches,
    ''' case-insensitively, using the main command.
    ''' </summary>
    Public Sub ForceRefresh(ByVal cacheName As String)
      RefreshDynamicCaches(cacheName)
    End Sub

    ''' <summary>
    ''' Any non-Nothing, non-string state forces a refresh of all dynamic caches through the main
    ''' command, ignoring the suspend flag.
    ''' </summary>
    Public Sub ForceRefresh()
      RefreshDynamicCaches(True)
    End Sub

    ''' <summary>
    ''' Polls at most 20 times at 250 ms, so it gives up after about 5 seconds and lets the caller
    ''' continue even if a refresh is still running.
    ''' </summary>
    Private Sub WaitForEndRefreshment()

      With Me
        Dim cpt As Integer = 20

        While ._refreshing AndAlso cpt > 0
          Thread.Sleep(250)
          cpt -= 1
        End While
      End With
    End Sub

    Private _connection As PritalorDataConnection
    Private _timer As Timer
    Private _stopTimer As Boolean
    Private Const REFRESH_INTERVAL As Integer = 10000

    Private _disposed As Boolean

    Private _refreshing As Boolean

    ''' <summary>
    ''' Serialises refresh passes, AddCache and Dispose so the descriptor list and the commands are
    ''' never used by two threads at once.
    ''' </summary>
    Private ReadOnly _semaphore As Object = New Object

    Private Sub RefreshDynamicCaches(ByVal state As Object)
      Dim oneCacheName As String = Nothing

      If TypeOf state Is String Then oneCacheName = state.ToString()

      ' Only timer ticks pass Nothing, so any explicit state counts as forced.
      Dim force As Boolean = (state IsNot Nothing)

      If Not _disposed AndAlso Not _stopTimer Then

        Try
          WaitForEndRefreshment()

          ' A timer tick that finds refresh suspended, or another pass still running after the
          ' wait, skips this round entirely.
          If force = False Then
            If _suspendPeriodicRefresh OrElse _refreshing Then
              Return
            End If
          End If

          SyncLock _semaphore
            Dim cmd As PritalorCommand = Nothing

            ' Timer ticks run on their own connection through _refreshCmd; forced refreshes use
            ' _mainCmd on the connection supplied to AddCache.
            If state Is Nothing Then
              cmd = _refreshCmd
            Else
              cmd = _mainCmd
            End If


            _refreshing = True
            Try
            For Each cacheDescriptor As CacheDescriptor In _dynCaches

              ' AndAlso binds tighter than OrElse, so a stop request ends even a forced pass,
              ' while suspension ends only periodic ones.
              If Not force AndAlso _suspendPeriodicRefresh OrElse _stopTimer Then Exit For

              If cacheDescriptor.Cache IsNot Nothing Then
                If oneCacheName Is Nothing OrElse cacheDescriptor.Cache.Name = oneCacheName Then
                  Dim ok As Boolean = UpdateDynamicCache(cacheDescriptor.Cache, cacheDescriptor.SelectSql, cmd, cacheDescriptor.ExtraObjectFiller)
                  ' UpdateDynamicCache returns False for a select without SequenceNumber, so such
                  ' caches are filled once by AddCache and then dropped from refreshing.
                  If Not ok Then cacheDescriptor.Cache = Nothing
                End If
              End If

              If Not force Then
                If _suspendPeriodicRefresh Then Exit For
              End If

            Next
            Finally
              _refreshing = False
            End Try
          End SyncLock

        Catch ex As Exception
          ' Runs on a timer thread, so non-critical errors are only reported and the next tick
          ' tries again.
          EH.Handler.Report(ex)
          If EH.Handler.IsCritical(ex) Then Throw
        End Try
      End If
    End Sub


    ''' <summary>
    ''' Does nothing when no AddCache call has supplied a connection yet, or when the refresh
    ''' connection is already open; otherwise the first tick fires immediately (due time 0) and then
    ''' every 10000 ms.
    ''' </summary>
    Public Sub StartRefreshment()
      Try
        _stopTimer = False
        If _mainCmd.Connection Is Nothing Then
          Exit Sub
        End If
        If _refreshCmd.Connection.State = ConnectionState.Open Then
          Exit Sub
        End If
        _connection.ConnectionString = _mainCmd.Connection.ConnectionString
        If _connection.State = ConnectionState.Closed Then
          _connection.Open()
        End If

        _timer.Change(0, REFRESH_INTERVAL)
      Catch ex As Exception When Not EH.Handler.IsCritical(ex)
        EH.Handler.Report(ex)
        If EH.Handler.IsCritical(ex) Then Throw
      End Try
    End Sub

    ''' <summary>
    ''' The stop flag is set first so a running pass leaves its loop at the next descriptor; closing
    ''' the connection lets a later StartRefreshment reopen it.
    ''' </summary>
    Public Sub StopRefreshment()
      _stopTimer = True
      _timer.Change(Timeout.Infinite, Timeout.Infinite)
      WaitForEndRefreshment()
      If _connection IsNot Nothing Then
        _connection.Close()
      End If
    End Sub


    ''' <summary>
    ''' Returns Nothing when no connection is given; only the first connection ever passed is kept
    ''' for the main command. The cache is fully loaded at once, and only Dynamic caches are
    ''' registered for refreshing.
    ''' </summary>
    Public Function AddCache(ByVal connection As IDbConnection, _
                             ByVal selectSql As String, ByVal extraObjectFiller As FillCacheObj, _
                             ByVal type As CacheType) As Cache

      If connection Is Nothing Then Return Nothing

      Dim cacheDescriptor As New CacheDescriptor(selectSql, extraObjectFiller)

      SyncLock _semaphore
        If _mainCmd.Connection Is Nothing Then
          _mainCmd.Connection = connection
        End If
        FillCache(cacheDescriptor.Cache, selectSql, _mainCmd, False, extraObjectFiller)
        If type = CacheType.Dynamic Then
          _dynCaches.Add(cacheDescriptor)
        End If
      End SyncLock
      Return cacheDescriptor.Cache
    End Function

    Public Function AddCache(ByVal connection As IDbConnection, _
                             ByVal selectSql As String, _
                             ByVal type As CacheType) As Cache
      Return AddCache(connection, selectSql, Nothing, type)
    End Function

    Private Shared Function UpdateDynamicCache(ByVal theCache As Cache, ByVal selectSql As String, _
                                               ByVal sourceCmd As PritalorCommand, ByVal extraObjectFiller As FillCacheObj) As Boolean

      If selectSql Is Nothing Then Return False
      If theCache Is Nothing Then Return False
      If sourceCmd Is Nothing Then Return False
      Dim maxSql As String = Nothing
      Try


        ' Without SequenceNumber there is no way to detect changed rows, so the caller will
        ' discard this descriptor.
        If selectSql.IndexOf("SequenceNumber", StringComparison.OrdinalIgnoreCase) < 0 Then
          ' the select statement hasn't a "SequenceNumber" in it 
          ' so we can't use this cache in incremental mode
          Return False  ' failed

        End If

        Dim maxKey As Long

        ' Takes the first word after FROM as the table, e.g. "SELECT Code, Name, SequenceNumber
        ' FROM Countries ORDER BY Code" gives "Countries" and "SELECT
        ' MAX(Countries.SequenceNumber) FROM Countries".
        Dim table As String = Strings.Utility.AfterFirst(selectSql, "FROM").TrimStart()
        table = Strings.Utility.BeforeFirst(table, " ")
        maxSql = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                               "SELECT MAX({0}.SequenceNumber) FROM {0}", table)
        sourceCmd.CommandText = maxSql
        Dim obj As Object = sourceCmd.ExecuteScalar()
        If obj Is Nothing Then Return False  ' failed
        ' MAX over an empty table or over only NULL values returns DBNull, stored as -1.
        If obj Is Nothing OrElse obj Is DBNull.Value Then
          maxKey = -1
        Else
          maxKey = CLng(obj)
        End If
        Dim previousUpdate As Long = theCache.LastUpdated
        Dim filled As Boolean = True
        ' With LastUpdated 500: a maxKey of 650 exceeds 600 and reloads everything; 550 fetches
        ' only rows with SequenceNumber above 500; 500 changes nothing; -1 reloads, which clears
        ' the cache.
        If maxKey > theCache.LastUpdated + 100 Or (maxKey = -1 And theCache.LastUpdated > -1) Then
          ' the difference is above acceptable limit.
          ' either the maxKey decreased, or has been set to NULL
          ' we must purge the cache and reload it entirely
          filled = FillCache(theCache, selectSql, sourceCmd, False, extraObjectFiller)
        ElseIf maxKey <> theCache.LastUpdated Then
          ' if it has got bigger, we just add to the current cache
          ' if it has got smaller or set to NULL we crop it.
          maxSql = String.Concat("SELECT * FROM (", selectSql, " ) WHERE SequenceNumber > ", theCache.LastUpdated.ToString(System.Globalization.CultureInfo.InvariantCulture))
          ' Incremental mode keeps existing items and replaces those whose key comes back again.
          filled = FillCache(theCache, maxSql, sourceCmd, True, extraObjectFiller)
        End If
        ' This overrides the value FillCache stored in its Finally block. After a failed fill the
        ' previous value is kept, so the next tick fetches again.
        If filled Then theCache.LastUpdated = maxKey Else theCache.LastUpdated = previousUpdate

        ' Reports success even when the fill itself failed; only missing inputs or an exception
        ' make the caller drop the cache.
        Return True  ' success

      Catch ex As Exception When Not EH.Handler.IsCritical(ex)
        EH.Handler.Report(ex, maxSql)
        If EH.Handler.IsCritical(ex) Then Throw
        Return False
      End Try

    End Function

    ''' <summary>
    ''' Runs the select and stores one CacheItem per row, keyed by CacheItem.Key, so rows with
    ''' duplicate keys overwrite each other and the last one wins. A full (non-incremental) fill
    ''' clears the cache first.
    ''' </summary>
    Public Shared Function FillCache(ByVal theCache As Cache, ByVal sql As String, ByVal sourceCommand As PritalorCommand, _
                                     ByVal incremental As Boolean, _
                                     ByVal extraObjectFiller As FillCacheObj) As Boolean
      Dim ok As Boolean

      Dim sequenceNumber As Long

      Dim sourceDataReader As PritalorDataReader = Nothing

      If theCache Is Nothing Then Return False
      If sql Is Nothing Then Return False
      If sourceCommand Is Nothing Then Return False

      Try

        sourceCommand.CommandText = sql

        sourceDataReader = sourceCommand.ExecuteReader()
        If sourceDataReader Is Nothing Then Return False 'failed

        ' When the text contains SequenceNumber, the last field of each row is left out of the
        ' cached columns and its highest value becomes the new LastUpdated.
        ok = (sql.IndexOf("SequenceNumber", StringComparison.OrdinalIgnoreCase) > 0)

        If Not incremental Then theCache.Clear()

        ' Without SequenceNumber, LastUpdated just grows by one per fill, e.g. 4 becomes 5.
        If Not ok Then
          ' the SQL statement hasn't a "SequenceNumber" in it 
          ' so we can't use this cache in incremental mode
          sequenceNumber = theCache.LastUpdated + 1   ' we have to assume that the Select statement never changes
        End If

        ' Values are turned into strings with the local culture, so numbers and dates follow its
        ' formatting.
        Dim defaultCulture As System.Globalization.CultureInfo = Culture.Settings.LocalCulture

        While sourceDataReader.Read()
          Dim cacheElement As New CacheItem
          Dim cpt As Integer = sourceDataReader.FieldCount

          If ok Then cpt -= 1

          If extraObjectFiller Is Nothing Then
            ' At most the first three fields become CacheColumn values; a filler additionally
            ' builds Obj from the whole row.
            cpt = Math.Min(cpt, 3)
          Else
            cpt = Math.Min(cpt, 3)
            cacheElement.Obj = extraObjectFiller(sourceDataReader)
          End If

          For i As Integer = 0 To cpt - 1
            cacheElement(CType(i, CacheColumn)) = Convert.ToString(sourceDataReader.Item(i), defaultCulture)
          Next i

          If ok Then
            Dim sn As Object = sourceDataReader.Item("SequenceNumber")
            If sn IsNot Nothing AndAlso sn IsNot DBNull.Value Then
              sequenceNumber = Math.Max(CLng(sn), sequenceNumber)
            End If
          End If

          theCache.Item(cacheElement.Key) = cacheElement

        End While

        Return True

      Catch ex As Exception When Not EH.Handler.IsCritical(ex)
        EH.Handler.Report(ex)
        If EH.Handler.IsCritical(ex) Then Throw
        Return False
      Finally
        ' Runs after success, failure and the early return on a missing reader, so LastUpdated and
        ' Refresh are applied even after a failed fill.
        theCache.LastUpdated = sequenceNumber
        theCache.Refresh()
        If sourceDataReader IsNot Nothing Then
          sourceDataReader.Close()
          sourceDataReader = Nothing
        End If
      End Try
    End Function


    Public Sub Dispose() Implements System.IDisposable.Dispose

      Dispose(True)
      GC.SuppressFinalize(Me)

    End Sub


    ''' <summary>
    ''' Stops refreshing and releases the commands, timer, connection and descriptor list under the
    ''' lock; _disposed is set afterwards so any later timer callback does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

      If disposing Then
        Try
          SyncLock _semaphore
          StopRefreshment()
          If _refreshCmd IsNot Nothing Then
            _refreshCmd.Dispose()
            _refreshCmd = Nothing
          End If
          If _mainCmd IsNot Nothing Then
            _mainCmd.Dispose()
            _mainCmd = Nothing
          End If
          If _timer IsNot Nothing Then
            _timer.Dispose()
            _timer = Nothing
          End If
          If _connection IsNot Nothing Then
            _connection.Dispose()
            _connection = Nothing
          End If
          If _dynCaches IsNot Nothing Then
            _dynCaches.Clear()
            _dynCaches = Nothing
          End If
          End SyncLock
        Catch te As Threading.ThreadAbortException
          EH.Handler.Ignore(te)
          EH.Handler.Log(te)
        Catch ex As Exception
          EH.Handler.Report(ex)
          If EH.Handler.IsCritical(ex) Then Throw
        End Try
        _disposed = True
      End If
    End Sub

#Region "GetdataView"

    ''' <summary>
    ''' Returns Nothing for missing headers or an empty cache. Without columns, each row comes from
    ''' the item's Obj cast to ICacheObject, so the cache must have been filled with a filler
    ''' producing such objects; otherwise headers must have at least as many entries as columns.
    ''' </summary>
    Public Shared Function GetDataView(ByVal cache As Cache, ByVal columns As CacheColumn(), ByVal headers As String()) As DataView

      If headers Is Nothing Then Return Nothing
      If cache Is Nothing Then Return Nothing
      If cache.Count = 0 Then Return Nothing

      Dim table As New DataTable(cache.Name)
      table.Locale = System.Globalization.CultureInfo.InvariantCulture
      If columns Is Nothing Then
        For Each s As String In headers
          table.Columns.Add(New DataColumn(s, GetType(String)))
        Next
      Else
        Dim i As Integer = 0
        Dim c As Integer = columns.Length - 1
        Dim header As String
        For i = 0 To c
          ' A missing header is replaced by the column's index, e.g. "2".
          If headers(i) Is Nothing Then
            header = i.ToString(System.Globalization.CultureInfo.InvariantCulture)
          Else
            header = headers(i)
          End If
          table.Columns.Add(New DataColumn(header, GetType(String)))
        Next i
      End If

      For Each cacheElement As CacheItem In cache
        Dim row As DataRow = table.NewRow()
        Dim i As Integer = 0
        If columns Is Nothing Then
          For Each item As String In CType(cacheElement.Obj, ICacheObject).GetPickValues()
            row(i) = item
            i += 1
          Next item
        Else
          For Each column As CacheColumn In columns
            row(i) = cacheElement(column)
            i += 1
          Next column
        End If
        table.Rows.Add(row)
      Next

      ' Entries with a one- or two-character code in the first column are remembered as the
      ' current parent; longer codes follow it. With "AT"/"Austria" then "AT1"/"East", the second
      ' row gets "AustriaEast" in the fourth column and "    East" as its indented name; this
      ' relies on the view having three columns before TotalName is added.
      If IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.AT AndAlso table.TableName = "CountryCodes" Then
        table.Columns.Add("TotalName", GetType(System.String))

        Dim totalCountry As String = ""
        For Each row As DataRow In table.Rows

          Dim name As String = row(1).ToString()
          Dim iso As String = row(0).ToString()
          Select Case iso.Length
            Case 1, 2
              ' region or country
              totalCountry = name

              iso = row(0).ToString()
              row(3) = totalCountry
            Case Else

              ' subdivision
              row(3) = String.Concat(totalCountry, name)
              row(1) = String.Concat("    ", name)

          End Select
        Next
      End If

      ' The view forbids edits, deletions and new rows, so callers use it only for display and
      ' selection.
      Dim dw As DataView = table.DefaultView
      dw.AllowEdit = False
      dw.AllowDelete = False
      dw.AllowNew = False
      table.Dispose()
      table = Nothing
      Return dw
    End Function

#End Region

  End Class

End Namespace
