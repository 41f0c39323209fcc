' Reads, inserts, updates and deletes rows of the KMFSUB table, each keyed by company, customer
' code, MAIN and SUB. A single working record in mudtData(0) feeds the write methods and receives
' what fncGetData reads. SQL is built as text and run through one shared command and reader. The
' plain write methods open and commit their own transaction, while the _No variants run inside
' mtrnOracle, which the caller must have begun and must commit. fncUpdateVALUE1 folds slip detail
' quantities into per-zone VALUE1 totals, and Fnc顧客番号変更 moves one customer's rows onto another
' customer inside the caller's transaction.
Imports clsBUMON

Public Class CustomerSubRepository

    ''' <summary>
    ''' One KMFSUB row: Company is written to KAISYA and TerminalNo to TNMTNO. Reads fill only CCD
    ''' through DELDATE, so Company and the SETDATE, HENDATE, KOSDATE and KOSTIME fields are never
    ''' loaded from the table.
    ''' </summary>
    Public Structure Data
        Dim Company As Integer
        Dim lngCCD As Long
        Dim intMAIN As Integer
        Dim intSUB As Integer
        Dim strNM As String
        Dim strNM2 As String
        Dim strNM3 As String
        Dim strNM4 As String
        Dim decVALUE1 As Decimal
        Dim decVALUE2 As Decimal
        Dim intDELDATE As Integer
        Dim intSETDATE As Integer
        Dim intHENDATE As Integer
        Dim intKOSDATE As Integer
        Dim intKOSTIME As Integer
        Dim TerminalNo As Integer
        Dim strPGMID As String
    End Structure
    ''' <summary>
    ''' Working record of which only element 0 is used; Clear re-dimensions it to one blank element,
    ''' so anything set before Clear is lost.
    ''' </summary>
    Public mudtData() As Data
    ''' <summary>
    ''' Indexes into the flag arrays given to fncUpDate and fncUpDate_No. Only Name1 through DELDATE
    ''' are consulted there; key and audit columns are handled the same way whatever the flags say.
    ''' </summary>
    Public Enum FieldIndex
        Company = 0
        CustomerCode = 1
        MAIN = 2
        SUB_CD = 3
        Name1 = 4
        Name2 = 5
        Name3 = 6
        Name4 = 7
        VALUE1 = 8
        VALUE2 = 9
        DELDATE = 10
        SETDATE = 11
        HENDATE = 12
        KOSDATE = 13
        KOSTIME = 14
        TerminalNo = 15
        PGMID = 16
    End Enum
    ''' <summary>
    ''' The highest field fncUpDate can switch; fields after it are not controlled by the flag
    ''' arrays.
    ''' </summary>
    Public C_MAX_FIELD As Integer = FieldIndex.DELDATE      '最大フィールド数
    ''' <summary>
    ''' Shared by both write paths: fncsql_write_Exec replaces it with a new transaction on every
    ''' call, while FncSQL_write_Exec_No, Fnc消去処理 and Fnc顧客番号変更 expect the caller to have stored an
    ''' open transaction here.
    ''' </summary>
    Public mtrnOracle As Oracle.DataAccess.Client.OracleTransaction
    Public mobjcommDB As clsCommDB.mclsCommDB

    Const C_PGMID = "clsKMFSUB"

    ''' <summary>
    ''' Reader and command are shared by every statement, so a reader opened by fncSQL_Read_Exec has
    ''' to be closed before another read runs on the same connection.
    ''' </summary>
    Private mdrdMate As Oracle.DataAccess.Client.OracleDataReader
    Private mcmdMate As New Oracle.DataAccess.Client.OracleCommand

    ''' <summary>
    ''' Calling Clear here guarantees that mudtData(0) exists, since every method indexes it without
    ''' a check.
    ''' </summary>
    Public Sub New()

        Clear()

    End Sub

    Public Sub Clear()

        ReDim mudtData(0)
        With mudtData(0)
            .Company = 0
            .lngCCD = 0
            .intMAIN = 0
            .intSUB = 0
            .strNM = ""
            .strNM2 = ""
            .strNM3 = ""
            .strNM4 = ""
            ' Assigning Nothing to a Decimal stores 0.
            .decVALUE1 = Nothing
            .decVALUE2 = Nothing
            .intDELDATE = 0
            .intSETDATE = 0
            .intHENDATE = 0
            .intKOSDATE = 0
            .intKOSTIME = 0
            .TerminalNo = 0
            .strPGMID = ""
        End With

    End Sub

    ''' <summary>
    ''' Loads the row with the given key into mudtData(0) and returns True only when a row exists.
    ''' Company and the audit fields are not touched, and on a miss or an error mudtData(0) keeps
    ''' what it held. fncUpdateVALUE1 and Fnc顧客番号変更 depend on this to keep the key, terminal and
    ''' program values they set before the call.
    ''' </summary>
    Public Function fncGetData(intKaisya As Integer, lngCCD As Long, intMain As Integer, intSub As Integer) As Boolean

        Dim strSQL As String = ""
        Dim blnStatus As Boolean = False

        '***********************************************
        '***データ取得処理
        strSQL = " SELECT "
        ' NVL turns null columns into 0 or a single space, so the typed assignments below never
        ' meet DBNull; a null name comes back as " " rather than "".
        strSQL += "  NVL(CCD     ,0   ) as CCD "
        strSQL += " ,NVL(MAIN    ,0   ) as MAIN"
        strSQL += " ,NVL(SUB     ,0   ) as SUB "
        strSQL += " ,NVL(NM      ,' ' ) as NM  "
        strSQL += " ,NVL(NM2     ,' ' ) as NM2 "
        strSQL += " ,NVL(NM3     ,' ' ) as NM3 "
        strSQL += " ,NVL(NM4     ,' ' ) as NM4 "
        strSQL += " ,NVL(VALUE1  ,0   ) as VALUE1"
        strSQL += " ,NVL(VALUE2  ,0   ) as VALUE2"
        strSQL += " ,NVL(DELDATE  ,0  ) as DELDATE"
        strSQL += " FROM KMFSUB "
        strSQL += " WHERE "
        strSQL += "       KAISYA = " & intKaisya.ToString
        strSQL += "   AND CCD    = " & lngCCD.ToString
        strSQL += "   AND MAIN   = " & intMain.ToString
        strSQL += "   AND SUB    = " & intSub.ToString

        blnStatus = fncSQL_Read_Exec(strSQL)

        If blnStatus = True Then

            With mdrdMate

                ' Only the first matching row is read.
                If .Read Then

                    mudtData(0).lngCCD = .Item("CCD")
                    mudtData(0).intMAIN = .Item("MAIN")
                    mudtData(0).intSUB = .Item("SUB")
                    mudtData(0).strNM = .Item("NM")
                    mudtData(0).strNM2 = .Item("NM2")
                    mudtData(0).strNM3 = .Item("NM3")
                    mudtData(0).strNM4 = .Item("NM4")
                    mudtData(0).decVALUE1 = .Item("VALUE1")
                    mudtData(0).decVALUE2 = .Item("VALUE2")
                    mudtData(0).intDELDATE = .Item("DELDATE")

                    blnStatus = True

                Else

                    blnStatus = False

                End If

            End With

        End If

        ' When the query found no rows the reader is still open and is closed here; after an
        ' exception it is Nothing and is skipped.
        If mdrdMate Is Nothing = False Then
            mdrdMate.Close()

        End If

        fncGetData = blnStatus

    End Function

    ''' <summary>
    ''' Inserts mudtData(0) as a new row in its own committed transaction. pfcGetSysdate runs first
    ''' so that mintSYSDATE and mintSYSDATE_Time hold the current date and time. SETDATE and KOSDATE
    ''' get that date and KOSTIME the time, while DELDATE and HENDATE are written as 0 whatever the
    ''' record holds. The key is logged only on success.
    ''' </summary>
    Public Function fncInsert() As Boolean

        Dim strSQL As String = ""
        Dim strMsg As String

        Call mobjcommDB.pfcGetSysdate()

        '***********************************************
        '***インサート処理
        With mudtData(0)

            strSQL = ""

            strSQL += " INSERT  INTO  KMFSUB  ( "
            strSQL += "   KAISYA  "
            strSQL += "  ,CCD     "
            strSQL += "  ,MAIN    "
            strSQL += "  ,SUB     "
            strSQL += "  ,NM      "
            strSQL += "  ,NM2     "
            strSQL += "  ,NM3     "
            strSQL += "  ,NM4     "
            strSQL += "  ,VALUE1  "
            strSQL += "  ,VALUE2  "
            strSQL += "  ,DELDATE "
            strSQL += "  ,SETDATE "
            strSQL += "  ,HENDATE "
            strSQL += "  ,KOSDATE "
            strSQL += "  ,KOSTIME "
            strSQL += "  ,TNMTNO  "
            strSQL += "  ,PGMID "
            strSQL += "  )  VALUES  ( "
            strSQL += "    " & .Company
            strSQL += "  , " & .lngCCD
            strSQL += "  , " & .intMAIN
            strSQL += "  , " & .intSUB
            ' Single quotes are doubled so a name such as O'Neil stays inside the SQL string
            ' literal.
            strSQL += "  , '" & Replace(.strNM, "'", "''") & "'"
            strSQL += "  , '" & Replace(.strNM2, "'", "''") & "'"
            strSQL += "  , '" & Replace(.strNM3, "'", "''") & "'"
            strSQL += "  , '" & Replace(.strNM4, "'", "''") & "'"
            strSQL += "  , " & .decVALUE1
            strSQL += "  , " & .decVALUE2
            strSQL += "  ,0 "
            strSQL += "  , " & mobjcommDB.mintSYSDATE
            strSQL += "  ,0 "
            strSQL += "  , " & mobjcommDB.mintSYSDATE
            strSQL += "  , " & mobjcommDB.mintSYSDATE_Time
            strSQL += "  , " & .TerminalNo
            strSQL += "  , '" & Replace(.strPGMID, "'", "''") & "'"
            strSQL += "  ) "

        End With

        fncInsert = fncsql_write_Exec(strSQL)

        If fncInsert = True Then

            strMsg = String.Format("CCD={0}  MAIN={1}  SUB={2}", mudtData(0).lngCCD, mudtData(0).intMAIN, mudtData(0).intSUB)
            Call mobjcommDB.psbログ出力(strMsg & " を顧客SUBマスターに新規登録しました。")

        End If

    End Function
    ''' <summary>
    ''' Builds the same insert as fncInsert but runs it inside mtrnOracle without committing; on
    ''' failure that transaction has already been rolled back.
    ''' </summary>
    Public Function fncInsert_No() As Boolean

        Dim strSQL As String = ""
        Dim strMsg As String

        Call mobjcommDB.pfcGetSysdate()

        '***********************************************
        '***インサート処理
        With mudtData(0)

            strSQL = ""

            strSQL += " INSERT  INTO  KMFSUB  ( "
            strSQL += "   KAISYA  "
            strSQL += "  ,CCD     "
            strSQL += "  ,MAIN    "
            strSQL += "  ,SUB     "
            strSQL += "  ,NM      "
            strSQL += "  ,NM2     "
            strSQL += "  ,NM3     "
            strSQL += "  ,NM4     "
            strSQL += "  ,VALUE1  "
            strSQL += "  ,VALUE2  "
            strSQL += "  ,DELDATE "
            strSQL += "  ,SETDATE "
            strSQL += "  ,HENDATE "
            strSQL += "  ,KOSDATE "
            strSQL += "  ,KOSTIME "
            strSQL += "  ,TNMTNO  "
            strSQL += "  ,PGMID "
            strSQL += "  )  VALUES  ( "
            strSQL += "    " & .Company
            strSQL += "  , " & .lngCCD
            strSQL += "  , " & .intMAIN
            strSQL += "  , " & .intSUB
            strSQL += "  , '" & Replace(.strNM, "'", "''") & "'"
            strSQL += "  , '" & Replace(.strNM2, "'", "''") & "'"
            strSQL += "  , '" & Replace(.strNM3, "'", "''") & "'"
            strSQL += "  , '" & Replace(.strNM4, "'", "''") & "'"
            strSQL += "  , " & .decVALUE1
            strSQL += "  , " & .decVALUE2
            strSQL += "  ,0 "
            strSQL += "  , " & mobjcommDB.mintSYSDATE
            strSQL += "  ,0 "
            strSQL += "  , " & mobjcommDB.mintSYSDATE
            strSQL += "  , " & mobjcommDB.mintSYSDATE_Time
            strSQL += "  , " & .TerminalNo
            strSQL += "  , '" & Replace(.strPGMID, "'", "''") & "'"
            strSQL += "  ) "

        End With

        fncInsert_No = FncSQL_write_Exec_No(strSQL)

        If fncInsert_No = True Then

            strMsg = String.Format("CCD={0}  MAIN={1}  SUB={2}", mudtData(0).lngCCD, mudtData(0).intMAIN, mudtData(0).intSUB)
            Call mobjcommDB.psbログ出力(strMsg & " を顧客SUBマスターに新規登録しました。")

        End If

    End Function

    ''' <summary>
    ''' Updates the row keyed by mudtData(0)'s Company, CCD, MAIN and SUB in its own committed
    ''' transaction. HENDATE, KOSDATE, KOSTIME, TNMTNO and PGMID are always set, and each of NM
    ''' through DELDATE only when its flag is True. With no array every flag is True. An array
    ''' declared as blnEnable(C_MAX_FIELD) with only VALUE1 True writes just VALUE1 plus the audit
    ''' columns. The affected-row count is not checked, so a key with no row still returns True.
    ''' </summary>
    Public Function fncUpDate(Optional blnEnable() As Boolean = Nothing) As Boolean

        Dim strSQL As String = ""
        Dim blnStatus As Boolean
        Dim strMsg As String
        Dim i As Integer
        Dim blnFlag() As Boolean
        ReDim blnFlag(C_MAX_FIELD)

        If blnEnable Is Nothing = True Then
            For i = 0 To C_MAX_FIELD
                blnFlag(i) = True
            Next i
        Else
            ' The caller's array is used directly, replacing the one sized above, so it must reach
            ' index FieldIndex.DELDATE.
            blnFlag = blnEnable
        End If

        Call mobjcommDB.pfcGetSysdate()

        '***********************************************
        '***更新処理
        With mudtData(0)

            strSQL = ""

            strSQL += " UPDATE  KMFSUB  SET "
            strSQL += "  HENDATE = " & mobjcommDB.mintSYSDATE
            strSQL += " ,KOSDATE = " & mobjcommDB.mintSYSDATE
            strSQL += " ,KOSTIME = " & mobjcommDB.mintSYSDATE_Time

            If blnFlag(FieldIndex.Name1) = True Then
                strSQL += " ,NM     = '" & Replace(.strNM, "'", "''") & "'"
            End If
            If blnFlag(FieldIndex.Name2) = True Then
                strSQL += " ,NM2    = '" & Replace(.strNM2, "'", "''") & "'"
            End If
            If blnFlag(FieldIndex.Name3) = True Then
                strSQL += " ,NM3    = '" & Replace(.strNM3, "'", "''") & "'"
            End If
            If blnFlag(FieldIndex.Name4) = True Then
                strSQL += " ,NM4    = '" & Replace(.strNM4, "'", "''") & "'"
            End If
            If blnFlag(FieldIndex.VALUE1) = True Then
                strSQL += " ,VALUE1 = " & .decVALUE1
            End If
            If blnFlag(FieldIndex.VALUE2) = True Then
                strSQL += " ,VALUE2 = " & .decVALUE2
            End If
            If blnFlag(FieldIndex.DELDATE) = True Then
                strSQL += " ,DELDATE = " & .intDELDATE
            End If

            strSQL += " ,TNMTNO = " & .TerminalNo
            strSQL += " ,PGMID  = '" & Replace(.strPGMID, "'", "''") & "'"

            strSQL += "  where "
            strSQL += "        KAISYA = " & .Company
            strSQL += "    and CCD    = " & .lngCCD
            strSQL += "    and MAIN   = " & .intMAIN
            strSQL += "    and SUB    = " & .intSUB

        End With

        blnStatus = fncsql_write_Exec(strSQL)

        If blnStatus = True Then

            strMsg = String.Format("CCD={0}  MAIN={1}  SUB={2}", mudtData(0).lngCCD, mudtData(0).intMAIN, mudtData(0).intSUB)
            Call mobjcommDB.psbログ出力(strMsg & " を顧客SUBマスターに変更登録しました。")

        End If

        fncUpDate = blnStatus

    End Function
    ''' <summary>
    ''' Builds the same flag-driven update as fncUpDate but runs it inside mtrnOracle without
    ''' committing; on failure that transaction has already been rolled back.
    ''' </summary>
    Public Function fncUpDate_No(Optional blnEnable() As Boolean = Nothing) As Boolean

        Dim strSQL As String = ""
        Dim blnStatus As Boolean
        Dim strMsg As String
        Dim i As Integer
        Dim blnFlag() As Boolean
        ReDim blnFlag(C_MAX_FIELD)

        If blnEnable Is Nothing = True Then
            For i = 0 To C_MAX_FIELD
                blnFlag(i) = True
            Next i
        Else
            blnFlag = blnEnable
        End If

        Call mobjcommDB.pfcGetSysdate()

        '***********************************************
        '***更新処理
        With mudtData(0)

            strSQL = ""

            strSQL += " UPDATE  KMFSUB  SET "
            strSQL += "  HENDATE = " & mobjcommDB.mintSYSDATE
            strSQL += " ,KOSDATE = " & mobjcommDB.mintSYSDATE
            strSQL += " ,KOSTIME = " & mobjcommDB.mintSYSDATE_Time

            If blnFlag(FieldIndex.Name1) = True Then
                strSQL += " ,NM     = '" & Replace(.strNM, "'", "''") & "'"
            End If
            If blnFlag(FieldIndex.Name2) = True Then
                strSQL += " ,NM2    = '" & Replace(.strNM2, "'", "''") & "'"
            End If
            If blnFlag(FieldIndex.Name3) = True Then
                strSQL += " ,NM3    = '" & Replace(.strNM3, "'", "''") & "'"
            End If
            If blnFlag(FieldIndex.Name4) = True Then
                strSQL += " ,NM4    = '" & Replace(.strNM4, "'", "''") & "'"
            End If
            If blnFlag(FieldIndex.VALUE1) = True Then
                strSQL += " ,VALUE1 = " & .decVALUE1
            End If
            If blnFlag(FieldIndex.VALUE2) = True Then
                strSQL += " ,VALUE2 = " & .decVALUE2
            End If
            If blnFlag(FieldIndex.DELDATE) = True Then
                strSQL += " ,DELDATE = " & .intDELDATE
            End If

            strSQL += " ,TNMTNO = " & .TerminalNo
            strSQL += " ,PGMID  = '" & Replace(.strPGMID, "'", "''") & "'"

            strSQL += "  where "
            strSQL += "        KAISYA = " & .Company
            strSQL += "    and CCD    = " & .lngCCD
            strSQL += "    and MAIN   = " & .intMAIN
            strSQL += "    and SUB    = " & .intSUB

        End With

        blnStatus = FncSQL_write_Exec_No(strSQL)

        If blnStatus = True Then

            strMsg = String.Format("CCD={0}  MAIN={1}  SUB={2}", mudtData(0).lngCCD, mudtData(0).intMAIN, mudtData(0).intSUB)
            Call mobjcommDB.psbログ出力(strMsg & " を顧客SUBマスターに変更登録しました。")

        End If

        fncUpDate_No = blnStatus

    End Function

    ''' <summary>
    ''' Deletes one row by the given key rather than by mudtData(0), in its own committed
    ''' transaction; mudtData(0) is left unchanged.
    ''' </summary>
    Public Function fncDelete(intKaisya As Integer, lngCCD As Long, intMain As Integer, intSub As Integer) As Boolean

        Dim strSQL As String = ""
        Dim blnStatus As Boolean
        Dim strMsg As String

        '***********************************************
        '***削除処理

        strSQL = ""
        strSQL += "DELETE FROM KMFSUB "
        strSQL += "  WHERE "
        strSQL += "        KAISYA = " & intKaisya.ToString
        strSQL += "    AND CCD    = " & lngCCD.ToString
        strSQL += "    AND MAIN   = " & intMain.ToString
        strSQL += "    AND SUB    = " & intSub.ToString

        blnStatus = fncsql_write_Exec(strSQL)

        If blnStatus = True Then

            strMsg = String.Format("CCD={0}  MAIN={1}  SUB={2}", lngCCD, intMain, intSub)

            Call mobjcommDB.psbログ出力(strMsg & " を顧客SUBマスターから削除しました。")

        End If

        fncDelete = blnStatus

    End Function
    ''' <summary>
    ''' For each slip detail line from 1 to mintM_udt_Max, it works out a signed quantity change and
    ''' maps the line to a zone. It adds the change to VALUE1 of the row with the company, the
    ''' customer, MAIN 1 and SUB equal to the zone, inserting that row when it is missing. Each
    ''' write commits on its own, so earlier lines stay written if a later one fails. The return
    ''' value comes from the last write attempted, and earlier failures are only logged.
    ''' </summary>
    Public Function fncUpdateVALUE1(objURTZ As clsURTZ.SlipDocument, intMode As Integer) As Boolean

        Dim blnStatus As Boolean = True
        Dim decVALUE1 As Decimal
        Dim intZone As Integer
        Dim objBUMON As New clsBUMON.mclsBUMON
        decVALUE1 = Nothing

        objBUMON.mcnnMate = mobjcommDB.mcnnMate
        objBUMON.mobjcommDB = mobjcommDB
        ReDim objBUMON.mudtBUMON(0)

        With objURTZ
            For i As Integer = 1 To .mintM_udt_Max

                With .mudtM(i)

                    decVALUE1 = .decKOSU

                    ' The quantity is negated when the slip's intKUBN is 2 or 11, before the mode
                    ' adjustments; for example, decKOSU 5 becomes -5.
                    If objURTZ.mudtKey.intKUBN = 2 Or objURTZ.mudtKey.intKUBN = 11 Then
                        decVALUE1 = decVALUE1 * -1
                    End If

                    ' Mode 0 adds the quantity of lines without the delete flag. Mode 1 adds the
                    ' difference from decZKOSU_Old: decKOSU 10 with an old value of 4 gives +6, or
                    ' -14 when intKUBN is 2. With the delete flag set it subtracts the signed
                    ' quantity instead. Mode 2 subtracts every line, and any other mode skips
                    ' every line.
                    If intMode = 0 Then
                        '新規(チェックボックスの情報が削除時のみ)
                        If .intchkDelete <> 0 Then Continue For
                    ElseIf intMode = 1 Then
                        '変更(チェックボックスの情報が削除時は最新の値から以前の値を減じる)
                        If .intchkDelete = 0 Then
                            decVALUE1 = decVALUE1 - .decZKOSU_Old
                        Else
                            decVALUE1 = decVALUE1 * -1
                        End If
                    ElseIf intMode = 2 Then
                        '削除
                        decVALUE1 = decVALUE1 * -1
                    Else
                        Continue For
                    End If

                    ' The zone comes from the department lookup when intKIKAKCD1 is 0, or is
                    ' intKIKAKCD1 itself when it is 1 to 16. Any other value, a failed lookup or a
                    ' looked-up zone of 0 leaves it 0, and the line is skipped.
                    intZone = 0
                    If .intKIKAKCD1 = 0 Then
                        '部門コードにて処理
                        objBUMON.mudtBUMON(0).mintKAISYA = objURTZ.mintKaisya
                        objBUMON.mudtBUMON(0).mintCD = .intBUMON

                        If objBUMON.fnc部門_get Then
                            intZone = objBUMON.mudtBUMON(0).mintZONE
                        End If

                    ElseIf .intKIKAKCD1 > 0 And .intKIKAKCD1 < 17 Then
                        '規格コード1の１～１6が部門として管理
                        intZone = .intKIKAKCD1
                    End If

                    If intZone > 0 Then
                        With mudtData(0)

                            .Company = objURTZ.mintKaisya
                            .lngCCD = objURTZ.mudtKey.lngCCD
                            .intMAIN = 1
                            .intSUB = intZone
                            .TerminalNo = objURTZ.mintTNMTNO
                            .strPGMID = objURTZ.mstrPGMID

                            ' fncGetData loads the stored VALUE1 over the key set just above: a
                            ' stored 20 plus a change of -6 writes 14. Only the VALUE1 flag is
                            ' set, so names, VALUE2 and DELDATE stay as stored.
                            If fncGetData(.Company, .lngCCD, .intMAIN, .intSUB) = True Then
                                .decVALUE1 = .decVALUE1 + decVALUE1

                                Dim blnEnable(C_MAX_FIELD) As Boolean
                                blnEnable(FieldIndex.VALUE1) = True
                                blnStatus = fncUpDate(blnEnable)

                            Else
                                ' Names are cleared here because mudtData(0) may still hold a
                                ' previous zone's names; VALUE2 becomes 0.
                                .strNM = ""
                                .strNM2 = ""
                                .strNM3 = ""
                                .strNM4 = ""
                                .decVALUE1 = decVALUE1
                                .decVALUE2 = Nothing
                                .intDELDATE = 0
                                blnStatus = fncInsert()
                            End If

                            ' A failure is logged with the product's lngJAN and the key, and the
                            ' loop goes on to the next line.
                            If blnStatus <> True Then
                                Dim strMsg As String = String.Format("CCD={0}  MAIN={1}  SUB={2}", .lngCCD, .intMAIN, .intSUB)
                                Call mobjcommDB.psbログ出力("商品：" & objURTZ.mudtM(i).lngJAN.ToString & " の顧客SUBマスターの VALUE1の新規/変更に失敗しました。 " & strMsg)
                            End If

                        End With
                    End If
                End With
            Next i
        End With

        fncUpdateVALUE1 = blnStatus

    End Function
    ''' <summary>
    ''' False means either an exception or no rows; after an exception mdrdMate is Nothing. On True
    ''' the open reader is left in mdrdMate for the caller to read and close.
    ''' </summary>
    Private Function fncSQL_Read_Exec(strSQL As String) As Boolean

        Dim objErr As Exception

        Try
            '初期処理
            With mcmdMate
                .CommandText = strSQL
                .Connection = mobjcommDB.mcnnMate
            End With
            mdrdMate = mcmdMate.ExecuteReader

            ' HasRows is checked without calling Read, so the caller's first Read still returns
            ' the first row.
            If mdrdMate.HasRows Then
                fncSQL_Read_Exec = True
            Else
                fncSQL_Read_Exec = False
            End If

        Catch objErr
            '例外が発生した時の処理
            mdrdMate = Nothing
            Call mobjcommDB.psbログ出力ERR(C_PGMID, strSQL, Nothing)
            fncSQL_Read_Exec = False
        End Try

    End Function

    ''' <summary>
    ''' Runs one statement in a fresh transaction on mobjcommDB.mcnnMate, committing on success and
    ''' rolling back and logging the SQL on any exception. Because it overwrites mtrnOracle, calling
    ''' it while a caller's transaction is stored there replaces that reference.
    ''' </summary>
    Private Function fncsql_write_Exec(strSQL As String) As Boolean

        Dim objErr As Exception

        '初期処理
        mtrnOracle = mobjcommDB.mcnnMate.BeginTransaction

        Try
            '初期処理
            With mcmdMate
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = mobjcommDB.mcnnMate
            End With
            mcmdMate.Transaction = mtrnOracle
            mcmdMate.ExecuteNonQuery()

            mtrnOracle.Commit()

            fncsql_write_Exec = True

        Catch objErr
            '例外が発生した時の処理
            mtrnOracle.Rollback()
            Call mobjcommDB.psbログ出力ERR(C_PGMID, strSQL, Nothing)
            fncsql_write_Exec = False
        End Try

    End Function
    ''' <summary>
    ''' Moves every row of customer lngCCDF to customer lngCCD, then deletes the lngCCDF rows. All
    ''' writes go through the _No methods, so the caller owns the transaction. On False the rollback
    ''' has already happened and the caller must not commit; a failed select of the lngCCDF rows
    ''' gives False too. With no source rows only the delete runs.
    ''' </summary>
    Public Function Fnc顧客番号変更(intKaisya As Integer, lngCCDF As Long, lngCCD As Long) As Boolean
        Dim strSQL As String

        '***********************************************
        '***データ取得処理
        strSQL = " SELECT "
        strSQL += "  NVL(CCD     ,0   ) as CCD "
        strSQL += " ,NVL(MAIN    ,0   ) as MAIN"
        strSQL += " ,NVL(SUB     ,0   ) as SUB "
        strSQL += " ,NVL(NM      ,' ' ) as NM  "
        strSQL += " ,NVL(NM2     ,' ' ) as NM2 "
        strSQL += " ,NVL(NM3     ,' ' ) as NM3 "
        strSQL += " ,NVL(NM4     ,' ' ) as NM4 "
        strSQL += " ,NVL(VALUE1  ,0   ) as VALUE1"
        strSQL += " ,NVL(VALUE2  ,0   ) as VALUE2"
        strSQL += " ,NVL(DELDATE  ,0  ) as DELDATE"
        strSQL += " FROM KMFSUB "
        strSQL += " WHERE "
        strSQL += "       KAISYA = " & intKaisya.ToString
        ' Selects every row of the source customer, whatever its MAIN and SUB.
        strSQL += "   AND CCD    = " & lngCCDF.ToString

        Dim udtData As Data
        Dim list As New List(Of Data)
        ' Rows are buffered in a list first, because the shared reader must be closed before
        ' fncGetData and the writes reuse the command.
        If fncSQL_Read_Exec(strSQL) = True Then
            With mdrdMate
                Do While .Read
                    udtData = New Data
                    udtData.lngCCD = .Item("CCD")
                    udtData.intMAIN = .Item("MAIN")
                    udtData.intSUB = .Item("SUB")
                    udtData.strNM = .Item("NM")
                    udtData.strNM2 = .Item("NM2")
                    udtData.strNM3 = .Item("NM3")
                    udtData.strNM4 = .Item("NM4")
                    udtData.decVALUE1 = .Item("VALUE1")
                    udtData.decVALUE2 = .Item("VALUE2")
                    udtData.intDELDATE = .Item("DELDATE")
                    list.Add(udtData)
                Loop
            End With
        End If
        ' A Nothing reader means the select threw, so the caller's transaction is rolled back. A
        ' select with no rows leaves an open reader, which is closed before going on to the
        ' delete.
        If mdrdMate Is Nothing = False Then
            mdrdMate.Close()
        Else
            mtrnOracle.Rollback()
            Return False
        End If

        For Each udtData In list
            ' Clear runs for each row so that fields from the previous row don't carry over; it
            ' also leaves names empty for inserted MAIN 1 rows.
            Call Clear()

            With mudtData(0)

                .Company = intKaisya
                .lngCCD = lngCCD
                .intMAIN = udtData.intMAIN
                .intSUB = udtData.intSUB
                ' The terminal number comes from the shared configuration and PGMID is this
                ' class's constant.
                .TerminalNo = mobjcommDB.Xml初期設定.Xml端末
                .strPGMID = C_PGMID

                ' For MAIN 1 rows only VALUE1 is merged by adding: target 5 plus source 3 writes
                ' 8. Other MAIN values copy names and both values over the target row. DELDATE
                ' keeps the target's value because fncGetData loaded it, and inserted rows get
                ' DELDATE 0.
                Select Case udtData.intMAIN
                    Case 1
                        '移動明細より書き込まれるデータ
                        If fncGetData(.Company, .lngCCD, .intMAIN, .intSUB) Then
                            .decVALUE1 = .decVALUE1 + udtData.decVALUE1
                            Dim blnEnable(C_MAX_FIELD) As Boolean
                            blnEnable(FieldIndex.VALUE1) = True
                            If fncUpDate_No(blnEnable) <> True Then
                                Return False
                            End If
                        Else
                            .decVALUE1 = udtData.decVALUE1
                            If fncInsert_No() <> True Then
                                Return False
                            End If
                        End If
                    Case Else
                        'ユーザーマージでの書き込み
                        If fncGetData(.Company, .lngCCD, .intMAIN, .intSUB) Then
                            .strNM = udtData.strNM
                            .strNM2 = udtData.strNM2
                            .strNM3 = udtData.strNM3
                            .strNM4 = udtData.strNM4
                            .decVALUE1 = udtData.decVALUE1
                            .decVALUE2 = udtData.decVALUE2
                            If fncUpDate_No() <> True Then
                                Return False
                            End If
                        Else
                            .strNM = udtData.strNM
                            .strNM2 = udtData.strNM2
                            .strNM3 = udtData.strNM3
                            .strNM4 = udtData.strNM4
                            .decVALUE1 = udtData.decVALUE1
                            .decVALUE2 = udtData.decVALUE2
                            If fncInsert_No() <> True Then
                                Return False
                            End If
                        End If
                End Select

            End With
        Next
        ' The source customer's rows are deleted last, in the same transaction, and that delete's
        ' result becomes the result of the whole call.
        Return Fnc消去処理(intKaisya, lngCCDF)
    End Function
    ''' <summary>
    ''' Deletes every row of the given company and customer inside mtrnOracle without committing and
    ''' without writing a log entry.
    ''' </summary>
    Public Function Fnc消去処理(intKaisya As Integer, lngCCD As Long) As Boolean

        Dim strSQL As String = ""
        Dim blnStatus As Boolean

        '***********************************************
        '***削除処理

        strSQL = ""
        strSQL += " DELETE FROM KMFSUB "
        strSQL += "  WHERE "
        strSQL += "        KAISYA = " & intKaisya
        strSQL += "    AND CCD     = " & lngCCD


        blnStatus = FncSQL_write_Exec_No(strSQL)

        Return blnStatus
    End Function
    ''' <summary>
    ''' Runs one statement on mtrnOracle without committing, so the caller has to store an open
    ''' transaction on the same connection first. On an exception it rolls that transaction back,
    ''' undoing the caller's earlier statements in it, and returns False.
    ''' </summary>
    Public Function FncSQL_write_Exec_No(strSQL As String) As Boolean

        Dim objErr As Exception

        Try
            '初期処理
            With mcmdMate
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = mobjcommDB.mcnnMate
            End With
            mcmdMate.Transaction = mtrnOracle
            mcmdMate.ExecuteNonQuery()


            FncSQL_write_Exec_No = True

        Catch objErr
            '例外が発生した時の処理
            mtrnOracle.Rollback()
            Call mobjcommDB.psbログ出力ERR(C_PGMID, strSQL, Nothing)
            FncSQL_write_Exec_No = False
        End Try

    End Function
End Class
