' Two case-insensitive substring filters implement IFilter. SimpleFilter splits on spaces and
' accepts text that contains any one term, or returns a preset result when it has no terms.
' ComplexFilter splits on " and " into groups and splits each group on " or ". It accepts text
' only when every group finds a term, so an empty filter accepts everything.
Option Strict On
Option Explicit On

Public Class SimpleFilter
    Implements IFilter

    Private filterStrings() As String
    Private defaultResult As Boolean

    ''' <summary>
    ''' Clear runs first, so filterStrings is an empty array rather than Nothing before any Matches
    ''' call.
    ''' </summary>
    Public Sub New(defaultResult As Boolean)
        Clear()
        Me.defaultResult = defaultResult
    End Sub

    Public Sub [Set](filterString As String) Implements IFilter.[Set]
        ' Repeated spaces leave no empty terms: "Foo  bar" gives {"foo","bar"}, and an all-space
        ' string gives no terms.
        filterStrings = filterString.ToLower.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
    End Sub

    Public Function Matches(text As String) As Boolean Implements IFilter.Matches
        ' With no terms, the text is never examined.
        If filterStrings.Length > 0 Then
            text = text.ToLower
            For Each f As String In filterStrings
                If text.Contains(f) Then Return True
            Next
            'kein filter gefunden
            Return False
        Else
            Return defaultResult

        End If
    End Function

    Public Sub Clear() Implements IFilter.Clear
        filterStrings = {}
    End Sub
End Class

Public Class ComplexFilter
    Implements IFilter

    Private Class OrConditions
        Private conditions As New List(Of String)
        Public Sub Add(filter As String)
            conditions.Add(filter)
        End Sub

        Public Function Matches(text As String) As Boolean
            For Each cond As String In conditions
                If text.Contains(cond) Then Return True 'alles or
            Next
            'keine condition hat gestimmt
            Return False
        End Function
    End Class

    Private CurrentFilterString As String

    Private orConditions_lp As New List(Of OrConditions)

    Public Sub [Set](filterString As String) Implements IFilter.[Set]
        ' Parsing is skipped when the input equals the stored string, which is already lowered.
        If filterString <> Me.CurrentFilterString Then
            filterString = filterString.ToLower

            orConditions_lp = New List(Of OrConditions)
            ' Terms keep their inner spaces, so "red car and blue or green" gives the groups {"red
            ' car"} and {"blue","green"}.
            Dim andConditions As String() = filterString.Split(New String() {" and "}, StringSplitOptions.RemoveEmptyEntries)
            For Each andCondition As String In andConditions
                Dim newConds As New OrConditions
                Dim orParts As String() = andCondition.Split(New String() {" or "}, StringSplitOptions.RemoveEmptyEntries)
                For Each orCondition As String In orParts
                    newConds.Add(orCondition)
                Next
                orConditions_lp.Add(newConds)
            Next
            Me.CurrentFilterString = filterString
        End If

    End Sub

    Public Sub Clear() Implements IFilter.Clear
        [Set]("")
    End Sub

    ''' <summary>
    ''' For "a and b or c", the text "x a c" passes because the first group finds "a" and the second
    ''' finds "c".
    ''' </summary>
    Public Function Matches(text As String) As Boolean Implements IFilter.Matches
        text = text.ToLower

        For Each cond As OrConditions In Me.orConditions_lp
            If Not cond.Matches(text) Then Return False 'jede and-condition muss stimmen
        Next
        Return True
    End Function
End Class
