''' <summary>The error paths of reading and writing.</summary>
Public Class ErrorPathTests
    Inherits RepositoryTest

    ''' <summary>
    ''' A missing row returns False and leaves mudtData(0) as filled. A failed read also returns
    ''' False and logs under clsKMFSUB, and the two spaces after SQL: show that its SQL text begins
    ''' with a space.
    ''' </summary>
    <Fact>
    Public Sub GetData_LeavesTheBufferOnNoRowAndLogsAFailedRead()
        Fill(1, 2, 1, "kept", 3)

        Assert.False(repo.fncGetData(1, 1, 2, 1))
        Assert.Equal("kept", repo.mudtData(0).strNM)

        Exec("DROP TABLE KMFSUB")
        Assert.False(repo.fncGetData(1, 1, 2, 1))
        Assert.Contains("ERROR clsKMFSUB SQL:  SELECT", NewLog())
    End Sub

    ''' <summary>
    ''' A second row with the same key fails, so the first row stays and the failed INSERT is
    ''' logged.
    ''' </summary>
    <Fact>
    Public Sub Insert_OfADuplicateKeyStoresNothingAndLogs()
        Seed(2, 2, 1, "first", 1)
        Fill(2, 2, 1, "second", 2)

        Assert.False(repo.fncInsert())

        Assert.Equal(1, RowCount(2))
        Assert.Equal("first", CStr(Field("NM", 2, 2, 1)))
        Assert.Contains("ERROR clsKMFSUB SQL:  INSERT", NewLog())
    End Sub

    ''' <summary>
    ''' On failure, FncSQL_write_Exec_No rolls back repo.mtrnOracle, so the earlier fncInsert_No of
    ''' customer 3 in the same transaction is lost too.
    ''' </summary>
    <Fact>
    Public Sub WriteNo_FailingRollsBackTheWholeTransactionAndLogs()
        repo.mtrnOracle = cnn.BeginTransaction()
        Fill(3, 2, 1, "earlier write", 1)
        Assert.True(repo.fncInsert_No())

        Assert.False(repo.FncSQL_write_Exec_No("UPDATE NOSUCH SET VALUE1 = 1"))

        Assert.Equal(0, RowCount(3))
        Assert.Contains("ERROR clsKMFSUB SQL: UPDATE NOSUCH", NewLog())
    End Sub

End Class

''' <summary>fncUpdateVALUE1's modes, sign and choice of zone.</summary>
Public Class PostingRuleTests
    Inherits RepositoryTest

    Private ReadOnly slip As New clsURTZ.SlipDocument With {.mintKaisya = 1, .mintM_udt_Max = 1}

    Public Sub New()
        slip.mudtKey.lngCCD = 9
        ReDim slip.mudtM(4)
    End Sub

    ''' <summary>Zone 3 holds 10; one line of quantity 5, earlier 3.</summary>
    <Theory>
    <InlineData(0, 1, 0, 15)>
    <InlineData(0, 1, 1, 10)>
    <InlineData(1, 1, 0, 12)>
    <InlineData(1, 1, 1, 5)>
    <InlineData(2, 1, 0, 5)>
    <InlineData(3, 1, 0, 10)>
    <InlineData(0, 2, 0, 5)>
    Public Sub ModeAndKindGiveTheAmountAdded(mode As Integer, kubn As Integer, chkDelete As Integer, expected As Integer)
        ' Traced with zone 3 at 10, quantity 5 and earlier quantity 3: mode 0 adds 5 to make 15,
        ' or nothing on a deleted line, leaving 10. Mode 1 adds 5 less 3 to make 12, or takes 5
        ' off a deleted line, leaving 5. Mode 2 takes 5 off, leaving 5, and mode 3 leaves 10. Kind
        ' 2 turns mode 0's sign, giving 10 less 5.
        Seed(9, 1, 3, "", 10)
        slip.mudtKey.intKUBN = kubn
        slip.mudtM(1) = New clsURTZ.SlipDocument.Line With {.decKOSU = 5, .decZKOSU_Old = 3, .intchkDelete = chkDelete, .intKIKAKCD1 = 3}

        ' The result is not checked, and only the stored total is.
        repo.fncUpdateVALUE1(slip, mode)

        Assert.Equal(expected, CInt(Field("VALUE1", 9, 1, 3)))
    End Sub

    ''' <summary>
    ''' Department 100 gives zone 4. Department 999 has no KMFBUMON row, and its line is skipped
    ''' rather than falling back to intKIKAKCD1. With no department, intKIKAKCD1 16 becomes the zone
    ''' but 17 does not, which leaves two rows.
    ''' </summary>
    <Fact>
    Public Sub ZoneComesFromTheDepartmentOrKIKAKCD1()
        Exec("INSERT INTO KMFBUMON (KAISYA, CD, ZONE) VALUES (1, 100, 4)")
        slip.mintM_udt_Max = 4
        slip.mudtM(1) = New clsURTZ.SlipDocument.Line With {.decKOSU = 1, .intBUMON = 100}
        slip.mudtM(2) = New clsURTZ.SlipDocument.Line With {.decKOSU = 2, .intBUMON = 999}
        slip.mudtM(3) = New clsURTZ.SlipDocument.Line With {.decKOSU = 3, .intKIKAKCD1 = 16}
        slip.mudtM(4) = New clsURTZ.SlipDocument.Line With {.decKOSU = 4, .intKIKAKCD1 = 17}

        Assert.True(repo.fncUpdateVALUE1(slip, 0))

        Assert.Equal(1, CInt(Field("VALUE1", 9, 1, 4)))
        Assert.Equal(3, CInt(Field("VALUE1", 9, 1, 16)))
        Assert.Equal(2, RowCount(9))
    End Sub

    ''' <summary>
    ''' The error comes from the department read in mclsBUMON, logged under clsBUMON, and the line
    ''' is skipped, so customer 9 gets no row.
    ''' </summary>
    <Fact>
    Public Sub AFailedDepartmentReadSkipsTheLineAndLogs()
        Exec("DROP TABLE KMFBUMON")
        slip.mudtM(1) = New clsURTZ.SlipDocument.Line With {.decKOSU = 1, .intBUMON = 100}

        repo.fncUpdateVALUE1(slip, 0)

        Assert.Equal(0, RowCount(9))
        Assert.Contains("ERROR clsBUMON SQL: SELECT ZONE FROM KMFBUMON", NewLog())
    End Sub

End Class
