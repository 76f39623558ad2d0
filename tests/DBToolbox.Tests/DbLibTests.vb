Imports Xunit

Public Class DbLibTests

    <Fact>
    Public Sub FlagsTurnIntoYNAndBack()
        Assert.Equal("Y", DbLib.BoolToChar(True))
        Assert.Equal("N", DbLib.BoolToChar(False))
        For Each Flag As String In {"Y", "y", "T", "t", "1"}
            Assert.True(DbLib.CharToBool(Flag))
        Next
        Assert.False(DbLib.CharToBool("N"))
        Assert.False(DbLib.CharToBool("0"))
    End Sub

    <Fact>
    Public Sub CharToBoolTakesOneCharacterOnly()
        Assert.Throws(Of ArgumentException)(Function() DbLib.CharToBool(""))
        Assert.Throws(Of ArgumentException)(Function() DbLib.CharToBool(CStr(Nothing)))
        Assert.Throws(Of ArgumentException)(Function() DbLib.CharToBool("YY"))
        ' the Object form trims first, and DBNull becomes "", which is refused
        Assert.True(DbLib.CharToBool(CObj(" y ")))
        Assert.Throws(Of ArgumentException)(Function() DbLib.CharToBool(CObj(DBNull.Value)))
    End Sub

    <Fact>
    Public Sub ToBooleanReadsNumbersAndY()
        Assert.True(DbLib.ToBoolean(2))
        Assert.True(DbLib.ToBoolean("-1"))
        Assert.False(DbLib.ToBoolean(0))
        Assert.True(DbLib.ToBoolean("y"))
        Assert.False(DbLib.ToBoolean("T"))
        Assert.False(DbLib.ToBoolean(DBNull.Value))
        Assert.Null(DbLib.ToBooleanNull(DBNull.Value))
        Assert.True(DbLib.ToBooleanNull("Y"))
    End Sub

    <Fact>
    Public Sub NumbersOrMinValue()
        Assert.Equal(12.5D, DbLib.ToDecimal(12.5))
        Assert.Equal(42, DbLib.ToInteger("42"))
        Assert.Equal(5000000000L, DbLib.ToLong("5000000000"))
        Assert.Equal(Decimal.MinValue, DbLib.ToDecimal(DBNull.Value))
        Assert.Equal(Integer.MinValue, DbLib.ToInteger("x"))
        Assert.Equal(Long.MinValue, DbLib.ToLong(Nothing))
    End Sub

    <Fact>
    Public Sub NullNumbersGiveNothingForNullAndRefuseText()
        Assert.Equal(7D, DbLib.ToDecimalNull(7).Value)
        Assert.Equal(7, DbLib.ToIntegerNull("7").Value)
        Assert.Equal(7L, DbLib.ToLongNull(7).Value)
        Assert.Null(DbLib.ToDecimalNull(Nothing))
        Assert.Null(DbLib.ToIntegerNull(DBNull.Value))
        Assert.Null(DbLib.ToLongNull(DBNull.Value))
        Assert.Throws(Of ArgumentException)(Function() DbLib.ToDecimalNull("x"))
        Assert.Throws(Of ArgumentException)(Function() DbLib.ToIntegerNull("x"))
        Assert.Throws(Of ArgumentException)(Function() DbLib.ToLongNull("x"))
    End Sub

    <Fact>
    Public Sub DatesOrMinValue()
        Dim Day As New DateTime(2024, 3, 5, 23, 59, 59)
        Assert.Equal(Day, DbLib.ToDateTime("2024-03-05 23:59:59"))
        Assert.Equal(Date.MinValue, DbLib.ToDateTime("not a date"))
        Assert.Equal(Day, DbLib.ToDateTimeNull(Day).Value)
        Assert.Null(DbLib.ToDateTimeNull(DBNull.Value))
        Assert.Throws(Of ArgumentException)(Function() DbLib.ToDateTimeNull("not a date"))
    End Sub

    <Fact>
    Public Sub TextIsTrimmed()
        Assert.Equal("a b", DbLib.ToStr(" a b "))
        Assert.Equal("", DbLib.ToStr(DBNull.Value))
        Assert.Equal("a", DbLib.ToStrNull(" a "))
        Assert.Null(DbLib.ToStrNull(DBNull.Value))
    End Sub

    <Fact>
    Public Sub XmlIsParsedOrNothing()
        Assert.Equal("1", DbLib.GetXMLValue("<a><b>1</b></a>").SelectSingleNode("/a/b").InnerText)
        Assert.Null(DbLib.GetXMLValue("<a>"))
        Assert.Null(DbLib.GetXMLValue(Nothing))
    End Sub

End Class
