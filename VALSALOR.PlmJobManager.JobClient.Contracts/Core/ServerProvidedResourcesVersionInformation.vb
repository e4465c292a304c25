' Holds a nullable current version timestamp together with the earlier timestamps, which are kept
' in ascending order in a read-only list.
Namespace Core
    ''' <summary>
    ''' Zeit
    ''' </summary>
    Public Class ServerProvidedResourcesVersionInformation
        Private _CurrentTimestamp As Nullable(Of Date)
        Private _PreviousTimestamps As IReadOnlyCollection(Of Date)

        ''' <summary>
        ''' .cto
        ''' CurrentTimestamp Zeit von current
        ''' previousTimestamps dir Zeiten
        ''' </summary>
        Public Sub New(currentTimestamp As Nullable(Of Date), previousTimestamps As IEnumerable(Of Date))
            _CurrentTimestamp = currentTimestamp
            ' OrderBy followed by ToList copies the input into a new list sorted oldest first, so
            ' t3, t1, t2 becomes t1, t2, t3. Duplicates are kept, and later changes to the source
            ' do not show through. A Nothing argument throws.
            _PreviousTimestamps = previousTimestamps.OrderBy(Function(x) x).ToList.AsReadOnly
        End Sub

        Public ReadOnly Property CurrentTimestamp As Nullable(Of Date)
            Get
                Return _CurrentTimestamp
            End Get
        End Property

        Public ReadOnly Property PreviousTimestamps As IReadOnlyCollection(Of Date)
            Get
                Return _PreviousTimestamps
            End Get
        End Property

    End Class
End Namespace
