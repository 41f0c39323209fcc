' Stand-in for Oracle's Oracle.DataAccess client and the Oracle database behind it: the SQL runs
' on SQLite through Microsoft.Data.Sqlite. The connection string is SQLite's (Data Source=...).

Namespace Oracle.DataAccess.Client

    Public Class OracleConnection

        Friend ReadOnly mcnnSqlite As SqliteConnection
        ' The transaction begun on this connection and not yet committed or rolled back.
        Friend mtrnOpen As OracleTransaction

        Public Sub New(strConnection As String)
            mcnnSqlite = New SqliteConnection(strConnection)
        End Sub

        Public Sub Open()
            mcnnSqlite.Open()
            ' Oracle's NVL, which SQLite lacks.
            mcnnSqlite.CreateFunction(Of Object, Object, Object)("NVL", Function(a, b) If(a Is Nothing OrElse IsDBNull(a), b, a))
        End Sub

        Public Sub Close()
            mcnnSqlite.Close()
        End Sub

        Public Function BeginTransaction() As OracleTransaction
            mtrnOpen = New OracleTransaction(Me, mcnnSqlite.BeginTransaction())
            Return mtrnOpen
        End Function

    End Class

    Public Class OracleTransaction

        Private ReadOnly mcnnOwner As OracleConnection
        Friend ReadOnly mtrnSqlite As SqliteTransaction

        Friend Sub New(cnnOwner As OracleConnection, trnSqlite As SqliteTransaction)
            mcnnOwner = cnnOwner
            mtrnSqlite = trnSqlite
        End Sub

        Public Sub Commit()
            mtrnSqlite.Commit()
            mcnnOwner.mtrnOpen = Nothing
        End Sub

        Public Sub Rollback()
            mtrnSqlite.Rollback()
            mcnnOwner.mtrnOpen = Nothing
        End Sub

    End Class

    Public Class OracleCommand

        Public Property CommandText As String
        Public Property CommandType As CommandType
        Public Property Connection As OracleConnection
        Public Property Transaction As OracleTransaction
        ''' <summary>
        ''' Each key binds by name to the :name of the same spelling in the SQL, whereas Oracle's
        ''' client binds by position unless BindByName is set.
        ''' </summary>
        Public ReadOnly Property Parameters As New Dictionary(Of String, Object)

        ' Like Oracle's client, the command runs inside its connection's open transaction,
        ' whatever its Transaction property holds.
        Private Function fncSqliteCommand() As SqliteCommand
            Dim cmdSqlite As SqliteCommand = Connection.mcnnSqlite.CreateCommand()
            cmdSqlite.CommandText = CommandText
            If Connection.mtrnOpen IsNot Nothing Then
                cmdSqlite.Transaction = Connection.mtrnOpen.mtrnSqlite
            End If
            For Each prm As KeyValuePair(Of String, Object) In Parameters
                cmdSqlite.Parameters.AddWithValue(prm.Key, prm.Value)
            Next
            Return cmdSqlite
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmdSqlite As SqliteCommand = fncSqliteCommand()
                Return cmdSqlite.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As OracleDataReader
            Return New OracleDataReader(fncSqliteCommand().ExecuteReader())
        End Function

    End Class

    Public Class OracleDataReader

        Private ReadOnly mdrdSqlite As SqliteDataReader

        Friend Sub New(drdSqlite As SqliteDataReader)
            mdrdSqlite = drdSqlite
        End Sub

        Public Function Read() As Boolean
            Return mdrdSqlite.Read()
        End Function

        Default Public ReadOnly Property Item(strName As String) As Object
            Get
                ' Values come back as SQLite gives them, such as Long for an integer column, where
                ' Oracle's client gives Decimal for a NUMBER column.
                Return mdrdSqlite(strName)
            End Get
        End Property

        Public ReadOnly Property HasRows As Boolean
            Get
                Return mdrdSqlite.HasRows
            End Get
        End Property

        Public Sub Close()
            mdrdSqlite.Close()
        End Sub

    End Class

End Namespace
