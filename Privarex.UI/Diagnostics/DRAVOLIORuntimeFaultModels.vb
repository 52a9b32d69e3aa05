' Defines the immutable data passed through the fault channel and the settings snapshots around
' it. Fault records normalize their inputs on construction, so readers never see null strings,
' negative line numbers or an occurrence count below 1. The retention snapshot carries the
' channel's counters and eviction tallies at one moment, while the event args wrap a single record
' for FaultRecorded subscribers. The strictness snapshot and strict-mode scope read and change
' DRAVOLIOExceptionSilencer settings, and the scope restores the captured settings when disposed.
Imports System.Collections.Generic
Imports System.Globalization

Namespace Diagnostics
''' <summary>
''' Represents one published fault. All fields are read-only and set once in the constructor, so a
''' record can be shared between the recent-fault window, snapshots and subscribers.
''' </summary>
Friend NotInheritable Class DRAVOLIORuntimeFaultRecord
    Private ReadOnly _timestampUtc As DateTimeOffset
    Private ReadOnly _severity As DRAVOLIOExceptionSeverity
    Private ReadOnly _category As DRAVOLIOExceptionHandlingCategory
    Private ReadOnly _context As String
    Private ReadOnly _sourceFile As String
    Private ReadOnly _sourceLine As Integer
    Private ReadOnly _exceptionTypeName As String
    Private ReadOnly _message As String
    Private ReadOnly _occurrenceCount As Integer
    Private ReadOnly _isFirstOccurrence As Boolean

    ''' <summary>
    ''' Null strings become empty, a sourceLine below 0 becomes 0, and an occurrenceCount below 1
    ''' becomes 1, so a count of 0 is stored as 1. isFirstOccurrence is kept as given and is not
    ''' derived from the count.
    ''' </summary>
    Friend Sub New(ByVal timestampUtc As DateTimeOffset, ByVal severity As DRAVOLIOExceptionSeverity, ByVal category As DRAVOLIOExceptionHandlingCategory, ByVal context As String, ByVal sourceFile As String, ByVal sourceLine As Integer, ByVal exceptionTypeName As String, ByVal message As String, ByVal occurrenceCount As Integer, ByVal isFirstOccurrence As Boolean)
        _timestampUtc = timestampUtc
        _severity = severity
        _category = category
        _context = If(context, String.Empty)
        _sourceFile = If(sourceFile, String.Empty)
        _sourceLine = Math.Max(0, sourceLine)
        _exceptionTypeName = If(exceptionTypeName, String.Empty)
        _message = If(message, String.Empty)
        _occurrenceCount = Math.Max(1, occurrenceCount)
        _isFirstOccurrence = isFirstOccurrence
    End Sub

    Friend ReadOnly Property TimestampUtc() As DateTimeOffset
        Get
            Return _timestampUtc
        End Get
    End Property

    Friend ReadOnly Property Severity() As DRAVOLIOExceptionSeverity
        Get
            Return _severity
        End Get
    End Property

    Friend ReadOnly Property Category() As DRAVOLIOExceptionHandlingCategory
        Get
            Return _category
        End Get
    End Property

    Friend ReadOnly Property Context() As String
        Get
            Return _context
        End Get
    End Property

    Friend ReadOnly Property SourceFile() As String
        Get
            Return _sourceFile
        End Get
    End Property

    Friend ReadOnly Property SourceLine() As Integer
        Get
            Return _sourceLine
        End Get
    End Property

    Friend ReadOnly Property ExceptionTypeName() As String
        Get
            Return _exceptionTypeName
        End Get
    End Property

    Friend ReadOnly Property Message() As String
        Get
            Return _message
        End Get
    End Property

    Friend ReadOnly Property OccurrenceCount() As Integer
        Get
            Return _occurrenceCount
        End Get
    End Property

    Friend ReadOnly Property IsFirstOccurrence() As Boolean
        Get
            Return _isFirstOccurrence
        End Get
    End Property

    ''' <summary>
    ''' Produces one line shaped as "timestamp severity/category context @ file:line #count -&gt;
    ''' type: message". The timestamp uses the round-trip "o" format, numbers use invariant culture,
    ''' and empty fields leave their separators in place.
    ''' </summary>
    Friend Function ToDiagnosticLine() As String
        Return TimestampUtc.ToString("o", CultureInfo.InvariantCulture) & " " & _
               Severity.ToString() & "/" & Category.ToString() & " " & _
               Context & " @ " & SourceFile & ":" & SourceLine.ToString(CultureInfo.InvariantCulture) & " #" & OccurrenceCount.ToString(CultureInfo.InvariantCulture) & " -> " & _
               ExceptionTypeName & ": " & Message
    End Function
