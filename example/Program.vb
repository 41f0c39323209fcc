''' <summary>
''' A caller of CustomerSubRepository: adds a customer's row, reads it back and posts a one-line
''' slip to the customer's zone total, on the database file named on the command line.
''' </summary>
Module Program

    Sub Main(args As String())

        ' The file comes from the first argument, else example.db beside the program, and blnNew
        ' is taken before Open so that a file that opening makes still counts as new and gets its
        ' tables.
        Dim strFile As String = If(args.Length > 0, args(0), IO.Path.Combine(AppContext.BaseDirectory, "example.db"))
        Dim blnNew As Boolean = Not IO.File.Exists(strFile)
        Dim cnnMate As New OracleConnection("Data Source=" & strFile)
        cnnMate.Open()

        If blnNew = True Then
            Dim cmdSchema As New OracleCommand
            cmdSchema.Connection = cnnMate
            cmdSchema.CommandText = IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql"))
            ' The whole of schema.sql runs as one command.
            cmdSchema.ExecuteNonQuery()
        End If

        ' The constructor reads Settings.xml beside the program, and its Terminal value serves as
        ' the terminal number of both the row and the slip.
        Dim objcommDB As New clsCommDB.mclsCommDB
        objcommDB.mcnnMate = cnnMate
        Dim objSUB As New CustomerSubRepository
        objSUB.mobjcommDB = objcommDB

        With objSUB.mudtData(0)
            .Company = 1
            .lngCCD = 1001
            .intMAIN = 2
            .intSUB = 1
            .strNM = "Yamada Taro"
            .decVALUE1 = 100
            .TerminalNo = objcommDB.Xml初期設定.Xml端末
            .strPGMID = "example"
        End With
        Console.WriteLine("fncInsert: " & objSUB.fncInsert())

        ' Clearing first means the printed row can only come from what fncGetData read.
        objSUB.Clear()
        If objSUB.fncGetData(1, 1001, 2, 1) = True Then
            With objSUB.mudtData(0)
                Console.WriteLine("row: CCD={0} MAIN={1} SUB={2} NM={3} VALUE1={4}", .lngCCD, .intMAIN, .intSUB, .strNM, .decVALUE1)
            End With
        End If

        ' The slip has one line at index 1, because lines run from 1 to mintM_udt_Max and index 0
        ' is unused. With no department, intKIKAKCD1 3 gives the zone, and mode 0 adds the
        ' quantity 5 to row MAIN 1, SUB 3 of customer 1001, which is read back below.
        Dim objSlip As New clsURTZ.SlipDocument
        objSlip.mintKaisya = 1
        objSlip.mintTNMTNO = objcommDB.Xml初期設定.Xml端末
        objSlip.mstrPGMID = "example"
        objSlip.mudtKey.lngCCD = 1001
        objSlip.mintM_udt_Max = 1
        ReDim objSlip.mudtM(1)
        objSlip.mudtM(1).decKOSU = 5
        objSlip.mudtM(1).intKIKAKCD1 = 3
        Console.WriteLine("fncUpdateVALUE1: " & objSUB.fncUpdateVALUE1(objSlip, 0))

        If objSUB.fncGetData(1, 1001, 1, 3) = True Then
            Console.WriteLine("zone 3 total: " & objSUB.mudtData(0).decVALUE1)
        End If

        cnnMate.Close()

    End Sub

End Module
