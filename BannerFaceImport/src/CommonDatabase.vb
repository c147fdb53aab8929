''' <summary>
''' Connection strings and value helpers for the SQL Server databases.
''' </summary>
Module CommonDatabase

    ''' <summary>
    ''' Windows sign-in. Data Source comes last, so a Server setting such as
    ''' "host,port;Integrated Security=False;User ID=name" can add or override keywords.
    ''' </summary>
    Public Function GetCnString(Server As String, Database As String) As String
        Return "Initial Catalog=" & Database & ";Integrated Security=True;Data Source=" & Server
    End Function

    ''' <summary>
    ''' Doubles single quotes for a T-SQL string literal.
    ''' </summary>
    Public Function EscapeSQL(Value As String) As String
        Return Replace(Value, "'", "''")
    End Function

    Public Function SafeInt(Value As Object) As Integer
        If Value Is Nothing OrElse IsDBNull(Value) Then Return 0
        Return CInt(Value)
    End Function

    Public Function SafeNull(Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        Return CStr(Value)
    End Function

End Module
