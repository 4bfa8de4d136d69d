''' <summary>
''' Replaces accented Portuguese letters in a string with unaccented ones, one character at a time,
''' using two lookup strings.
''' </summary>
Module Funcoes

#Region " Tratamentos de Erros "

    Function TirarAcento(ByVal palavra As String) As String

        Dim TEMP As String
        Dim comAcentos As String
        Dim semAcentos As String
        Dim D As Integer
        Dim Y As Integer

        ' Starting from Nothing means an empty input returns Nothing, not an empty string.
        TEMP = Nothing
        ' Both strings line up by position, so 'ã' at index 2 becomes 'a' at index 2.
        comAcentos = "áàãâäéèêëíìîïóòõôöúùûüçÁÀÃÂÄÉÈÊËÍÌÎÏÓÒÕÖÔÚÙÛÜÇ"
        semAcentos = "aaaaaeeeeiiiiooooouuuucAAAAAEEEEIIIIOOOOOUUUUC"

        For D = 0 To palavra.Length - 1
            If comAcentos.IndexOf(Convert.ToChar(palavra.Substring(D, 1))) >= 0 Then
                Y = comAcentos.IndexOf(Convert.ToChar(palavra.Substring(D, 1)))
                TEMP = TEMP & semAcentos.Substring(Y, 1)
            Else
                TEMP = TEMP & palavra.Substring(D, 1)
            End If
        Next

        TirarAcento = TEMP
    End Function

#End Region

End Module