End Class

''' <summary>
''' Point-in-time view of the channel's retention counters. The constructor clamps counts to
''' non-negative values and the window limit to at least 1.
''' </summary>
Friend NotInheritable Class DRAVOLIORuntimeFaultRetentionSnapshot
    Private _PublishedFaultCount As Long
    Private _RetainedFaultCount As Integer
    Private _EvictedRecentFaultCount As Long
    Private _RecentWindowLimit As Integer
    Private _EvictedSeverityCounts As IReadOnlyDictionary(Of String, Long)
    Private _EvictedCategoryCounts As IReadOnlyDictionary(Of String, Long)
    Private _LastEvictedContext As String

    Friend Sub New(ByVal publishedFaultCount As Long, ByVal retainedFaultCount As Integer, ByVal evictedRecentFaultCount As Long, ByVal recentWindowLimit As Integer, ByVal evictedSeverityCounts As IReadOnlyDictionary(Of String, Long), ByVal evictedCategoryCounts As IReadOnlyDictionary(Of String, Long), ByVal lastEvictedContext As String)
        _PublishedFaultCount = Math.Max(0, publishedFaultCount)
        _RetainedFaultCount = Math.Max(0, retainedFaultCount)
        _EvictedRecentFaultCount = Math.Max(0, evictedRecentFaultCount)
        _RecentWindowLimit = Math.Max(1, recentWindowLimit)
        ' A null dictionary is replaced with an empty ordinal one, so callers can enumerate the
        ' counts without null checks. Non-null dictionaries are stored as given, and the channel
        ' passes fresh copies.
        If evictedSeverityCounts Is Nothing Then
            _EvictedSeverityCounts = New Dictionary(Of String, Long)(StringComparer.Ordinal)
        Else
            _EvictedSeverityCounts = evictedSeverityCounts
        End If
        If evictedCategoryCounts Is Nothing Then
            _EvictedCategoryCounts = New Dictionary(Of String, Long)(StringComparer.Ordinal)
        Else
            _EvictedCategoryCounts = evictedCategoryCounts
        End If
        _LastEvictedContext = If(lastEvictedContext, String.Empty)
    End Sub

    Friend ReadOnly Property PublishedFaultCount() As Long
        Get
            Return _PublishedFaultCount
        End Get
    End Property

    Friend ReadOnly Property RetainedFaultCount() As Integer
        Get
            Return _RetainedFaultCount
        End Get
    End Property

    Friend ReadOnly Property EvictedRecentFaultCount() As Long
        Get
            Return _EvictedRecentFaultCount
        End Get
    End Property

    Friend ReadOnly Property RecentWindowLimit() As Integer
        Get
            Return _RecentWindowLimit
        End Get
    End Property

    Friend ReadOnly Property EvictedSeverityCounts() As IReadOnlyDictionary(Of String, Long)
        Get
            Return _EvictedSeverityCounts
        End Get
    End Property

    Friend ReadOnly Property EvictedCategoryCounts() As IReadOnlyDictionary(Of String, Long)
        Get
            Return _EvictedCategoryCounts
        End Get
    End Property

    Friend ReadOnly Property LastEvictedContext() As String
        Get
            Return _LastEvictedContext
        End Get
    End Property

    ''' <summary>
    ''' True once at least one record has been pushed out of the recent window.
    ''' </summary>
    Friend ReadOnly Property HasRetentionOverflow() As Boolean
        Get
            Return EvictedRecentFaultCount > 0
        End Get
    End Property

    ''' <summary>
    ''' This also requires the published total to be at least the retained count. With 300 published
    ''' and 256 retained after 44 evictions, the result is True.
    ''' </summary>
    Friend ReadOnly Property LostRecentFaultsSummarized() As Boolean
        Get
            Return HasRetentionOverflow AndAlso PublishedFaultCount >= RetainedFaultCount
        End Get
    End Property
End Class

''' <summary>
''' Holds a log rotation policy. The constructor turns a null file name or pattern into an empty
''' string, raises MaxLogBytes to at least 1, and raises MaxArchiveCount to at least 0.
''' </summary>
Friend NotInheritable Class DRAVOLIOReleaseDiagnosticsLoggingPolicySnapshot
    Private _LogFileName As String
    Private _MaxLogBytes As Long
    Private _MaxArchiveCount As Integer
    Private _ArchiveNamePattern As String

    Friend Sub New(ByVal logFileName As String, ByVal maxLogBytes As Long, ByVal maxArchiveCount As Integer, ByVal archiveNamePattern As String)
        _LogFileName = If(logFileName, String.Empty)
        _MaxLogBytes = Math.Max(1, maxLogBytes)
        _MaxArchiveCount = Math.Max(0, maxArchiveCount)
        _ArchiveNamePattern = If(archiveNamePattern, String.Empty)
    End Sub

    Friend ReadOnly Property LogFileName() As String
        Get
            Return _LogFileName
        End Get
    End Property

    Friend ReadOnly Property MaxLogBytes() As Long
        Get
            Return _MaxLogBytes
        End Get
    End Property

    Friend ReadOnly Property MaxArchiveCount() As Integer
        Get
            Return _MaxArchiveCount
        End Get
    End Property

    Friend ReadOnly Property ArchiveNamePattern() As String
        Get
            Return _ArchiveNamePattern
        End Get
    End Property

    ''' <summary>
    ''' Because MaxLogBytes is clamped to at least 1, the result depends on a non-empty file name
    ''' and at least one archive, so an archive count of 0 means there is no rotation policy.
    ''' </summary>
    Friend ReadOnly Property HasRotationPolicy() As Boolean
        Get
            Return LogFileName.Length > 0 AndAlso MaxLogBytes > 0 AndAlso MaxArchiveCount > 0
        End Get
    End Property
End Class

''' <summary>
''' Wraps one record for FaultRecorded handlers.
''' </summary>
Friend NotInheritable Class DRAVOLIORuntimeFaultEventArgs
    Inherits EventArgs

    Private ReadOnly _record As DRAVOLIORuntimeFaultRecord

    Friend Sub New(ByVal record As DRAVOLIORuntimeFaultRecord)
        ' A null record is rejected here, but the channel drops null records before raising the
        ' event, so it never builds args from null.
        If record Is Nothing Then
            Throw New ArgumentNullException(NameOf(record))
        End If

        _record = record
    End Sub

    Friend ReadOnly Property Record() As DRAVOLIORuntimeFaultRecord
        Get
            Return _record
        End Get
    End Property
