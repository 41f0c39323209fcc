''' <summary>
''' The program's shared DB module: the connection, the system date and time, the log and the
''' settings read from Settings.xml beside the program.
''' </summary>
Public Class mclsCommDB

    Public Structure Xml設定
        Dim Xml端末 As Integer
    End Structure

    Public mcnnMate As Oracle.DataAccess.Client.OracleConnection
    Public mintSYSDATE As Integer
    Public mintSYSDATE_Time As Integer
    Public Xml初期設定 As Xml設定

    Const C_SETTINGS = "Settings.xml"
    Const C_LOG = "clsCommDB.log"

    Public Sub New()

        Dim xdcSettings As XDocument = XDocument.Load(IO.Path.Combine(AppContext.BaseDirectory, C_SETTINGS))
        Xml初期設定.Xml端末 = CInt(xdcSettings.Root.Element("Terminal"))

    End Sub

    ''' <summary>
    ''' Sets mintSYSDATE to today as yyyyMMdd and mintSYSDATE_Time to now as HHmmss.
    ''' </summary>
    Public Sub pfcGetSysdate()

        Dim dtmNow As DateTime = Now

        mintSYSDATE = CInt(dtmNow.ToString("yyyyMMdd"))
        mintSYSDATE_Time = CInt(dtmNow.ToString("HHmmss"))

    End Sub

    ''' <summary>
    ''' Appends one line with the date, the time and the message to the log beside the program.
    ''' </summary>
    Public Sub psbログ出力(strMsg As String)

        IO.File.AppendAllText(IO.Path.Combine(AppContext.BaseDirectory, C_LOG), Now.ToString("yyyy/MM/dd HH:mm:ss ") & strMsg & Environment.NewLine)

    End Sub

    Public Sub psbログ出力ERR(strPGMID As String, strSQL As String, objErr As Exception)

        Dim strMsg As String = "ERROR " & strPGMID & " SQL: " & strSQL

        If objErr IsNot Nothing Then
            strMsg += " " & objErr.Message
        End If

        Call psbログ出力(strMsg)

    End Sub

End Class
