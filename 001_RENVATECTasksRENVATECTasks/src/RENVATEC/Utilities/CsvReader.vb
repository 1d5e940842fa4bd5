Imports System.IO
Imports System.Text

Namespace Global.RENVATEC.Utilities
    ''' <summary>
    ''' Reads comma-separated rows, one line a row; a field in double quotes may hold commas and
    ''' doubled quotes. hasHeaders skips the first row; missingFieldsEmpty makes GetItem answer ""
    ''' for a field the row lacks (else it throws).
    ''' </summary>
    Public Class CsvReader
        Implements IDisposable

        Private ReadOnly _reader As StreamReader
        Private ReadOnly _missingFieldsEmpty As Boolean
        ''' <summary>
        ''' This holds the current row's fields and is refilled by each ReadNextRow.
        ''' </summary>
        Private ReadOnly _fields As New List(Of String)

        Public Sub New(ByVal stream As Stream, Optional ByVal hasHeaders As Boolean = False, Optional ByVal missingFieldsEmpty As Boolean = False)
            _reader = New StreamReader(stream)
            _missingFieldsEmpty = missingFieldsEmpty
            ' The header row is read and dropped, so the caller's first ReadNextRow returns the
            ' first data row.
            If hasHeaders Then ReadNextRow()
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _fields.Count
            End Get
        End Property

        Public Function ReadNextRow() As Boolean
            Dim line = _reader.ReadLine()
            ' The list is cleared before the end-of-input check, so after the last row FieldCount
            ' is 0.
            _fields.Clear()
            If line Is Nothing Then Return False
            Dim field As New StringBuilder
            Dim quoted = False
            For i = 0 To line.Length - 1
                Dim c = line(i)
                ' Inside quotes, a doubled quote adds one quote and skips the second. For example,
                ' "a""b" gives a"b.
                If c = """"c AndAlso quoted AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                    field.Append(c)
                    i += 1
                ElseIf c = """"c Then
                    ' A single quote only switches quoting on or off and is not kept, even in the
                    ' middle of a field.
                    quoted = Not quoted
                ElseIf c = ","c AndAlso Not quoted Then
                    _fields.Add(field.ToString())
                    field.Clear()
                Else
                    field.Append(c)
                End If
            Next
            ' The last field is added after the loop. So an empty line gives one empty field, and
            ' "a," gives two fields.
            _fields.Add(field.ToString())
            Return True
        End Function

        Public Function GetItem(ByVal index As Integer) As String
            ' Without missingFieldsEmpty, an index past the row throws from the list. A negative
            ' index throws either way.
            If index >= _fields.Count AndAlso _missingFieldsEmpty Then Return String.Empty
            Return _fields(index)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _reader.Dispose()
        End Sub
    End Class
End Namespace
