Option Strict Off
Option Explicit On

''' <summary>Represents an Ringbuffer (aka Circular Buffer)</summary>
Public Class RingBuffer(Of T)

    '-------------------------------------------------------------------------------------
    '- Private
    '-------------------------------------------------------------------------------------

    Private CurrentPosition As Integer
    Private CurrentFill As Integer
    Private BufferSize As Integer
    Private UBound As Integer

    'NOTE: The buffer array is dublicated in size.
    'The last part of the buffer is a copy of the first one.
    Private Buffer() As T


    '-------------------------------------------------------------------------------------
    '- Public
    '-------------------------------------------------------------------------------------

    ''' <summary>Constructor, Initializes the buffer size</summary>
    Public Sub New(ByVal BufferSize As Integer)
        If BufferSize < 1 Then Throw New ArgumentOutOfRangeException("BufferSize", "Must be greater then 0")
        ' Each value is stored twice, at p and at p + BufferSize. Any window of up to BufferSize
        ' items ending at CurrentPosition + BufferSize is therefore contiguous and needs no wrap
        ' check.
        ReDim Buffer(BufferSize * 2 - 1)
        Me.BufferSize = BufferSize
        UBound = BufferSize - 1
        Me.Clear()
    End Sub

    ''' <summary>Clears the ringbuffer</summary>
    Public Sub Clear()
        ' Starting at -1 makes the first Put land at slot 0. Old values stay in the array, but a
        ' fill of 0 hides them from reads.
        CurrentPosition = -1
        CurrentFill = 0
    End Sub

    ''' <summary>Gets the last N Items in the order of entry</summary>
    ''' <param name="count">Number of items</param>
    Public Function GetLastNItems(ByVal Count As Integer) As IEnumerable(Of T)
        Return GetLastNItems(Count, Direction.Forward)
    End Function

    ''' <summary>Gets the last n Items</summary>
    ''' <param name="count">Number of items</param>
    ''' <param name="direction">Return order of entries. Forward = In order of entries, Backward = Reverse order of entries</param>
    ''' <returns>Array of items containing the items in the specified order</returns>
    Public Function GetLastNItems(ByVal Count As Integer, ByVal Direction As Direction) As IEnumerable(Of T)

        Dim l = New List(Of T)
        Dim Position As Integer

        If Count < 0 Then
            Throw New ArgumentOutOfRangeException("Count", "Must be between 1 and BufferSize (" & (UBound + 1).ToString() & ")")
        End If
        ' Count is capped at the capacity and then at the items stored; a count of 0 returns an
        ' empty list.
        If Count > (UBound + 1) Then Count = UBound + 1
        If Count > CurrentFill Then Count = CurrentFill

        For i = 0 To Count - 1
            Select Case Direction
                Case Direction.Forward
                    ' With BufferSize 4, CurrentPosition 1 and Count 3, positions 3, 4 and 5 give
                    ' slot 3 and then the copies of slots 0 and 1, oldest to newest.
                    Position = (CurrentPosition + BufferSize) - (Count - 1) + i
                Case Else
                    ' Reads the same window from CurrentPosition + BufferSize downward, newest
                    ' first.
                    Position = (CurrentPosition + BufferSize) - i
            End Select

            '   Add the item to the items list.
            l.Add(Buffer(Position))
        Next

        Return l

    End Function

    ''' <summary>Puts a new value into the ringbuffer</summary>
    ''' <param name="value">The value to store</param>
    Public Sub Put(ByVal Value As T)

        ' There is no locking here, so concurrent callers must synchronize, as the collector does.
        CurrentPosition += 1
        If CurrentPosition > UBound Then CurrentPosition = 0
        Buffer(CurrentPosition) = Value
        Buffer(CurrentPosition + BufferSize) = Value    'see note
        ' The fill stops at BufferSize; after that each Put overwrites the oldest item.
        If CurrentFill < UBound + 1 Then CurrentFill += 1

    End Sub

End Class
