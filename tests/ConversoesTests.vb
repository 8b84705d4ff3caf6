' The conversions that every job rests on, under the pt-BR culture the program runs in.
Public Class ConversoesTests

    <Fact>
    Public Sub MCstrEMCintTratamVaziosENull()
        Assert.Equal("", mCstr(DBNull.Value))
        Assert.Equal("", mCstr("   "))
        Assert.Equal("42", mCstr(42))
        Assert.Equal(0L, mCint(DBNull.Value))
        Assert.Equal(0L, mCint(" "))
        Assert.Equal(0L, mCint("NULL"))
        Assert.Equal(17L, mCint("17"))
        ' mCint gives 0 for DBNull, blank text and the literal "NULL", but other non-numeric text
        ' throws InvalidCastException.
        Assert.Throws(Of InvalidCastException)(Function() mCint("abc"))
    End Sub

    <Fact>
    Public Sub MCdecEMCdateLeemOFormatoBrasileiro()
        Assert.Equal(0D, mCdec(DBNull.Value))
        Assert.Equal(0D, mCdec("NULL"))
        ' Under pt-BR the comma is the decimal mark and dates read day first; empty or "NULL"
        ' dates become 1900-01-01.
        Assert.Equal(12.5D, mCdec("12,5"))
        Assert.Equal(New Date(1900, 1, 1), mCdate(""))
        Assert.Equal(New Date(1900, 1, 1), mCdate("NULL"))
        Assert.Equal(New Date(2020, 12, 25), mCdate("25/12/2020"))
    End Sub

    <Fact>
    Public Sub MCtypeEscreveNumerosEmEnUsEDobraAspas()
        Assert.Equal(DBNull.Value, mCtype(DBNull.Value))
        Assert.Equal(DBNull.Value, mCtype(""))
        Assert.Equal(DBNull.Value, mCtype("NULL"))
        ' mCtype writes numbers with a dot even under pt-BR, wraps values in quotes and doubles
        ' single quotes. False drops both, and empty or "NULL" give DBNull.
        Assert.Equal("'12.5'", mCtype(12.5D))
        Assert.Equal("1234.75", mCtype(1234.75, False))
        Assert.Equal("'d''agua'", mCtype("d'agua"))
        Assert.Equal("d'agua", mCtype("d'agua", False))
    End Sub

End Class
