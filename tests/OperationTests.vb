''' <summary>One test for each operation of CustomerSubRepository.</summary>
Public Class OperationTests
    Inherits RepositoryTest

    ''' <summary>
    ''' Clear sets strNM to an empty string, not Nothing, and zeroes the keys, the amount and the
    ''' terminal number.
    ''' </summary>
    <Fact>
    Public Sub Clear_BlanksTheBuffer()
        Fill(5, 2, 3, "name", 7)
        repo.mudtData(0).TerminalNo = 4

        repo.Clear()

        With repo.mudtData(0)
            Assert.Equal(0, .Company)
            Assert.Equal(0, .lngCCD)
            Assert.Equal(0, .intSUB)
            Assert.Equal("", .strNM)
            Assert.Equal(0D, .decVALUE1)
            Assert.Equal(0, .TerminalNo)
        End With
    End Sub

    ''' <summary>
    ''' fncGetData fills the row's columns into mudtData(0) but leaves Company as it was, so the
    ''' buffer keeps 9 though the row is of company 1. NM2, which Seed never sets, reads back as one
    ''' space.
    ''' </summary>
    <Fact>
    Public Sub GetData_ReadsTheRowIntoTheBuffer()
        Seed(10, 2, 3, "Tanaka", 7.5D, 20260101)
        repo.mudtData(0).Company = 9

        Assert.True(repo.fncGetData(1, 10, 2, 3))

        With repo.mudtData(0)
            Assert.Equal(10, .lngCCD)
            Assert.Equal(2, .intMAIN)
            Assert.Equal(3, .intSUB)
            Assert.Equal("Tanaka", .strNM)
            Assert.Equal(" ", .strNM2)
            Assert.Equal(7.5D, .decVALUE1)
            Assert.Equal(20260101, .intDELDATE)
            Assert.Equal(9, .Company)
        End With
    End Sub

    ''' <summary>
    ''' fncInsert stamps SETDATE and KOSDATE with today and KOSTIME with the time. It writes HENDATE
    ''' and DELDATE as 0 whatever the buffer holds, so the DELDATE of 5 is dropped, and it takes
    ''' TNMTNO from the buffer.
    ''' </summary>
    <Fact>
    Public Sub Insert_StoresTheRowWithTodaysDates()
        Fill(20, 2, 1, "O'Brien", 4)
        repo.mudtData(0).intDELDATE = 5
        repo.mudtData(0).TerminalNo = 3
        ' Taken before the call, so that KOSTIME must lie between this time and the time just
        ' after the insert.
        Dim before As Integer = CInt(Now.ToString("HHmmss"))

        Assert.True(repo.fncInsert())

        ' The apostrophe in O'Brien comes back intact.
        Assert.Equal("O'Brien", CStr(Field("NM", 20, 2, 1)))
        Assert.Equal(Today(), CInt(Field("SETDATE", 20, 2, 1)))
        Assert.Equal(Today(), CInt(Field("KOSDATE", 20, 2, 1)))
        Assert.InRange(CInt(Field("KOSTIME", 20, 2, 1)), before, CInt(Now.ToString("HHmmss")))
        Assert.Equal(0, CInt(Field("HENDATE", 20, 2, 1)))
        Assert.Equal(0, CInt(Field("DELDATE", 20, 2, 1)))
        Assert.Equal(3, CInt(Field("TNMTNO", 20, 2, 1)))
        ' The log line puts two spaces between the parts of the key.
        Assert.Contains("CCD=20  MAIN=2  SUB=1 を顧客SUBマスターに新規登録しました。", NewLog())
    End Sub

    ''' <summary>
    ''' fncInsert_No writes in repo.mtrnOracle and leaves the outcome to the caller. The commit
    ''' keeps SUB 1 and the rollback drops SUB 2, so customer 21 ends with one row.
    ''' </summary>
    <Fact>
    Public Sub InsertNo_IsKeptOnlyWhenTheCallerCommits()
        repo.mtrnOracle = cnn.BeginTransaction()
        Fill(21, 2, 1, "kept", 1)
        Assert.True(repo.fncInsert_No())
        repo.mtrnOracle.Commit()

        repo.mtrnOracle = cnn.BeginTransaction()
        Fill(21, 2, 2, "dropped", 1)
        Assert.True(repo.fncInsert_No())
        repo.mtrnOracle.Rollback()

        Assert.Equal("kept", CStr(Field("NM", 21, 2, 1)))
        Assert.Equal(1, RowCount(21))
    End Sub

    ''' <summary>
    ''' With flags, fncUpDate writes only the flagged VALUE1 (9), plus HENDATE, KOSDATE, TNMTNO and
    ''' PGMID, which it writes either way. NM, VALUE2 and DELDATE keep their seeded values.
    ''' </summary>
    <Fact>
    Public Sub UpDate_ChangesOnlyTheFlaggedFields()
        Seed(30, 2, 1, "old", 1, 20250101)
        Fill(30, 2, 1, "new", 9)
        With repo.mudtData(0)
            .decVALUE2 = 8
            .intDELDATE = 7
            .TerminalNo = 5
            .strPGMID = "PGM"
        End With
        ' The array is sized by C_MAX_FIELD and indexed by FieldIndex.
        Dim flags(repo.C_MAX_FIELD) As Boolean
        flags(CustomerSubRepository.FieldIndex.VALUE1) = True

        Assert.True(repo.fncUpDate(flags))

        Assert.Equal("old", CStr(Field("NM", 30, 2, 1)))
        Assert.Equal(9, CInt(Field("VALUE1", 30, 2, 1)))
        Assert.Equal(0, CInt(Field("VALUE2", 30, 2, 1)))
        Assert.Equal(20250101, CInt(Field("DELDATE", 30, 2, 1)))
        Assert.Equal(Today(), CInt(Field("HENDATE", 30, 2, 1)))
        Assert.Equal(Today(), CInt(Field("KOSDATE", 30, 2, 1)))
        Assert.Equal(5, CInt(Field("TNMTNO", 30, 2, 1)))
        Assert.Equal("PGM", CStr(Field("PGMID", 30, 2, 1)))

        ' With no flags, every field of the buffer is written, so NM, VALUE2 and DELDATE now
        ' change as well.
        Assert.True(repo.fncUpDate())

        Assert.Equal("new", CStr(Field("NM", 30, 2, 1)))
        Assert.Equal(8, CInt(Field("VALUE2", 30, 2, 1)))
        Assert.Equal(7, CInt(Field("DELDATE", 30, 2, 1)))
        Assert.Contains("CCD=30  MAIN=2  SUB=1 を顧客SUBマスターに変更登録しました。", NewLog())
    End Sub

    ''' <summary>
    ''' The caller's rollback undoes fncUpDate_No. On commit, only the flagged NM changes, so VALUE1
    ''' stays 1 though the buffer holds 0.
    ''' </summary>
    <Fact>
    Public Sub UpDateNo_IsKeptOnlyWhenTheCallerCommits()
        Seed(31, 2, 1, "old", 1)
        Dim flags(repo.C_MAX_FIELD) As Boolean
        flags(CustomerSubRepository.FieldIndex.Name1) = True

        repo.mtrnOracle = cnn.BeginTransaction()
        Fill(31, 2, 1, "dropped", 0)
        Assert.True(repo.fncUpDate_No(flags))
        repo.mtrnOracle.Rollback()
        Assert.Equal("old", CStr(Field("NM", 31, 2, 1)))

        repo.mtrnOracle = cnn.BeginTransaction()
        Fill(31, 2, 1, "kept", 0)
        Assert.True(repo.fncUpDate_No(flags))
        repo.mtrnOracle.Commit()
        Assert.Equal("kept", CStr(Field("NM", 31, 2, 1)))
        Assert.Equal(1, CInt(Field("VALUE1", 31, 2, 1)))
    End Sub

    ''' <summary>
    ''' The delete matches the full key, so SUB 2 of customer 40 survives.
    ''' </summary>
    <Fact>
    Public Sub Delete_RemovesOnlyThatRow()
        Seed(40, 2, 1, "gone", 0)
        Seed(40, 2, 2, "kept", 0)

        Assert.True(repo.fncDelete(1, 40, 2, 1))

        Assert.Equal(1, RowCount(40))
        Assert.Equal("kept", CStr(Field("NM", 40, 2, 2)))
        Assert.Contains("CCD=40  MAIN=2  SUB=1 を顧客SUBマスターから削除しました。", NewLog())
    End Sub

    ''' <summary>
    ''' Department 100 maps to zone 4 through KMFBUMON, so the line lands in row MAIN 1, SUB 4 of
    ''' customer 50. The first post creates that row with 5, the slip's terminal and the slip's
    ''' program. The second post adds 5 to make 10 instead of adding a row.
    ''' </summary>
    <Fact>
    Public Sub UpdateVALUE1_AddsTheSlipToTheZoneTotal()
        Exec("INSERT INTO KMFBUMON (KAISYA, CD, ZONE) VALUES (1, 100, 4)")
        Dim slip As New clsURTZ.SlipDocument With {.mintKaisya = 1, .mintTNMTNO = 6, .mstrPGMID = "URTZ", .mintM_udt_Max = 1}
        slip.mudtKey.lngCCD = 50
        ReDim slip.mudtM(1)
        slip.mudtM(1).intBUMON = 100
        slip.mudtM(1).decKOSU = 5

        Assert.True(repo.fncUpdateVALUE1(slip, 0))
        Assert.True(repo.fncUpdateVALUE1(slip, 0))

        Assert.Equal(10, CInt(Field("VALUE1", 50, 1, 4)))
        Assert.Equal(6, CInt(Field("TNMTNO", 50, 1, 4)))
        Assert.Equal("URTZ", CStr(Field("PGMID", 50, 1, 4)))
        Assert.Equal(1, RowCount(50))
    End Sub

    ''' <summary>
    ''' Zone rows (MAIN 1) are summed: SUB 2 gets 7 from 60 plus 5 from 61, making 12, and keeps
    ''' 61's name, while SUB 3, found only in 60, arrives with 4. For MAIN 2, 60's SUB 1 brings its
    ''' name and VALUE1 over 61's, yet 61's DELDATE 20250101 remains, and SUB 2 is carried over.
    ''' Customer 62 is left alone.
    ''' </summary>
    <Fact>
    Public Sub ChangeCustomerCode_MovesTheRowsToTheNewCustomer()
        Seed(60, 1, 2, "", 7)
        Seed(60, 1, 3, "", 4)
        Seed(60, 2, 1, "source", 1)
        Seed(60, 2, 2, "only in source", 2)
        Seed(61, 1, 2, "zone", 5)
        Seed(61, 2, 1, "target", 9, 20250101)
        Seed(62, 2, 1, "other", 3)
        repo.mtrnOracle = cnn.BeginTransaction()

        Assert.True(repo.Fnc顧客番号変更(1, 60, 61))
        repo.mtrnOracle.Commit()

        Assert.Equal(0, RowCount(60))
        Assert.Equal(4, RowCount(61))
        Assert.Equal(12, CInt(Field("VALUE1", 61, 1, 2)))
        Assert.Equal("zone", CStr(Field("NM", 61, 1, 2)))
        Assert.Equal(4, CInt(Field("VALUE1", 61, 1, 3)))
        Assert.Equal("source", CStr(Field("NM", 61, 2, 1)))
        Assert.Equal(1, CInt(Field("VALUE1", 61, 2, 1)))
        Assert.Equal(20250101, CInt(Field("DELDATE", 61, 2, 1)))
        Assert.Equal("only in source", CStr(Field("NM", 61, 2, 2)))
        ' No row of 61 keeps any terminal number but the setting's, and the next assert pins that
        ' setting to 1, so a seeded 0 would have shown.
        Assert.Equal(0L, Query("SELECT COUNT(*) AS V FROM KMFSUB WHERE CCD = :p0 AND TNMTNO <> :p1", 61, commDB.Xml初期設定.Xml端末))
        Assert.Equal(1, commDB.Xml初期設定.Xml端末)
        Assert.Equal(1, RowCount(62))

        ' A failed select of the old customer's rows is no empty customer: nothing is deleted.
        Exec("ALTER TABLE KMFSUB DROP COLUMN NM4")
        repo.mtrnOracle = cnn.BeginTransaction()
        Assert.False(repo.Fnc顧客番号変更(1, 62, 63))
        Assert.Equal(1, RowCount(62))
    End Sub

    ''' <summary>
    ''' Fnc消去処理 removes customer 70's zone and other rows alike, inside the transaction the test
    ''' begins and commits, and leaves customer 71 alone.
    ''' </summary>
    <Fact>
    Public Sub Erase_DeletesEveryRowOfTheCustomer()
        Seed(70, 1, 1, "", 1)
        Seed(70, 2, 1, "a", 0)
        Seed(71, 2, 1, "b", 0)
        repo.mtrnOracle = cnn.BeginTransaction()

        Assert.True(repo.Fnc消去処理(1, 70))
        repo.mtrnOracle.Commit()

        Assert.Equal(0, RowCount(70))
        Assert.Equal(1, RowCount(71))
    End Sub

    ''' <summary>
    ''' FncSQL_write_Exec_No runs the SQL as given within repo.mtrnOracle, and the result is read
    ''' after the caller commits.
    ''' </summary>
    <Fact>
    Public Sub WriteNo_WritesInTheCallersTransaction()
        Seed(80, 2, 1, "a", 0)
        repo.mtrnOracle = cnn.BeginTransaction()

        Assert.True(repo.FncSQL_write_Exec_No("UPDATE KMFSUB SET VALUE1 = 3 WHERE CCD = 80"))
        repo.mtrnOracle.Commit()

        Assert.Equal(3, CInt(Field("VALUE1", 80, 2, 1)))
    End Sub

End Class
