' Stand-in for ADO (ADODB), which is COM and can't run here: only the members that SaveTR and its
' callers use, running the real SQL on PostgreSQL through Npgsql.
Imports Npgsql

Public Class Connection
    Friend Conn As NpgsqlConnection

    Public Sub Open(ByVal ConnectionString As String)
        Conn = New NpgsqlConnection(ConnectionString)
        Conn.Open()
    End Sub

    Public Sub Close()
        Conn.Close()
    End Sub
End Class

Public Class Field
    Public ReadOnly Value As Object

    Friend Sub New(ByVal fieldValue As Object)
        Value = fieldValue
    End Sub
End Class

Public Class Recordset
    Public ActiveConnection As Connection
    Private Names As String()
    Private Rows As List(Of Object())
    Private Position As Integer

    'reads every row at once, so that the connection is free for the next command
    Public Sub Open(ByVal Source As String)
        Using cmd As New NpgsqlCommand(Source, ActiveConnection.Conn), reader = cmd.ExecuteReader()
            ReDim Names(reader.FieldCount - 1)
            For i = 0 To reader.FieldCount - 1
                Names(i) = reader.GetName(i)
            Next
            Rows = New List(Of Object())
            While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                Rows.Add(values)
            End While
        End Using
        Position = 0
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return Position >= Rows.Count
        End Get
    End Property

    Public Sub MoveNext()
        Position += 1
    End Sub

    Public Sub Close()
        Rows = Nothing
    End Sub

    'by position, or by name without regard to case, as in ADO
    Public ReadOnly Property Fields(ByVal Index As Object) As Field
        Get
            Dim column As Integer
            If TypeOf Index Is String Then
                column = Array.FindIndex(Names, Function(name) String.Equals(name, Index, StringComparison.OrdinalIgnoreCase))
            Else
                column = Index
            End If
            Return New Field(Rows(Position)(column))
        End Get
    End Property

    'the rows from the current one on, as values(field, row)
    Public Function GetRows() As Object(,)
        Dim values(Names.Length - 1, Rows.Count - Position - 1) As Object
        For row = Position To Rows.Count - 1
            For field = 0 To Names.Length - 1
                values(field, row - Position) = Rows(row)(field)
            Next
        Next
        Position = Rows.Count
        Return values
    End Function
End Class
