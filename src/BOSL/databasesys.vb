Namespace Global.BOSL
    Public Module databasesys
        'type names of the database system in use: PostgreSQL takes the standard names
        Public Function SQLDataType(ByVal typeName As String) As String
            Return typeName
        End Function

        'rows(field, row) of sql, as ADO's GetRows gives them; False when sql has no rows
        Public Function ADOGetRows(ByRef RS As ADODB.Recordset, ByVal sql As String, ByRef rows(,) As Object) As Boolean
            RS.Open(sql)
            ADOGetRows = Not RS.EOF
            If ADOGetRows Then
                rows = RS.GetRows()
            End If
            RS.Close()
        End Function
    End Module
End Namespace
