''' <summary>clsGlobals' conversions to SQL text, each with its fallback.</summary>
Public Class GlobalsTests

    <Fact>
    Public Sub NumberFormatsAndFallbacks()
        Assert.Equal("42", clsGlobals.StringtoNumber(" 00042 ", "9"))
        Assert.Equal("123.45", clsGlobals.StringtoNumber("12345", "3.2"))
        Assert.Equal("123.45", clsGlobals.StringtoNumber("0012345", "5.2"))
        Assert.Equal("1234.567", clsGlobals.StringtoNumber("00001234567", "8.3"))
        Assert.Equal("0", clsGlobals.StringtoNumber("     ", "9"))
        Assert.Equal("0", clsGlobals.StringtoNumber("12A", "9"))
        Assert.Equal("0", clsGlobals.StringtoNumber("123", "5.2"))
        Assert.Equal("0", clsGlobals.StringtoNumber("123", "7.1"))
    End Sub

    <Fact>
    Public Sub DatesAndTimesWithFallbacks()
        Assert.Equal("'2020-1-5'", clsGlobals.StringtoDate("20200105", "yyyymmdd"))
        Assert.Equal("'1900-1-1'", clsGlobals.StringtoDate("        ", "yyyymmdd"))
        Assert.Equal("'1900-1-1'", clsGlobals.StringtoDate("20201399", "yyyymmdd"))
        Assert.Equal("'1900-1-1'", clsGlobals.StringtoDate("201231", "yymmdd"))
        Assert.Equal(" 9:30:5", clsGlobals.StringtoTime("093005", "hhmmss"))
        Assert.Equal(" 0:0:0", clsGlobals.StringtoTime("1230", "hhmmss"))
        Assert.Equal(" 0:0:0", clsGlobals.StringtoTime("", "hhmmss"))
    End Sub

    <Fact>
    Public Sub QuotingDoublesQuotes()
        Assert.Equal("'O''BRIEN'", clsGlobals.StringtoSQL(" O'BRIEN  "))
        Assert.Equal("''", clsGlobals.StringtoSQL(""))
        Assert.Equal("''", clsGlobals.StringtoSQL(Nothing))
        Assert.Equal("O''BRIEN", clsGlobals.StringtoString("O'BRIEN  "))
        Assert.Equal("", clsGlobals.StringtoString(Nothing))
    End Sub

    <Fact>
    Public Sub PhoneAndZipFormats()
        Assert.Equal("'(555) 123-4567'", clsGlobals.StringtoPhone("555/123-4567"))
        Assert.Equal("'(000) 000-0000'", clsGlobals.StringtoPhone("555-12"))
        Assert.Equal("'(000) 000-0000'", clsGlobals.StringtoPhone(""))
        Assert.Equal("'12345-0000'", clsGlobals.StringtoZip("12345    "))
        Assert.Equal("'12345-6789'", clsGlobals.StringtoZip("12345-6789"))
        Assert.Equal("'00000-0000'", clsGlobals.StringtoZip(""))
        Assert.Equal("'00000-0000'", clsGlobals.StringtoZip("62702-12"))
    End Sub

    <Fact>
    Public Sub NamesSplitAtComma()
        Assert.Equal({"'O''NEIL'", "'PAT'"}, clsGlobals.StringtoName("O'NEIL , PAT ", True))
        Assert.Equal({"'PAT'", "'O''NEIL'"}, clsGlobals.StringtoName("O'NEIL, PAT", False))
        Assert.Equal({"'CHER'", "''"}, clsGlobals.StringtoName("CHER", True))
        Assert.Equal({"", ""}, clsGlobals.StringtoName("     ", True))
    End Sub

    <Fact>
    Public Sub BitsMatchTrueValueOnly()
        Assert.Equal("1", clsGlobals.StringtoBit("Y", "Y"))
        Assert.Equal("0", clsGlobals.StringtoBit("y", "Y"))
        Assert.Equal("0", clsGlobals.StringtoBit("", "Y"))
        Assert.Equal("0", clsGlobals.StringtoBit(Nothing, "Y"))
    End Sub

End Class
