' Keeps a table of per-currency day records (CFXDay) that is read from an XML entry inside a
' password-protected zip archive and reloaded whenever that archive changes on disk.
' ReloadDaysList uses the archive in the data folder if it exists, otherwise the one beside the
' assembly. It deserializes the entry, then under mLock swaps in the new collection and rebuilds a
' currency-then-date index through IndexDay. File system watchers call ReloadDaysList again on
' change, create or rename events. Lookups, Add and Remove take the same lock, so the keyed
' collection and the index stay in step.
Imports System.Runtime.Serialization
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Public Class CFXDays
    Implements IDisposable
    ''' <summary>
    ''' Serialized shape of the table, keyed by the strings DayKey builds; the short element names
    ''' must match the XML in the archive.
    ''' </summary>
    <CollectionDataContractAttribute(Name:="Days", ItemName:="e", KeyName:="k", ValueName:="d")> _
    Public Class CFXDaysCollection
        Inherits Generic.Dictionary(Of String, CFXDay)
    End Class

    ''' <summary>
    ''' Second index level, keyed by the date part only, so any time of day on a record is ignored.
    ''' </summary>
    Private Class DayIndex
        Inherits Generic.Dictionary(Of Date, CFXDay)
    End Class
    ''' <summary>
    ''' First index level, keyed by upper-cased currency, so lookups need no key string.
    ''' </summary>
    Private Class CurrencyIndex
        Inherits Generic.Dictionary(Of String, DayIndex)
    End Class

    ''' <summary>
    ''' mDays and mIndex hold the same CFXDay objects; mIndex is rebuilt from mDays on every reload.
    ''' </summary>
    Private mDays As New CFXDaysCollection
    Private mIndex As New CurrencyIndex
    ''' <summary>
    ''' Guards mDays, mIndex and mDateLoaded against watcher threads reloading while callers read or
    ''' edit.
    ''' </summary>
    Private mLock As New Object
    Private mAppWatcher As System.IO.FileSystemWatcher
    Private mDataWatcher As System.IO.FileSystemWatcher
    Private ReadOnly mZipName As String = "cfxdays.zip"
    Private ReadOnly mZipPassword As String = "19864853724459"
    Private ReadOnly mXmlName As String = "cfxdays.xml"
    Private mAppPath As String = ""
    Private mDataPath As String = ""
    Private mDateLoaded As Date
    Public Event DaysReloaded()
    Public Sub New()
        Me.New(False)
    End Sub
    Public Sub New(ByVal Init As Boolean)
        Me.New(Init, "")
    End Sub
    ''' <summary>
    ''' A Nothing or empty DataPath becomes "\" after the trailing backslash is appended, which
    ''' ReloadDaysList treats as no data folder.
    ''' </summary>
    Public Sub New(ByVal Init As Boolean, ByVal DataPath As String)
        If DataPath IsNot Nothing Then mDataPath = DataPath
        If Right(mDataPath, 1) <> "\" Then mDataPath &= "\"
        ' The assembly's code base URI is turned into a local path so the fallback archive is
        ' looked up beside the assembly.
        Dim codeBaseUri As New Uri(Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase)
        mAppPath = System.IO.Directory.GetParent(codeBaseUri.LocalPath).ToString & "\"
        ' With Init set, a failed first load throws out of the constructor rather than leaving an
        ' empty table.
        If Init Then Call ReloadDaysList(True)
    End Sub
    Public ReadOnly Property DateDaysLoaded() As Date
        Get
            Return mDateLoaded
        End Get
    End Property
    Private Sub ReloadDaysList(ByVal initial As Boolean)
        Dim zipPath As String
        Dim loaded As CFXDaysCollection = Nothing
        Dim fromDataPath As Boolean = False
        Try
            ' Length above one is needed because the path always ends in "\"; an empty data path
            ' ("\") falls back to the application folder.
            If Len(mDataPath) > 1 Then
                If Not System.IO.File.Exists(mDataPath & mZipName) Then
                    zipPath = mAppPath & mZipName
                Else
                    zipPath = mDataPath & mZipName
                    fromDataPath = True
                End If
            Else
                zipPath = mAppPath & mZipName
            End If
            Using sReader As FileStream = File.OpenRead(zipPath)
                Using zip As ZipFile = New ZipFile(sReader)
                    zip.Password = mZipPassword
                    Dim ziEntry As ZipEntry
                    ' Only the entry named mXmlName is read; if several entries share that name,
                    ' the last one read wins.
                    For Each ziEntry In zip
                        Dim buffer As Byte() = New Byte(4095) {}
                        If ziEntry.Name <> mXmlName Then Continue For
                        Using sInStream As System.IO.Stream = zip.GetInputStream(ziEntry)
                            Using outfrom As New MemoryStream
                                StreamUtils.Copy(sInStream, outfrom, buffer)
                                ' The copied stream must be rewound, or ReadObject would start at
                                ' its end.
                                outfrom.Position = 0
                                Dim lntypes As New ArrayList
                                Dim xmlBinFormatter As New System.Runtime.Serialization.DataContractSerializer(GetType(CFXDaysCollection), CType(lntypes.ToArray(GetType(Type)), Type()))
                                Try
                                    ' A parse failure leaves loaded as Nothing, which the check
                                    ' below handles like a missing archive.
                                    loaded = xmlBinFormatter.ReadObject(outfrom)
                                Catch ex As Exception
                                    loaded = Nothing
                                End Try
                            End Using
                        End Using
                    Next
                End Using
            End Using
        Catch ex As Exception
        End Try
        ' A failed or empty reload keeps the previous table; only the first load reports the
        ' failure by throwing.
        If loaded Is Nothing OrElse loaded.Count = 0 Then
            If initial Then Throw New Exception("The days list could not be loaded.")
            Exit Sub
        End If
        ' The data folder watcher is created once and only when a data folder was given, so a
        ' newly created archive there triggers a reload.
        If mDataWatcher IsNot Nothing Then
        Else
            If String.IsNullOrEmpty(mDataPath) Then
            Else
                Call StartWatcher(mDataWatcher, mDataPath, mZipName)
            End If
        End If
        ' Once the data folder archive is in use, the application folder is no longer watched; the
        ' field is cleared because StopWatcher cannot clear it.
        If fromDataPath Then
            StopWatcher(mAppWatcher)
            mAppWatcher = Nothing
        Else
            If mAppWatcher Is Nothing Then
                StartWatcher(mAppWatcher, mAppPath, mZipName)
            End If
        End If
        ' The new collection and a fresh index are swapped in under the lock, so readers see the
        ' old or the new table, never a half-built one.
        SyncLock mLock
            mDays = loaded
            mDateLoaded = System.DateTime.UtcNow
            mIndex = New CurrencyIndex
            For Each day As CFXDay In mDays.Values
                day.Stored = True
                Call IndexDay(day)
            Next
        End SyncLock
        ' Raised outside the lock, and on a watcher thread when the reload came from a file event.
        RaiseEvent DaysReloaded()
    End Sub
    Private Sub IndexDay(ByVal newDay As CFXDay)
        SyncLock mLock
            If mIndex Is Nothing Then
                mIndex = New CurrencyIndex
            End If
            Dim days As DayIndex = Nothing
            ' Currency is upper-cased so lookups are case-insensitive; a later record for the same
            ' currency and date replaces the earlier one.
            If Not mIndex.TryGetValue(newDay.Currency.ToUpper, days) Then
                days = New DayIndex
                mIndex.Add(newDay.Currency.ToUpper, days)
            End If
            days(newDay.Day.Date) = newDay
        End SyncLock
    End Sub
    ''' <summary>
    ''' The watcher is passed ByRef so the caller's field receives the new instance; if the folder
    ''' does not exist, nothing changes.
    ''' </summary>
    Private Sub StartWatcher(ByRef watcher As FileSystemWatcher, ByVal folder As String, ByVal fileName As String)
        If System.IO.Directory.Exists(folder) Then
            StopWatcher(watcher)
            watcher = New System.IO.FileSystemWatcher
            watcher.Path = folder
            watcher.Filter = fileName
            watcher.NotifyFilter = IO.NotifyFilters.CreationTime Or IO.NotifyFilters.LastWrite Or IO.NotifyFilters.Size Or IO.NotifyFilters.Security
            AddHandler watcher.Changed, AddressOf Watcher_Changed
            AddHandler watcher.Created, AddressOf Watcher_Created
            AddHandler watcher.Deleted, AddressOf Watcher_Deleted
            AddHandler watcher.Disposed, AddressOf Watcher_Disposed
            AddHandler watcher.Error, AddressOf Watcher_Error
            AddHandler watcher.Renamed, AddressOf Watcher_Renamed
            watcher.EnableRaisingEvents = True
        End If
    End Sub
    ''' <summary>
    ''' Stops events and detaches handlers before disposing, so a disposed watcher cannot trigger
    ''' reloads.
    ''' </summary>
    Private Sub StopWatcher(ByVal watcher As FileSystemWatcher)
        If watcher IsNot Nothing Then
            watcher.EnableRaisingEvents = False
            RemoveHandler watcher.Changed, AddressOf Watcher_Changed
            RemoveHandler watcher.Created, AddressOf Watcher_Created
            RemoveHandler watcher.Deleted, AddressOf Watcher_Deleted
            RemoveHandler watcher.Disposed, AddressOf Watcher_Disposed
            RemoveHandler watcher.Error, AddressOf Watcher_Error
            RemoveHandler watcher.Renamed, AddressOf Watcher_Renamed
            watcher.Dispose()
        End If
    End Sub
    Public Property Version() As Version
        Get
            Dim key As String
            ' The version is kept as a special record (currency "CFXDAYS", year 1900) whose
            ' HolidayName holds the version text; without it the result is 0.0.0.0.
            key = DayKey(#1/1/1900#, "CFXDAYS")
            Dim result As New Version("0.0.0.0")
            SyncLock mLock
                Dim versionDay As CFXDay = Nothing
                If mDays.TryGetValue(key, versionDay) Then
                    result = New Version(versionDay.HolidayName)
                Else
                End If
            End SyncLock
            Return result
        End Get
        Set(ByVal value As Version)
            ' Stored through Add, so it replaces any earlier version record and is indexed like
            ' any other day.
            Me.Add(New CFXDay(#1/1/1900#, "CFXDAYS", value.ToString, False))
        End Set
    End Property
    ''' <summary>
    ''' Returns the current collection object itself; a reload replaces mDays, so a caller's earlier
    ''' reference then no longer reflects the table.
    ''' </summary>
    Public ReadOnly Property Storage() As CFXDaysCollection
        Get
            Dim result As CFXDaysCollection
            SyncLock mLock
                result = mDays
            End SyncLock
            Return result
        End Get
    End Property
    Default Public ReadOnly Property FXDay(ByVal queryDate As Date, ByVal Currency As String) As CFXDay
        Get
            Dim result As CFXDay = Nothing
            SyncLock mLock
                Dim days As DayIndex = Nothing
                Dim found As Boolean = False
                If mIndex.TryGetValue(Currency.ToUpper, days) Then
                    found = days.TryGetValue(queryDate.Date, result)
                End If
                ' An unknown currency or date yields a new CFXDay built from the query, with an
                ' empty name; it is not added to the table.
                If Not found Then result = New CFXDay(queryDate, Currency, "", False)
            End SyncLock
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Raises DaysReloaded without reading the archive, for callers that changed the table through
    ''' Add or Remove.
    ''' </summary>
    Public Sub NotifyDaysUpdated()
        RaiseEvent DaysReloaded()
    End Sub
    Public Sub Add(ByVal newDay As CFXDay)
        SyncLock mLock
            ' A copy is stored, so later changes to the caller's object do not reach the table; an
            ' existing record with the same key is replaced.
            Dim storedDay As New CFXDay(newDay)
            storedDay.Stored = True
            mDays.Item(DayKey(newDay.Day, newDay.Currency)) = storedDay
            IndexDay(storedDay)
        End SyncLock
    End Sub
    Public Sub Remove(ByVal Day As Date, ByVal Currency As String)
        SyncLock mLock
            ' Removes the record from both the keyed collection and the index; a missing currency
            ' or date is ignored.
            mDays.Remove(DayKey(Day, Currency))
            Dim days As DayIndex = Nothing
            If Not mIndex.TryGetValue(Currency.ToUpper, days) Then
            Else
                If days.ContainsKey(Day.Date) Then
                    days.Remove(Day.Date)
                Else
                End If
            End If
        End SyncLock
    End Sub
    Private Function DayKey(ByVal record As Date, ByVal CurrencyOne As String) As String
        ' Upper-cased currency followed by year and two-digit month and day, e.g. the version
        ' record gives "CFXDAYS19000101".
        Return CurrencyOne.ToUpper & record.Year & record.Month.ToString("00") & record.Day.ToString("00")
    End Function
    ''' <summary>
    ''' Each change event reloads the whole archive; a failed read keeps the current table because
    ''' initial is False.
    ''' </summary>
    Private Sub Watcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        ReloadDaysList(False)
    End Sub
    Private Sub Watcher_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
        ReloadDaysList(False)
    End Sub
    Private Sub Watcher_Deleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
    End Sub
    Private Sub Watcher_Disposed(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub Watcher_Error(ByVal sender As Object, ByVal e As System.IO.ErrorEventArgs)
    End Sub
    Private Sub Watcher_Renamed(ByVal sender As Object, ByVal e As System.IO.RenamedEventArgs)
        ReloadDaysList(False)
    End Sub
    Private mDisposed As Boolean = False
    ''' <summary>
    ''' Only the watchers need releasing; mDisposed makes repeated calls harmless.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not mDisposed Then
            If disposing Then
                StopWatcher(mDataWatcher)
                StopWatcher(mAppWatcher)
            End If
        End If
        mDisposed = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
