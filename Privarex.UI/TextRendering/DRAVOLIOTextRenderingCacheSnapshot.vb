' Holds fixed counts of entries, hits and misses for three text-rendering caches: the HarfBuzz
' draw cache, the system-fallback bitmap cache and the system-fallback measure cache. All values
' are set once in the constructor, so a snapshot does not follow later cache activity.
Namespace TextRendering
Friend NotInheritable Class DRAVOLIOTextRenderingCacheSnapshot

    ''' <summary>
    ''' Negative arguments are clamped to zero, so every property is at least 0; e.g. a hits value
    ''' of -3 reads back as 0. The nine arguments are positional, in the order entries, hits, misses
    ''' for each cache, so swapping two of them still compiles.
    ''' </summary>
    Friend Sub New(harfBuzzDrawCacheEntries As Integer,
                   harfBuzzDrawCacheHits As Integer,
                   harfBuzzDrawCacheMisses As Integer,
                   systemFallbackBitmapCacheEntries As Integer,
                   systemFallbackBitmapCacheHits As Integer,
                   systemFallbackBitmapCacheMisses As Integer,
                   systemFallbackMeasureCacheEntries As Integer,
                   systemFallbackMeasureCacheHits As Integer,
                   systemFallbackMeasureCacheMisses As Integer)
        _HarfBuzzDrawCacheEntries = Math.Max(0, harfBuzzDrawCacheEntries)
        _HarfBuzzDrawCacheHits = Math.Max(0, harfBuzzDrawCacheHits)
        _HarfBuzzDrawCacheMisses = Math.Max(0, harfBuzzDrawCacheMisses)
        _SystemFallbackBitmapCacheEntries = Math.Max(0, systemFallbackBitmapCacheEntries)
        _SystemFallbackBitmapCacheHits = Math.Max(0, systemFallbackBitmapCacheHits)
        _SystemFallbackBitmapCacheMisses = Math.Max(0, systemFallbackBitmapCacheMisses)
        _SystemFallbackMeasureCacheEntries = Math.Max(0, systemFallbackMeasureCacheEntries)
        _SystemFallbackMeasureCacheHits = Math.Max(0, systemFallbackMeasureCacheHits)
        _SystemFallbackMeasureCacheMisses = Math.Max(0, systemFallbackMeasureCacheMisses)
    End Sub

    ''' <summary>
    ''' These are auto-implemented ReadOnly properties; the constructor writes their
    ''' underscore-prefixed backing fields directly, the only place they can be set.
    ''' </summary>
    Friend ReadOnly Property HarfBuzzDrawCacheEntries As Integer

    Friend ReadOnly Property HarfBuzzDrawCacheHits As Integer

    Friend ReadOnly Property HarfBuzzDrawCacheMisses As Integer

    Friend ReadOnly Property SystemFallbackBitmapCacheEntries As Integer

    Friend ReadOnly Property SystemFallbackBitmapCacheHits As Integer

    Friend ReadOnly Property SystemFallbackBitmapCacheMisses As Integer

    Friend ReadOnly Property SystemFallbackMeasureCacheEntries As Integer

    Friend ReadOnly Property SystemFallbackMeasureCacheHits As Integer

    Friend ReadOnly Property SystemFallbackMeasureCacheMisses As Integer
End Class
End Namespace
