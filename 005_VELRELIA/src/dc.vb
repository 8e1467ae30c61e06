''' <summary>
''' Card decoding that Trans (plain reader) and CommandesPIC (boards) call as dc.DecodeCarte on the 8
''' characters read, with the coding of config iProg ("E" by default). The callers know only numeric
''' cards: the 3-digit card then the 5-digit ordinal ("CCCOOOOO"), which come back as read (the callers
''' reduce ordinals above 65525); anything else gives "-2" (card read not numeric).
''' </summary>
Friend Module dc
    Function DecodeCarte(ByVal Trame As String, ByVal Codage As String) As String
        If Trame Like "########" Then Return Trame
        Return "-2"
    End Function
End Module