End Class

''' <summary>
''' Immutable copy of the exception-handling strictness flags, obtained from
''' DRAVOLIOExceptionSilencer through FromCurrent.
''' </summary>
Friend NotInheritable Class DRAVOLIORuntimeFaultStrictnessSnapshot
    Private _ThrowOnAnySwallowedException As Boolean
    Private _ThrowOnLifecycleBreakingException As Boolean
    Private _TraceRepeatedBoundaryExceptions As Boolean
    Private _DiagnosticsDiskLoggingEnabled As Boolean

    Friend Sub New(ByVal throwOnAnySwallowedException As Boolean, ByVal throwOnLifecycleBreakingException As Boolean, ByVal traceRepeatedBoundaryExceptions As Boolean, ByVal diagnosticsDiskLoggingEnabled As Boolean)
        _ThrowOnAnySwallowedException = throwOnAnySwallowedException
        _ThrowOnLifecycleBreakingException = throwOnLifecycleBreakingException
        _TraceRepeatedBoundaryExceptions = traceRepeatedBoundaryExceptions
        _DiagnosticsDiskLoggingEnabled = diagnosticsDiskLoggingEnabled
    End Sub

    Friend ReadOnly Property ThrowOnAnySwallowedException() As Boolean
        Get
            Return _ThrowOnAnySwallowedException
        End Get
    End Property

    Friend ReadOnly Property ThrowOnLifecycleBreakingException() As Boolean
        Get
            Return _ThrowOnLifecycleBreakingException
        End Get
    End Property

    Friend ReadOnly Property TraceRepeatedBoundaryExceptions() As Boolean
        Get
            Return _TraceRepeatedBoundaryExceptions
        End Get
    End Property

    Friend ReadOnly Property DiagnosticsDiskLoggingEnabled() As Boolean
        Get
            Return _DiagnosticsDiskLoggingEnabled
        End Get
    End Property

    ''' <summary>
    ''' Strict mode means either throw flag is set. The trace and disk-logging flags do not count
    ''' toward it.
    ''' </summary>
    Friend ReadOnly Property StrictModeEnabled() As Boolean
        Get
            Return ThrowOnAnySwallowedException OrElse ThrowOnLifecycleBreakingException
        End Get
    End Property

    ''' <summary>
    ''' Both this property and IsReadOnlySnapshot return True regardless of the flags.
    ''' </summary>
    Friend ReadOnly Property IsDeveloperStrictModeAvailable() As Boolean
        Get
            Return True
        End Get
    End Property

    Friend ReadOnly Property IsReadOnlySnapshot() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Delegates to DRAVOLIOExceptionSilencer, so each call reflects the settings at that moment.
    ''' </summary>
    Friend Shared Function FromCurrent() As DRAVOLIORuntimeFaultStrictnessSnapshot
        Return DRAVOLIOExceptionSilencer.CaptureStrictnessSnapshot()
    End Function
