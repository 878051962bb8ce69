Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Reactive.Threading.Tasks
Imports pelnevio.Common.Logging
Imports Akavache
Imports Akavache.Sqlite3
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Caching

Partial Public Class DoubleLayeredCache
    Implements IOfflineCache(Of String)

    ''' <summary>
    ''' Set by the constructor: None sends every request to the loader, MemoryOnly caches loader
    ''' results in memory, and Both puts a disk layer between memory and the loader.
    ''' </summary>
    Public Enum Modes
        None
        MemoryOnly
        Both
    End Enum

#Region "Fields"
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' Memory layer owned by this instance. StoreDataAsync and ClearCache use it in every mode, and
    ''' reads use it in MemoryOnly and Both.
    ''' </summary>
    Private _MemoryCache As IBlobCache = Akavache.BlobCache.InMemory()
    Private _MaxMemoryCacheTimeout As TimeSpan
    Private _Status As CacheStatus

    Private _Mode As Modes

    Private _FilePath As String


    Private _DiskCache As SQLiteEncryptedBlobCache
    ''' <summary>
    ''' Created on first access from _FilePath, which only the two-argument constructor sets. Every
    ''' caller checks for Modes.Both first, so the other modes never open a file.
    ''' </summary>
    Private ReadOnly Property DiskCache As SQLiteEncryptedBlobCache
        Get
            If _DiskCache Is Nothing Then
                _DiskCache = New SQLiteEncryptedBlobCache(_FilePath, CacheEncrypter.Instance)
            End If
            Return _DiskCache
        End Get
    End Property

    Private TestObject As String = "{6D36FDAC-CC77-40A2-82B4-152A1A163097}"

