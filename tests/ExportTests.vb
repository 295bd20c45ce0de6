''' <summary>
''' The rules the CSV export rests on: the given SQL run by the SQL Server stand-in, and the way
''' clsCreateCsvFile writes the result.
''' </summary>
<Collection("database")>
Public Class ExportTests
    Private ReadOnly mDatabase As Database

    Public Sub New(database As Database)
        mDatabase = database
        ' xUnit builds a new instance for each test, so every test starts from empty tables while
        ' all of them share the one Database fixture and its server.
        mDatabase.Reset()
    End Sub

    ''' <summary>A data line's cells, with " shown as ' for reading.</summary>
    Private Shared Function Cells(line As String) As String()
        ' Splits on every comma, so test values contain no commas; with " turned into ', an
        ' expected value of '1' means the cell was written as "1".
        Return line.Replace("""", "'").Split(","c)
    End Function

    <Fact>
    Public Sub CellsAreQuotedAndOnlyExactPlaceholdersAreBlanked()
        ' ZIP_CODE, PHONE, FAX and MAIL hold placeholders and are blanked, while ADDRESS1 "-", the
        ' mobile number and the job's ZIP_CODE "1-" stay: a whole value is matched in particular
        ' columns, never part of one.
        mDatabase.Insert("TBL_CUSTOMER", "CUSTOMER_CD, NAME, ZIP_CODE, ADDRESS1, PHONE, MOBILE, FAX, MAIL",
                         1, "say ""hi""", "-", "-", "--", "090-1234-5678", "--", "@")
        mDatabase.Insert("TBL_JOB", "CUSTOMER_CD, FAMILY_CD, ZIP_CODE, PHONE, DIRECT_TEL, MAIL", 1, 0, "1-", "-", "--", "a@b")
        Dim customer = Cells(mDatabase.Export("chk_tbl_customer")(1))
        ' The stored say "hi" comes out quoted with its inner quotes doubled, "say ""hi""", shown
        ' here with ' in place of ".
        Assert.Equal("'say ''hi'''", customer(1))
        Assert.Equal("''", customer(2))             'NULL
        Assert.Equal("''", customer(3))             'ZIP_CODE "-"
        Assert.Equal("'-'", customer(4))            'ADDRESS1 "-"
        Assert.Equal({"''", "'090-1234-5678'", "''", "''"}, customer.Skip(6).Take(4))  'PHONE "--", MOBILE, FAX "--", MAIL "@"
        Assert.Equal("'1-'", customer(27))          '勤務先 ZIP_CODE
        ' Which placeholder is blanked depends on the column: the job's PHONE keeps "-" while its
        ' DIRECT_TEL "--" is cleared.
        Assert.Equal({"'-'", "''"}, customer.Skip(30).Take(2))    'PHONE "-", DIRECT_TEL "--"
        Assert.Equal("'a@b'", customer(33))
    End Sub

    <Fact>
    Public Sub ATableWithNoRowsGivesTheHeaderOnly()
        Assert.Equal({"""顧客コード"",""ペットコード"",""種類"",""メモ"""}, mDatabase.Export("chk_tbl_customer_pet"))
    End Sub

    <Fact>
    Public Sub RankCodesTakeTheirPrefixesAndOnlyTheCircleMarkIsSet()
        mDatabase.Insert("TBL_MST_CUSTOMER_RANK", "RANK_CD, RANK_NAME", 5, "ゴールド")
        mDatabase.Insert("TBL_MST_RANK", "RANK_CD, RANK_NAME", 2, "A")
        mDatabase.Insert("TBL_CUSTOMER", "CUSTOMER_CD, RANK, ATTRIBUTE, ATTRIBUTE1", 1, "ゴールド", "○", "×")
        mDatabase.Insert("TBL_HOUSE", "HOUSE_CD, CUSTOMER_CD", 1, 1)
        mDatabase.Insert("TBL_BUSINESS", "BUSINESS_CD, HOUSE_CD, CUSTOMER_CD, RANK", 1, 1, 1, "A")
        ' Columns 13 to 17: the rank name ゴールド is looked up to code 5 and prefixed with 3, giving
        ' 35; ATTRIBUTE ○ gives 1, × gives 0, and an attribute never set also gives 0. The
        ' business rank A, code 2, becomes 42.
        Assert.Equal({"'35'", "'ゴールド'", "'1'", "'0'", "'0'"}, Cells(mDatabase.Export("chk_tbl_customer")(1)).Skip(13).Take(5))
        Assert.Equal({"'42'", "'A'"}, Cells(mDatabase.Export("chk_tbl_business")(1)).Skip(17).Take(2))
    End Sub

    <Fact>
    Public Sub GenerationZeroIsKeptAndOthersCountBackFromThisYear()
        mDatabase.Insert("TBL_CUSTOMER_FAMILY", "CUSTOMER_CD, FAMILY_CD, GENERATION", 1, 1, 0)
        mDatabase.Insert("TBL_CUSTOMER_FAMILY", "CUSTOMER_CD, FAMILY_CD, GENERATION", 1, 2, 40)
        Dim family = mDatabase.Export("chk_tbl_customer_family")
        Assert.Equal("'0'", Cells(family(1))(6))
        ' GENERATION 40 turns into the year 40 years before the current one, while 0 passes
        ' through unchanged instead of becoming this year.
        Assert.Equal("'" & (Now.Year - 40) & "'", Cells(family(2))(6))
    End Sub

    <Fact>
    Public Sub IntroducersComeFromTheirOwnRowOrFromTheCustomerAndJob()
        mDatabase.Insert("TBL_CUSTOMER", "CUSTOMER_CD, NAME", 1, "紹介された人")
        mDatabase.Insert("TBL_CUSTOMER", "CUSTOMER_CD, NAME", 2, "紹介した顧客")
        mDatabase.Insert("TBL_CUSTOMER", "CUSTOMER_CD, NAME", 3, "勤務先のない顧客")
        mDatabase.Insert("TBL_JOB", "CUSTOMER_CD, FAMILY_CD, COMPANY_NAME", 2, 0, "山田工務店")
        mDatabase.Insert("TBL_INTRODUCER", "INTRODUCER_CD, INTRODUCER_CUSTOMER_CD, NAME, JOB_COMPANY_NAME", 10, 0, "外部の紹介者", "外部商事")
        mDatabase.Insert("TBL_INTRODUCER", "INTRODUCER_CD, INTRODUCER_CUSTOMER_CD, NAME", 11, 2, "使われない名前")
        mDatabase.Insert("TBL_INTRODUCER", "INTRODUCER_CD, INTRODUCER_CUSTOMER_CD", 12, 3)
        ' Inserted out of order, yet the export lists introducer 10 before 11, and 12, whose
        ' customer 3 has no TBL_JOB row, gives no line.
        For Each introducer In {11, 10, 12}
            mDatabase.Insert("TBL_REL_INTRODUCER", "CUSTOMER_CD, INTRODUCER_CD", 1, introducer)
        Next
        Dim rows = mDatabase.Export("chk_tbl_introducer").Skip(1).Select(Function(line) Cells(line)).ToList()
        ' Introducer 10, with customer code 0, uses its own name and company; 11 takes its name
        ' and company from customer 2 and that customer's job, ignoring its own NAME.
        Assert.Equal({"'1','10','外部の紹介者','外部商事'", "'1','11','紹介した顧客','山田工務店'"},
                     rows.Select(Function(cell) String.Join(",", cell(0), cell(1), cell(2), cell(12))))
    End Sub

    <Fact>
    Public Sub BusinessStatusLabelsDeliveryDateAndStopOrPostponement()
        mDatabase.Insert("TBL_CUSTOMER", "CUSTOMER_CD", 1)
        mDatabase.Insert("TBL_HOUSE", "HOUSE_CD, CUSTOMER_CD", 1, 1)
        For status = 1 To 6
            ' Every business also gets a stop and a postponement row whose day is its status
            ' number, so the expected stop row from status 5 and postponement from status 6 show
            ' that only those statuses export them.
            mDatabase.Insert("TBL_BUSINESS", "BUSINESS_CD, HOUSE_CD, CUSTOMER_CD, STATUS, DELIVERY_DATE", status, 1, 1, status, "2026/01/10")
            mDatabase.Insert("TBL_STOP", "BUSINESS_CD, STOP_DATE, STOP_REASON", status, "2026/02/0" & status, "中止理由")
            mDatabase.Insert("TBL_POSTPONEMENT", "BUSINESS_CD, POSTPONEMENT_DATE, POSTPONEMENT_REASON", status, "2026/03/0" & status, "延期理由")
        Next
        Dim rows = mDatabase.Export("chk_tbl_business").Skip(1).Select(Function(line) Cells(line)).ToList()
        Assert.Equal({"'折衝中'", "'受注'", "'引渡し済'", "'逸注'", "'中止'", "'延期'"}, rows.Select(Function(cell) cell(41)))
        Assert.Equal({"''", "''", "'2026/01/10'", "''", "''", "''"}, rows.Select(Function(cell) cell(60)))
        Assert.Equal({"'',''", "'',''", "'',''", "'',''", "'2026/02/05','中止理由'", "'2026/03/06','延期理由'"},
                     rows.Select(Function(cell) cell(66) & "," & cell(67)))
    End Sub

    <Fact>
    Public Sub NameMasterListsSmdRowsWithAndWithoutTheirSmsChildren()
        mDatabase.Insert("TBL_NAME", "NAME_DIV, SEQ, DIV, NAME", "SMD", 12, "", "屋根")
        mDatabase.Insert("TBL_NAME", "NAME_DIV, SEQ, DIV, NAME", "SMS", 1203, "屋根", "瓦")
        mDatabase.Insert("TBL_NAME", "NAME_DIV, SEQ, DIV, NAME", "SMS", 1204, "屋根", "雨樋")
        mDatabase.Insert("TBL_NAME", "NAME_DIV, SEQ, DIV, NAME", "SMD", 13, "", "外壁")
        mDatabase.Insert("TBL_NAME", "NAME_DIV, SEQ, DIV, NAME", "EGS", 3, "", "チラシ")
        ' Lines are sorted ordinally so the check ignores export order; codes are NAME_DIV
        ' followed by SEQ, and SMD 12, which has SMS children, appears only through them while
        ' childless SMD 13 has its own line.
        Assert.Equal({"'EGS3','','チラシ',''", "'SMD13','','外壁',''", "'SMS1203','','屋根','瓦'", "'SMS1204','','屋根','雨樋'"},
                     mDatabase.Export("chk_tbl_name").Skip(1).Select(Function(line) line.Replace("""", "'")).OrderBy(Function(line) line, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub RankMasterJoinsAttributesAndBothRankTablesInTextOrder()
        For key = 1 To 4
            mDatabase.Insert("TBL_MST_ATTRIBUTE", "ATTRIBUTE_KEY, ATTRIBUTE_NAME", key, "項目" & key)
        Next
        mDatabase.Insert("TBL_MST_CUSTOMER_RANK", "RANK_CD, RANK_NAME, ORD", 5, "B", 2)
        mDatabase.Insert("TBL_MST_CUSTOMER_RANK", "RANK_CD, RANK_NAME, ORD", 10, "A", 1)
        mDatabase.Insert("TBL_MST_RANK", "RANK_CD, RANK_NAME, ORD", 1, "見込み", 1)
        Dim rows = mDatabase.Export("chk_tbl_mst_rank").Skip(1).Select(Function(line) Cells(line)).ToList()
        ' Attribute keys 1 to 4 give 00, 10, 20 and 90; customer ranks become 3 followed by their
        ' code (310, 35) and the rank master 4 followed by its code (41); rows come in text order,
        ' so 310 precedes 35.
        Assert.Equal({"'00','項目1'", "'10','項目2'", "'20','項目3'", "'310','A'", "'35','B'", "'41','見込み'", "'90','項目4'"},
                     rows.Select(Function(cell) cell(0) & "," & If(cell(1) = "''", cell(2), cell(1))))
    End Sub

    <Fact>
    Public Sub AWrongPasswordFailsTheLogin()
        ' The empty server name goes to Definitions.SERVER_NAME; the server answers the wrong
        ' password with the Login failed message.
        Dim cnn As New SelraVel.BaseQuery("garribex_db", "SQLExpress", "wrong", "")
        Dim failure = Assert.Throws(Of SqlClient.SqlException)(Sub() cnn.Open())
        Assert.Contains("Login failed for user 'sa'.", failure.Message)
    End Sub
End Class