End Class

''' <summary>
''' Applies strictness settings for the lifetime of a Using block and puts the earlier settings back
''' on Dispose.
''' </summary>
Friend NotInheritable Class DRAVOLIORuntimeFaultStrictModeScope
    Implements IDisposable

    Private ReadOnly _previousSnapshot As DRAVOLIORuntimeFaultStrictnessSnapshot
    Private _disposed As Boolean

    Friend Sub New(ByVal throwOnAnySwallowedException As Boolean, ByVal throwOnLifecycleBreakingException As Boolean, ByVal traceRepeatedBoundaryExceptions As Boolean)
        ' The current settings must be captured before ConfigureStrictness changes them, or
        ' Dispose would restore the new values. The disk-logging flag is not among the values
        ' passed to ConfigureStrictness.
        _previousSnapshot = DRAVOLIOExceptionSilencer.CaptureStrictnessSnapshot()
        DRAVOLIOExceptionSilencer.ConfigureStrictness(throwOnAnySwallowedException, throwOnLifecycleBreakingException, traceRepeatedBoundaryExceptions)
    End Sub

    Friend ReadOnly Property IsActive() As Boolean
        Get
            Return Not _disposed
        End Get
    End Property

    ''' <summary>
    ''' Reads the live settings rather than the captured previous ones. Inside the scope, it
    ''' therefore reflects the values this scope applied unless something has changed them since.
    ''' </summary>
    Friend Function CreateSnapshot() As DRAVOLIORuntimeFaultStrictnessSnapshot
        Return DRAVOLIORuntimeFaultStrictnessSnapshot.FromCurrent()
    End Function

    ''' <summary>
    ''' Only the first call restores the settings, and later calls return early. Nested scopes
    ''' restore correctly when disposed in reverse order of creation, since each puts back what was
    ''' current when it was created.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If

        _disposed = True
        DRAVOLIOExceptionSilencer.ApplyStrictnessSnapshot(_previousSnapshot)
    End Sub
End Class
End Namespace
