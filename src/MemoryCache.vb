''' <summary>
''' Caches data blocks in memory, keyed by owner and then by page id, and records each insertion in
''' a FIFO key queue so the oldest entries can be evicted first. Add evicts a batch when the queue
''' grows past maxEntries, and a background thread checks available memory every 100 ms and evicts
''' when a projected reading falls below a floor. Every dictionary and queue access happens under
''' syncRoot. Initialize must run first: it applies command-line opt-outs, sizes the queue and
''' starts the monitor thread, which Shutdown aborts.
''' </summary>
Module MemoryCache

   Private blocksByOwner As New System.Collections.Generic.Dictionary(Of DataStream.CacheOwner, System.Collections.Generic.Dictionary(Of Long, DataStream.DataBlock))
   ''' <summary>
   ''' Holds one key per cached block, in insertion order; Purge dequeues from the front to find the
   ''' oldest blocks.
   ''' </summary>
   Private keyQueue As New System.Collections.Generic.Queue(Of CacheKey)
   Private syncRoot As New Object
   Private disabled As Boolean = False
   Private maxEntries As Integer = &H20000
   ''' <summary>
   ''' The thread is created when the module loads but does not run until Initialize starts it.
   ''' </summary>
   Private purgeThread As New System.Threading.Thread(AddressOf MonitorMemory)

   Friend Sub Disable()
      disabled = True
   End Sub

   Friend Sub Enable()
      disabled = False
   End Sub

   Friend Sub Clear()
      SyncLock syncRoot
         keyQueue.Clear()
         blocksByOwner.Clear()
      End SyncLock
   End Sub

   Friend Function TryGet(ByVal owner As DataStream.CacheOwner, ByVal pageId As Long, ByRef block As DataStream.DataBlock) As Boolean
      ' Setting this first means callers receive EmptyBlock on every miss, including when the
      ' cache is disabled.
      block = DataStream.EmptyBlock
      If disabled Then Return False
      Dim pages As System.Collections.Generic.Dictionary(Of Long, DataStream.DataBlock) = Nothing

      SyncLock syncRoot
         If Not blocksByOwner.TryGetValue(owner, pages) Then Return False
         If pages.TryGetValue(pageId, block) Then
            Return True
         Else
            ' A failed TryGetValue leaves the default value, so the block is reset to EmptyBlock.
            block = DataStream.EmptyBlock
            Return False
         End If
      End SyncLock
   End Function

   Friend Function Contains(ByVal owner As DataStream.CacheOwner, ByVal pageId As Long) As Boolean
      If disabled Then Return False

      SyncLock syncRoot
         If Not blocksByOwner.ContainsKey(owner) Then Return False
         If Not blocksByOwner(owner).ContainsKey(pageId) Then Return False
         Return True
      End SyncLock
   End Function

   Friend Sub Add(ByVal owner As DataStream.CacheOwner, ByVal pageId As Long, ByVal block As DataStream.DataBlock)
      If disabled Then Return

      Trace.Assert(Not owner Is Nothing, ResourceStrings.GetString(-6208300))

      SyncLock syncRoot

         ' With the default limit of 131072 entries, Purge(20480) loops i from 0 to 40, removing
         ' at most 41 of the oldest entries.
         If keyQueue.Count > maxEntries Then Purge(20480)

         Dim pages As System.Collections.Generic.Dictionary(Of Long, DataStream.DataBlock) = Nothing

         If Not blocksByOwner.TryGetValue(owner, pages) Then
            Try
               pages = New System.Collections.Generic.Dictionary(Of Long, DataStream.DataBlock)
               blocksByOwner.Add(owner, pages)
            Catch ex As System.Exception
               ' If the owner map cannot be created, caching is switched off and all cached blocks
               ' are dropped.
               disabled = True
               keyQueue.Clear()
               blocksByOwner.Clear()
               Return
            End Try
         End If

         ' A repeated page id keeps the first block and is not queued again, so each queued key
         ' matches one cached entry.
         If pages.ContainsKey(pageId) Then Return
         pages(pageId) = block
         keyQueue.Enqueue(New CacheKey(owner, pageId))
      End SyncLock
   End Sub

   Private Sub Purge(ByVal bytes As Long)
      ' This check outside the lock skips locking when little is cached; it is repeated inside the
      ' loop as entries are removed.
      If keyQueue.Count < 32768 Then Return
      SyncLock syncRoot
         ' Each 512 bytes requested removes one entry, so 1048576 bytes removes up to 2049
         ' entries.
         For i As Long = 0 To bytes \ 512
            If keyQueue.Count < 32768 Then Return
            Dim key As CacheKey = keyQueue.Dequeue()
            Trace.Assert(Not key Is Nothing, ResourceStrings.GetString(-6208310))
            Trace.Assert(Not key.Owner Is Nothing, ResourceStrings.GetString(-6208319))
            Trace.Assert(blocksByOwner.ContainsKey(key.Owner), ResourceStrings.GetString(-6207688))
            blocksByOwner(key.Owner).Remove(key.PageId)
            Trace.Assert(Not blocksByOwner(key.Owner) Is Nothing, ResourceStrings.GetString(-6207698))
            ' An owner's map is dropped once it is empty; Add creates a new one on the next
            ' insert.
            If blocksByOwner(key.Owner).Count = 0 Then
               blocksByOwner.Remove(key.Owner)
            End If
         Next
      End SyncLock
   End Sub

   Private Class CacheKey
      Friend Owner As DataStream.CacheOwner
      Friend PageId As Long
      Sub New(ByVal keyOwner As DataStream.CacheOwner, ByVal keyPageId As Long)
         Trace.Assert(Not keyOwner Is Nothing)
         Owner = keyOwner
         PageId = keyPageId
      End Sub
   End Class

   Private Function GetAvailableMemory() As Long
      Return Math.Min(My.Computer.Info.AvailablePhysicalMemory, My.Computer.Info.AvailableVirtualMemory)
   End Function

   Private Sub MonitorMemory()
      Dim last_available_memory As Long = GetAvailableMemory()
      Const min_ratio_of_memory_for_purges As Double = 0.2
      Const min_bytes_of_memory_for_cache As Long = 1024 * 1024 * 100
      ' The floor is the larger of 20% of total memory and 100 MB, so 4 GB total gives about 819
      ' MB.
      Dim min_memory As Long = Math.Max(Math.Min(My.Computer.Info.TotalPhysicalMemory, My.Computer.Info.TotalVirtualMemory) * min_ratio_of_memory_for_purges, min_bytes_of_memory_for_cache)

      Do
         System.Threading.Thread.Sleep(100)
         Dim available_memory As Long = GetAvailableMemory()
         Dim change As Long = available_memory - last_available_memory
         ' The reading is projected linearly: 600 MB then 500 MB gives a change of -100 MB and a
         ' projection of 400 MB.
         Dim projected_memory As Long = available_memory + change

         If projected_memory < min_memory Then
            Purge(Math.Abs(projected_memory - min_memory))
            ' Available memory is read again after the purge, so the next change reflects the
            ' freed memory.
            last_available_memory = GetAvailableMemory()
         Else
            last_available_memory = available_memory
         End If

      Loop
   End Sub

   Friend Sub Initialize()
      Dim args As String() = System.Environment.GetCommandLineArgs()
      For Each arg As String In args
         arg = arg.ToLower
         ' Arguments are compared in lower case, and a match with either resource string turns
         ' caching off.
         If arg = ResourceStrings.GetString(-6207708) Or arg = ResourceStrings.GetString(-6207723) Then
            disabled = True
            Exit For
         End If
      Next
      If IntPtr.Size = 8 Then
         maxEntries = 262144
      End If
      ' The queue is pre-sized 10% above the limit because Add only purges once the count exceeds
      ' maxEntries.
      keyQueue = New System.Collections.Generic.Queue(Of CacheKey)(maxEntries * 1.1)
      purgeThread.Start()
   End Sub

   Friend Sub Shutdown()
      purgeThread.Abort()

   End Sub
End Module
