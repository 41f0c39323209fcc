''' <summary>
''' A slip: its header, its key and its lines, numbered 1 to mintM_udt_Max in mudtM.
''' </summary>
Public Class SlipDocument

    Public Structure Key
        Dim intKUBN As Integer
        Dim lngCCD As Long
    End Structure

    Public Structure Line
        Dim decKOSU As Decimal
        Dim decZKOSU_Old As Decimal
        Dim intchkDelete As Integer
        Dim intKIKAKCD1 As Integer
        Dim intBUMON As Integer
        Dim lngJAN As Long
    End Structure

    Public mintKaisya As Integer
    Public mintTNMTNO As Integer
    Public mstrPGMID As String
    Public mudtKey As Key
    Public mintM_udt_Max As Integer
    Public mudtM() As Line

End Class
