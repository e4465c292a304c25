' Log records are held in a list that saves to XML or plain text and reloads from XML through the
' JF_Tools helpers. Save picks the format from the file extension, ignoring case. The text form
' writes each record's ToString on its own line, and only XML is read back here.
Imports VALSALOR.Tools

<Serializable>
Public Class RawLogItems_cls
    Inherits List(Of RawLogItem_cls)


    Public Sub Save(SaveFileDPNE As String)
        ' A name such as "log.txt" falls through to the text format.
        If SaveFileDPNE.ToLower.EndsWith(".xml") Then
            SaveToXml(SaveFileDPNE)
        Else
            SaveToText(SaveFileDPNE)
        End If
    End Sub

    Private Sub SaveToXml(XmlFileDPNE As String)
        Dim FileContent As String = VALSALOR.Tools.JF_Tools.ObjectToXml(Of RawLogItems_cls)(Me)
        IO.File.WriteAllText(XmlFileDPNE, FileContent)
    End Sub

    Private Sub SaveToText(TextFileDPNE As String)
        Dim sb As New Text.StringBuilder
        For Each o As RawLogItem_cls In Me
            sb.AppendLine(o.ToString)
        Next
        IO.File.WriteAllText(TextFileDPNE, sb.ToString)
    End Sub

    Public Shared Function LoadFromXML(XmlFileDPNE As String) As RawLogItems_cls
        Dim FileContent As String = IO.File.ReadAllText(XmlFileDPNE)
        Return VALSALOR.Tools.JF_Tools.ObjectFromXml(Of RawLogItems_cls)(FileContent)
    End Function

End Class

<Serializable>
Public Class RawLogItem_cls
    Public ID As String
    Public Timestamp As String
    Public level As String
    Public threadId As String
    Public thread As String
    Public message As String
    Public exception As String
    Public callsite As String


    Public Sub New()

    End Sub

    Public Sub New(ID As String, Timestamp As String, level As String, threadId As String, thread As String, message As String, exception As String, callsite As String)
        Me.ID = ID
        Me.Timestamp = Timestamp
        Me.level = level
        Me.threadId = threadId
        Me.thread = thread
        Me.message = message
        Me.exception = exception
        Me.callsite = callsite
    End Sub

    ''' <summary>
    ''' ID, Timestamp, level, thread and callsite are right-aligned to widths of 4, 12, 8, 8 and 20,
    ''' each followed by a space. The message therefore starts after 57 characters unless a value is
    ''' too long, since PadLeft never shortens. threadId is not printed.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder
        sb.Append(Me.ID.PadLeft(4)).Append(" "c)
        sb.Append(Me.Timestamp.PadLeft(12)).Append(" "c)
        sb.Append(Me.level.PadLeft(8)).Append(" "c)
        sb.Append(Me.thread.PadLeft(8)).Append(" "c)
        sb.Append(Me.callsite.PadLeft(20)).Append(" "c)
        sb.Append(Me.message).Append(" "c)
        ' Exception text is split on CRLF or LF, dropping blank lines. Each piece follows 47
        ' spaces and "EXCEPTION " with no line break, so the record stays on one line. Any field
        ' used here that is Nothing throws.
        Dim exceptions As String() = Me.exception.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each ex As String In exceptions
            sb.Append(" "c, 47).Append("EXCEPTION ").Append(ex)
        Next
        Return sb.ToString
    End Function


End Class
