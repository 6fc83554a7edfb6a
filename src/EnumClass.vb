Public Class EnumClass
    ''' <summary>
    ''' SQL DML Type
    ''' </summary>
    ''' <remarks></remarks>
    Enum SqlDMLType
        ''' <summary>
        ''' GetSQLTxtReady builds text only for Insert, Update and Delete, so Select gives an
        ''' empty string.
        ''' </summary>
        Insert = 0
        Delete = 1
        Update = 2
        [Select] = 3
    End Enum
End Class
