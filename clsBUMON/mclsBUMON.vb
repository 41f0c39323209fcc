''' <summary>
''' The department master KMFBUMON: gives the zone of a company's department.
''' </summary>
Public Class mclsBUMON

    Public Structure BUMON
        Dim mintKAISYA As Integer
        Dim mintCD As Integer
        Dim mintZONE As Integer
    End Structure

    Public mudtBUMON() As BUMON
    Public mcnnMate As Oracle.DataAccess.Client.OracleConnection
    Public mobjcommDB As clsCommDB.mclsCommDB

    Const C_PGMID = "clsBUMON"

    ''' <summary>
    ''' Reads the department of mudtBUMON(0).mintKAISYA and mintCD into mudtBUMON(0).mintZONE.
    ''' False when there is no such department or the SQL fails.
    ''' </summary>
    Public Function fnc部門_get() As Boolean

        Dim strSQL As String = "SELECT ZONE FROM KMFBUMON WHERE KAISYA = :KAISYA AND CD = :CD"
        Dim cmdMate As New Oracle.DataAccess.Client.OracleCommand
        Dim drdMate As Oracle.DataAccess.Client.OracleDataReader

        With cmdMate
            .CommandText = strSQL
            .Connection = mcnnMate
            .Parameters.Add("KAISYA", mudtBUMON(0).mintKAISYA)
            .Parameters.Add("CD", mudtBUMON(0).mintCD)
        End With

        Try
            drdMate = cmdMate.ExecuteReader
            fnc部門_get = drdMate.Read
            If fnc部門_get = True Then
                mudtBUMON(0).mintZONE = drdMate.Item("ZONE")
            End If
            drdMate.Close()

        Catch objErr As Exception
            Call mobjcommDB.psbログ出力ERR(C_PGMID, strSQL, objErr)
            fnc部門_get = False
        End Try

    End Function

End Class