#End Region

    Public ReadOnly Property Mode As Modes
        Get
            Return _Mode
        End Get
    End Property

    Public Sub New(filePath As String, maxMemoryCacheTimeout As TimeSpan)
        _FilePath = filePath
        _MaxMemoryCacheTimeout = maxMemoryCacheTimeout
        _Mode = Modes.Both
    End Sub

    Public Sub New(maxMemoryCacheTimeout As TimeSpan)
        _MaxMemoryCacheTimeout = maxMemoryCacheTimeout
        _Mode = Modes.MemoryOnly
    End Sub

    ''' <summary>
    ''' With no arguments the memory timeout keeps its default of zero.
    ''' </summary>
    Public Sub New()
        _Mode = Modes.None
    End Sub

    Public ReadOnly Property Status As CacheStatus Implements IOfflineCache(Of String).Status
        Get
            ' Created on first read and then reused; Update runs on every read, including the
            ' reads the load methods make when they record a lookup.
            If _Status Is Nothing Then
                _Status = New CacheStatus()
            End If
            _Status.Update()
            Return _Status
        End Get
    End Property



#Region "Load"

    Public Function TryGetDataAsync(Of TData)(key As String, loader As IOfflineCache(Of String).LoadDataDelegate(Of TData)) As Task(Of TData) Implements IOfflineCache(Of String).TryGetDataAsync
        ' Every request is recorded before the mode is checked, so calls in None mode are counted
        ' too.
        Status.Total()
        If Mode = Modes.None Then
            Return loader(key)
        ElseIf Mode = Modes.Both Then
            ' GetOrFetchObject runs its fetch function only on a memory miss, and the disk layer
            ' calls the loader only on its own miss. Memory entries expire _MaxMemoryCacheTimeout
            ' after this call, while disk entries fetched here get no expiry. For example, with a
            ' 5-minute timeout a second request 6 minutes later misses memory and is served from
            ' disk without calling the loader.
            Return _MemoryCache.GetOrFetchObject(key, Function() GetDataFromDisk(key, loader).ToObservable(),
                                          DateTimeOffset.Now.Add(_MaxMemoryCacheTimeout)).ToTask()
        Else
            Return _MemoryCache.GetOrFetchObject(key, Function() LoadDataFromSource(key, loader), DateTimeOffset.Now.Add(_MaxMemoryCacheTimeout)).ToTask()
        End If
    End Function

    Private Function GetDataFromDisk(Of TData)(key As String, loader As IOfflineCache(Of String).LoadDataDelegate(Of TData)) As Task(Of TData)
        ' Runs only when memory missed, so Status.Disk marks a memory miss rather than a disk hit.
        Status.Disk()
        Return DiskCache.GetOrFetchObject(key, Function() LoadDataFromSource(key, loader)).ToTask()
    End Function

    Private Function LoadDataFromSource(Of TData)(key As String, loader As IOfflineCache(Of String).LoadDataDelegate(Of TData)) As Task(Of TData)
        ' Reached only after every enabled cache layer has missed.
        Status.Source()
        Return loader(key)
    End Function

#End Region

#Region "Initialize and Shutdown"

    Public Async Function StoreDataAsync(Of TData)(key As String, data As TData) As Task(Of Boolean) Implements IOfflineCache(Of String).StoreDataAsync
        ' Memory is written in every mode, even in None, where reads never consult it.
        Await _MemoryCache.InsertObject(key, data, New DateTimeOffset(Now.Add(_MaxMemoryCacheTimeout)))
        If Mode = Modes.Both Then
            ' Disk copies outlive memory copies and expire 30 days from now.
            Await DiskCache.InsertObject(key, data, New DateTimeOffset(Now.AddDays(30)))
        End If
        Return True
    End Function

    Public Class CacheEncrypter
        Implements IEncryptionProvider

        Private _X As Security.SecureString
        ''' <summary>
        ''' The constructor replaces this array with the 16 bytes of the parsed GUID, which is why
        ''' indices are taken modulo 16.
        ''' </summary>
        Private _GUID(16) As Byte
        Private Sub New(salt As String)
            ' Guid.Parse throws FormatException if the salt is not a valid GUID string.
            _GUID = Guid.Parse(salt).ToByteArray
        End Sub

        Private Shared _Instance As CacheEncrypter
        Public Shared ReadOnly Property Instance() As CacheEncrypter
            Get
                If _Instance Is Nothing Then
                    _Instance = New CacheEncrypter("F5EC6843-FD12-4481-BE61-204ED6C0570E")
                End If
                Return _Instance
            End Get
        End Property

        ''' <summary>
        ''' Each byte is rotated right by the low three bits of the key byte at its position modulo
        ''' 16. For example, byte &amp;H01 with key byte 3 becomes &amp;H20. The output has the same
        ''' length as the input, and an empty block gives an empty array.
        ''' </summary>
        Private Function _EncryptBlock(block() As Byte) As Byte()
            Dim encrypted(block.Length - 1) As Byte
            For i = 0 To block.Length - 1
                encrypted(i) = RotateCircularRight(block(i), _GUID(i Mod 16))
            Next
            Return encrypted
        End Function

        ''' <summary>
        ''' Undoes _EncryptBlock by rotating left by the same amounts, so both must see the same
        ''' byte positions for a given block.
        ''' </summary>
        Private Function _DecryptBlock(block() As Byte) As Byte()
            Dim encrypted(block.Length - 1) As Byte
            For i = 0 To block.Length - 1
                encrypted(i) = RotateCircularLeft(block(i), _GUID(i Mod 16))
            Next
            Return encrypted
        End Function

        Public Function RotateCircularLeft(n As Byte, nBits As Byte) As Byte
            ' Masking with 7 keeps both shift counts in 0..7; a count of 0 makes both shifts 0 and
            ' returns the byte unchanged.
            Return CType(n << (nBits And 7) Or n >> ((8 - nBits) And 7), Byte)
        End Function

        Public Function RotateCircularRight(n As Byte, nBits As Byte) As Byte
            ' A right rotation by k equals a left rotation by 8 - k. For k = 0 this gives 8, which
            ' the mask in RotateCircularLeft turns into 0.
            Return RotateCircularLeft(n, CType(8 - (nBits Mod 8), Byte))
        End Function

        Public Function EncryptBlock(block() As Byte) As IObservable(Of Byte()) Implements IEncryptionProvider.EncryptBlock
            ' The work is done synchronously, and the result is wrapped as a single-value
            ' observable, as IEncryptionProvider requires.
            Return Observable.Return(_EncryptBlock(block))
        End Function

        Public Function DecryptBlock(block() As Byte) As IObservable(Of Byte()) Implements IEncryptionProvider.DecryptBlock
            Return Observable.Return(_DecryptBlock(block))
        End Function

        ''' <summary>
        ''' Encrypts and decrypts the block, then compares byte by byte; an empty block returns
        ''' True.
        ''' </summary>
        Public Function Test(block() As Byte) As Boolean
            Dim encrypted = _EncryptBlock(block)
            Dim decrypted = _DecryptBlock(encrypted)
            Dim success = True
            For i = 0 To block.Length - 1
                success = success And decrypted(i) = block(i)
            Next
            Return success
        End Function

    End Class

    Public Async Function ShutdownAsync() As Task(Of Boolean) Implements IOfflineCache(Of String).ShutdownAsync
        ' Without a disk layer there is nothing to release, so shutdown always succeeds.
        If Mode <> Modes.Both Then Return True
        Try
            Await DiskCache.Flush.GetAwaiter()
            Await DiskCache.Vacuum.GetAwaiter()
            DiskCache.Dispose()
            Await DiskCache.Shutdown.GetAwaiter()
        Catch ex As Exception
            ' Any failure in the sequence is logged as a warning and reported as False instead of
            ' being thrown.
            log.Warn(ex, "On local Cache Shutdown")
            Return False
        End Try
        Return True
    End Function

    Public Async Function ClearCache() As Task Implements IOfflineCache(Of String).ClearCache
        ' Each layer is flushed, emptied and then vacuumed in turn. Unlike ShutdownAsync,
        ' exceptions here reach the caller.
        For Each cache In If(Mode = Modes.Both, New IBlobCache() {_MemoryCache, DiskCache}, New IBlobCache() {_MemoryCache})
            Await cache.Flush.GetAwaiter()
            Await cache.InvalidateAll.GetAwaiter()
            Await cache.Vacuum.GetAwaiter()
        Next
    End Function
#End Region


End Class
