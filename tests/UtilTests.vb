''' <summary>Util's public checks and conversions.</summary>
Public Class UtilTests
    ''' <summary>
    ''' xUnit builds a new instance of the test class for each Fact, so every test gets its own
    ''' Util.
    ''' </summary>
    Private ReadOnly mUtil As New SelraVel.Util()

    <Fact>
    Public Sub ThePasswordIsTheFirstLineAndTheFileIsLeftFree()
        ' Passes only if GetPassword returns the first line and has released the file afterwards.
        ' WriteAllText on the same file would throw if it were still held open.
        Dim folder = Database.NewOutputFolder()
        Dim file = Path.Combine(folder, "tcmsdata")
        ' The file is UTF-16 (Encoding.Unicode) with CRLF between lines, so "other" must be
        ' dropped as the second line.
        IO.File.WriteAllText(file, "secret" & vbCrLf & "other", Text.Encoding.Unicode)
        Assert.Equal("secret", mUtil.GetPassword(folder))
        IO.File.WriteAllText(file, "changed", Text.Encoding.Unicode)
    End Sub

    <Fact>
    Public Sub PostcodeChecks()
        ' The second argument acts as a required flag. Empty passes with False and fails with
        ' True. A filled value needs the 3-4 hyphenated shape.
        Assert.True(mUtil.CheckZipCodeFormat("123-4567", True))
        Assert.False(mUtil.CheckZipCodeFormat("1234567", True))
        Assert.True(mUtil.CheckZipCodeFormat("", False))
        Assert.False(mUtil.CheckZipCodeFormat("", True))
        ' The Sub variant accepts empty but otherwise needs the full shape. "123-456" fails
        ' because its last group has three digits.
        Assert.True(mUtil.CheckSubZipCodeFormat(""))
        Assert.True(mUtil.CheckSubZipCodeFormat("123-4567"))
        Assert.False(mUtil.CheckSubZipCodeFormat("123-456"))
    End Sub

    <Fact>
    Public Sub PhoneChecks()
        ' The 2-4-3 number passes the company check but fails CheckPhoneFormat. The 2-5-4 number
        ' does the opposite.
        Assert.True(mUtil.CheckCompanyPhoneFormat("03-1234-567"))
        Assert.False(mUtil.CheckCompanyPhoneFormat("03-12345-6789"))
        Assert.False(mUtil.CheckPhoneFormat("03-1234-567"))
        Assert.True(mUtil.CheckPhoneFormat("03-12345-6789"))
        ' Digits without hyphens are rejected, while a 3-4-4 mobile-style number passes.
        Assert.False(mUtil.CheckSubPhoneFormat("0312345678"))
        Assert.True(mUtil.CheckSubPhoneFormat("090-1234-5678"))
        Assert.True(mUtil.CheckCompanyPhoneFormat("") AndAlso mUtil.CheckPhoneFormat("") AndAlso mUtil.CheckSubPhoneFormat(""))
    End Sub

    <Fact>
    Public Sub DateChecks()
        ' Calendar validity is checked, not just the pattern. 2024 is a leap year, so 2/29 passes
        ' while 2/30 fails.
        Assert.True(mUtil.CheckDateFormat("2024/2/29"))
        Assert.False(mUtil.CheckDateFormat("2024/2/30"))
        Assert.False(mUtil.CheckDateFormat("2024-02-01"))
        Assert.False(mUtil.CheckDateFormat(""))
        ' Empty fails CheckDateFormat but passes the Sub variant. 2023/2/29 fails because 2023 is
        ' not a leap year.
        Assert.True(mUtil.CheckSubDateFormat(""))
        Assert.True(mUtil.CheckSubDateFormat("2024/12/31"))
        Assert.False(mUtil.CheckSubDateFormat("2023/2/29"))
        Assert.False(mUtil.CheckSubDateFormat("2024.1.1"))
    End Sub

    <Fact>
    Public Sub FixedValueChecks()
        ' Each Sub check accepts empty plus a fixed set of values.
        Assert.True({"男", "女", ""}.All(Function(value) mUtil.CheckSubSex(value)))
        Assert.False(mUtil.CheckSubSex("M"))
        Assert.True({"個人", "法人", ""}.All(Function(value) mUtil.CheckSubCorporationKind(value)))
        Assert.False(mUtil.CheckSubCorporationKind("会社"))
        Assert.True({"1", "0", ""}.All(Function(value) mUtil.CheckSubAttribute(value)))
        Assert.False(mUtil.CheckSubAttribute("2"))
        ' Besides "0" and "1", the value "99" is also allowed.
        Assert.True({"1", "0", "99", ""}.All(Function(value) mUtil.CheckSubLivingDiv(value)))
        Assert.False(mUtil.CheckSubLivingDiv("2"))
        Assert.True({"坪", "㎡", ""}.All(Function(value) mUtil.CheckSubUnit(value)))
        Assert.False(mUtil.CheckSubUnit("m2"))
        ' CheckCencelKind and CheckStopPostpone reject empty.
        Assert.True({"価格", "提案内容", "工期(納期)", "その他"}.All(Function(value) mUtil.CheckCencelKind(value)))
        Assert.False(mUtil.CheckCencelKind(""))
        Assert.True({"中止", "延期"}.All(Function(value) mUtil.CheckStopPostpone(value)))
        Assert.False(mUtil.CheckStopPostpone(""))
    End Sub

    <Fact>
    Public Sub NumberAndTextChecks()
        ' Only ASCII digits are accepted, and a leading zero is fine. Signs, decimal points and
        ' full-width digits are rejected.
        Assert.True({"", "0123"}.All(Function(value) mUtil.CheckSubNum(value)))
        Assert.False({"-1", "1.5", "１２"}.Any(Function(value) mUtil.CheckSubNum(value)))
        ' At most one decimal point is allowed, at either end or in the middle. A minus sign is
        ' rejected.
        Assert.True({"", "12.5", "12.", ".5"}.All(Function(value) mUtil.CheckSubFlowNum(value)))
        Assert.False({"1.2.3", "-1"}.Any(Function(value) mUtil.CheckSubFlowNum(value)))
        ' A minus sign is accepted only in the leading position.
        Assert.True({"", "-12", "12"}.All(Function(value) mUtil.CheckSubMinusNum(value)))
        Assert.False({"1-2", "1.5"}.Any(Function(value) mUtil.CheckSubMinusNum(value)))
        ' Only half-width letters and digits pass. Hyphens and full-width letters fail.
        Assert.True({"", "abc123"}.All(Function(value) mUtil.checkEisuu(value)))
        Assert.False({"abc-1", "ａｂｃ"}.Any(Function(value) mUtil.checkEisuu(value)))
        ' Full-width katakana, the long vowel mark and the full-width space pass. Half-width kana,
        ' hiragana and Latin letters fail.
        Assert.True({"", "カタカナー", "カナ　カナ"}.All(Function(value) mUtil.checkZenkakuKana(value)))
        Assert.False({"ｶﾀｶﾅ", "ひらがな", "カナa"}.Any(Function(value) mUtil.checkZenkakuKana(value)))
        ' Length counts characters, so three kana at a limit of 3 pass and four fail.
        Assert.True(mUtil.CheckLength("あいう", 3))
        Assert.False(mUtil.CheckLength("あいうえ", 3))
        ' An address without "@" fails. A 53-character address with "@" also fails, so a length
        ' bound applies as well.
        Assert.True({"", "a@b"}.All(Function(value) mUtil.CheckSubMailFormat(value)))
        Assert.False({"ab", New String("a"c, 51) & "@b"}.Any(Function(value) mUtil.CheckSubMailFormat(value)))
    End Sub

    <Fact>
    Public Sub GenerationsAndRoundingDown()
        ' "0" and "不明" both map to last year. CheckGeneration passes a given year through, whereas
        ' GetGeneration reads its input as years ago: "10" becomes the current year minus 10.
        Dim lastYear = (Now.Year - 1).ToString()
        Assert.Equal("1980", mUtil.CheckGeneration("1980"))
        Assert.Equal({lastYear, lastYear}, {"0", "不明"}.Select(Function(value) mUtil.CheckGeneration(value)))
        Assert.Equal((Now.Year - 10).ToString(), mUtil.GetGeneration("10"))
        Assert.Equal({lastYear, lastYear}, {"0", "不明"}.Select(Function(value) mUtil.GetGeneration(value)))
        ' Rounding truncates toward zero, so -1.29 becomes -1.2, not -1.3. The 10 is the decimal
        ' precision used for the comparison.
        Assert.Equal(1.2, mUtil.ToRoundDown(1.29, 1), 10)
        Assert.Equal(-1.2, mUtil.ToRoundDown(-1.29, 1), 10)
    End Sub

    <Fact>
    Public Sub DataRowConversionsAndPlaceholders()
        ' An Object column lets the table hold DBNull, an empty string and "1". DBNull converts to
        ' 0, "", "" and False; "1" converts to 1, "1", "1" and True.
        Dim table As New DataTable()
        table.Columns.Add("value", GetType(Object))
        Dim empty = table.Rows.Add(DBNull.Value)
        Dim blank = table.Rows.Add("")
        Dim filled = table.Rows.Add("1")
        Assert.Equal(0, mUtil.ConvertNullToInt(empty, "value"))
        Assert.Equal(1, mUtil.ConvertNullToInt(filled, "value"))
        Assert.Equal({"", "1"}, {mUtil.ConvertNullToString(empty, "value"), mUtil.ConvertNullToString(filled, "value")})
        Assert.Equal({"", "1"}, {mUtil.ConvertNullToDate(empty, "value"), mUtil.ConvertNullToDate(filled, "value")})
        Assert.False(mUtil.ConvertNullToBoolean(empty, "value"))
        Assert.True(mUtil.ConvertNullToBoolean(filled, "value"))

        ' Each FromOld helper returns its placeholder text for both DBNull and blank values, and
        ' the stored value otherwise.
        Dim placeholders As New Dictionary(Of String, Func(Of DataRow, String)) From {
            {"ミニュウリョク", Function(row) mUtil.CheckMustKanaFromOld(row, "value")},
            {"000-0000", Function(row) mUtil.CheckMustZipFromOld(row, "value")},
            {"未入力", Function(row) mUtil.CheckMustStringItemFromOld(row, "value")},
            {"00-0000-0000", Function(row) mUtil.CheckMustPhoneFromOld(row, "value")}}
        For Each placeholder In placeholders
            Assert.Equal({placeholder.Key, placeholder.Key, "1"}, {empty, blank, filled}.Select(placeholder.Value))
        Next
        ' Each single quote is doubled.
        Assert.Equal("a''b", mUtil.CheckTextEscape("a'b"))
    End Sub
End Class
