Imports obleTra.obleTra

Public Class CriptografiaTestes

    <Fact>
    Public Sub Get_SHA1_Hash_da_40_digitos_hexadecimais_minusculos()
        Dim Hash As String = New obleTra_Metodos().Get_SHA1_Hash("abc")

        ' SHA-1 of the three ASCII bytes of "abc", expected as 40 lowercase hex characters with no
        ' separators.
        Assert.Equal("a9993e364706816aba3e25717850c26c9cd0d89d", Hash)
    End Sub

End Class
