<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A CustomerSubRepository joined as a caller joins it, on a fresh database made from schema.sql.
''' Every row is of company 1.
''' </summary>
Public MustInherit Class RepositoryTest
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own in-memory database,
    ''' which is gone when Dispose closes cnn.
    ''' </summary>
    Protected ReadOnly cnn As New OracleConnection("Data Source=:memory:")
    Protected ReadOnly commDB As clsCommDB.mclsCommDB
    Protected ReadOnly repo As New CustomerSubRepository
    ''' <summary>
    ''' mclsCommDB appends to this same file for every test, which is why parallel runs are switched
    ''' off for the assembly.
    ''' </summary>
    Private ReadOnly logPath As String = IO.Path.Combine(AppContext.BaseDirectory, "clsCommDB.log")
    Private ReadOnly logStart As Long

    Protected Sub New()
        cnn.Open()
        Exec(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")))
        commDB = New clsCommDB.mclsCommDB With {.mcnnMate = cnn}
        repo.mobjcommDB = commDB
        ' The length before the test lets NewLog read only what this test appended, and it is 0
        ' when no log exists yet.
        logStart = If(IO.File.Exists(logPath), New IO.FileInfo(logPath).Length, 0)
    End Sub

    ''' <summary>
    ''' The values bind as p0, p1 and so on in order, matching the :p0, :p1 names the SQL uses.
    ''' </summary>
    Private Function Command(sql As String, values() As Object) As OracleCommand
        Command = New OracleCommand With {.CommandText = sql, .Connection = cnn}
        For i As Integer = 0 To values.Length - 1
            Command.Parameters.Add("p" & i, values(i))
        Next
    End Function

    Protected Sub Exec(sql As String, ParamArray values() As Object)
        Command(sql, values).ExecuteNonQuery()
    End Sub

    ''' <summary>Column V of the first row, or Nothing when there is none.</summary>
    Protected Function Query(sql As String, ParamArray values() As Object) As Object
        Dim reader As OracleDataReader = Command(sql, values).ExecuteReader()
        Query = If(reader.Read(), reader.Item("V"), Nothing)
        reader.Close()
    End Function

    Protected Function Field(column As String, ccd As Long, main As Integer, subCd As Integer) As Object
        ' column is pasted into the SQL, so it must be a column name, while the key values are
        ' bound.
        Return Query("SELECT " & column & " AS V FROM KMFSUB WHERE KAISYA = 1 AND CCD = :p0 AND MAIN = :p1 AND SUB = :p2", ccd, main, subCd)
    End Function

    Protected Function RowCount(ccd As Long) As Long
        ' The count spans every company and comes back as the Long the reader gives.
        Return Query("SELECT COUNT(*) AS V FROM KMFSUB WHERE CCD = :p0", ccd)
    End Function

    Protected Sub Seed(ccd As Long, main As Integer, subCd As Integer, nm As String, value1 As Decimal, Optional deldate As Integer = 0)
        ' VALUE2 0, TNMTNO 0 and PGMID SEED are fixed here, so tests can tell them from what the
        ' repository writes.
        Exec("INSERT INTO KMFSUB (KAISYA, CCD, MAIN, SUB, NM, VALUE1, VALUE2, DELDATE, TNMTNO, PGMID) VALUES (1, :p0, :p1, :p2, :p3, :p4, 0, :p5, 0, 'SEED')", ccd, main, subCd, nm, value1, deldate)
    End Sub

    ''' <summary>Puts the keys and the given values into mudtData(0).</summary>
    Protected Sub Fill(ccd As Long, main As Integer, subCd As Integer, nm As String, value1 As Decimal)
        With repo.mudtData(0)
            .Company = 1
            .lngCCD = ccd
            .intMAIN = main
            .intSUB = subCd
            .strNM = nm
            .decVALUE1 = value1
        End With
    End Sub

    ''' <summary>What the log got since the test began.</summary>
    Protected Function NewLog() As String
        ' FileMode.Open needs the log to exist, so NewLog suits tests that have already logged.
        Using stream As New IO.FileStream(logPath, IO.FileMode.Open, IO.FileAccess.Read)
            stream.Seek(logStart, IO.SeekOrigin.Begin)
            Return New IO.StreamReader(stream).ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Today has the same yyyyMMdd integer form as mintSYSDATE.
    ''' </summary>
    Protected Shared Function Today() As Integer
        Return CInt(Now.ToString("yyyyMMdd"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        cnn.Close()
    End Sub

End Class
