' Exports one group of database records at a time to a Shift_JIS CSV file. CreateCsvFile takes a
' process-type key and passes it to getDataSetByProc, which turns the key into a fixed SELECT and
' runs it through the BaseQuery kept from construction. It then passes the same key to
' getCsvFileFullName, which builds a timestamped path under the output folder and returns the
' matching array of Japanese header titles. Each header and data cell goes through getWriteString,
' which quotes it and blanks a few placeholder values. The output folder set in the constructor is
' used both for the file paths and for the error log written when a query fails. Header titles and
' query columns are kept in step only by hand, so each key's SQL column list and title array must
' match in count and order.
Imports System.IO

''' <summary>
''' Holds no state beyond the two constructor values, so one instance can export several process
''' types in turn, each call building its own DataSet and its own file.
''' </summary>
Public Class clsCreateCsvFile
    'フィールド定義領域
    Private mOutputPath As String
    ''' <summary>
    ''' Reference to the query object supplied by the caller; only getDataSetByProc uses it, and
    ''' this class never opens, closes or disposes it.
    ''' </summary>
    Private mDBConnection As BaseQuery

#Region "プロシージャタイプ定数クラス"
    'データエクスポート画面のプロシージャタイプ定数格納クラス
    Public Class cProcType
        ''' <summary>
        ''' Form1 passes these to CreateCsvFile, and getDataSetByProc and getCsvFileFullName select
        ''' the query and the file by them.
        ''' </summary>
        Public Const PROC_TYPE_TBL_CUSTOMER As String = "chk_tbl_customer"
        Public Const PROC_TYPE_TBL_CUSTOMER_FAMILY As String = "chk_tbl_customer_family"
        Public Const PROC_TYPE_TBL_CUSTOMER_PET As String = "chk_tbl_customer_pet"
        Public Const PROC_TYPE_TBL_INTRODUCER As String = "chk_tbl_introducer"
        Public Const PROC_TYPE_TBL_CUSTOMER_HISTORY As String = "chk_tbl_customer_history"
        Public Const PROC_TYPE_TBL_HOUSE As String = "chk_tbl_house"
        Public Const PROC_TYPE_TBL_DIAGNOSIS As String = "chk_tbl_diagnosis"
        Public Const PROC_TYPE_TBL_BUSINESS As String = "chk_tbl_business"
        Public Const PROC_TYPE_TBL_SUBCONTRACTOR As String = "chk_tbl_subcontractor"
        Public Const PROC_TYPE_TBL_APPLIANCE As String = "chk_tbl_appliance"
        Public Const PROC_TYPE_TBL_MST_GROUP As String = "chk_tbl_mst_group"
        Public Const PROC_TYPE_TBL_MST_PERSON As String = "chk_tbl_mst_person"
        Public Const PROC_TYPE_TBL_MST_RANK As String = "chk_tbl_mst_rank"
        Public Const PROC_TYPE_TBL_MST_SUBCONTRACTOR As String = "chk_tbl_mst_subcontractor"
        Public Const PROC_TYPE_TBL_MST_PRODUCT As String = "chk_tbl_mst_product"
        Public Const PROC_TYPE_TBL_NAME As String = "chk_tbl_name"
        Public Const PROC_TYPE_TBL_MEMO As String = "chk_tbl_memo"
    End Class
#End Region

    'コンストラクタ
    Public Sub New(output_path As String, ByRef db_conn As BaseQuery)
        ' Neither value is checked here; both are kept for the life of the instance and read on
        ' every CreateCsvFile call.
        mOutputPath = output_path
        mDBConnection = db_conn
    End Sub

    ''' <summary>
    ''' Runs the query before building the file name, so the timestamp in the name is taken after
    ''' the data has been read, and a failing query leaves no file behind. The file is created even
    ''' when the query returns no rows, and then holds only the header line.
    ''' </summary>
    Public Function CreateCsvFile(proc_type As String) As Integer
        Dim result As Integer
        Dim ds As DataSet = getDataSetByProc(proc_type)
        ' Placeholder of two slots; getCsvFileFullName replaces the whole array through its ByRef
        ' parameter. For an unknown proc_type the array is left as is, but the path also stays
        ' empty, and the StreamWriter constructor throws before any header is written.
        Dim titles(1) As String 'タイトル行格納用配列
        Dim output_csv_path As String = getCsvFileFullName(proc_type, titles)


        ' Reads only the first table of the DataSet, so SelectSql is relied on to fill Tables(0);
        ' if there were no table, this index would throw. Both branches write the same header, and
        ' only this branch adds data lines.
        If ds.Tables(0).Rows.Count > 0 Then
            'CSVファイルオープン
            Dim TextEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
            ' Append is False, so an existing file of the same name is overwritten. Names differ
            ' only by a timestamp with one-second resolution, so two exports of one type within
            ' the same second keep only the later file. StreamWriter does not create folders, so
            ' the target subfolder must already exist or a DirectoryNotFoundException is raised.
            Using sw As New StreamWriter(output_csv_path, False, TextEnc)

                'タイトル行出力
                Dim count As Integer
                ' Every title except the last gets a trailing comma and the last gets CRLF, so N
                ' titles give N quoted cells and N-1 separators. Titles pass an empty column name,
                ' which never contains ZIP_CODE, PHONE or MAIL, so they are only quoted.
                For count = 0 To titles.Length - 1
                    If count <> titles.Length - 1 Then
                        sw.Write(getWriteString(titles(count), "") & ",")
                    Else
                        sw.Write(getWriteString(titles(count), "") & vbCrLf)
                    End If
                Next

                'DATA行出力
                Dim DataCount As Integer
                ' Data rows take their width from the DataTable, not from titles, so a query whose
                ' column count drifts from its title array still writes without error but under
                ' the wrong headers. For the customer export, both sides hold 35 entries.
                Dim ColmnCount As Integer = ds.Tables(0).Columns.Count
                Dim dr As DataRow


                For DataCount = 0 To ds.Tables(0).Rows.Count - 1
                    dr = ds.Tables(0).Rows(DataCount)

                    ' Cells are read by position, and each cell's column name is passed along so
                    ' that getWriteString can blank placeholder values in postal-code, phone and
                    ' mail columns.
                    For count = 0 To ColmnCount - 1
                        If count <> ColmnCount - 1 Then
                            sw.Write(getWriteString(dr(count), ds.Tables(0).Columns(count).ColumnName) & ",")
                        Else
                            sw.Write(getWriteString(dr(count), ds.Tables(0).Columns(count).ColumnName) & vbCrLf)
                        End If
                    Next
                Next

                sw.Close()
            End Using
        Else
            ' Zero-row case: the same file creation and header loop as above, without the data
            ' section, so an empty table still yields a one-line CSV.
            Dim TextEnc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
            Using sw As New StreamWriter(output_csv_path, False, TextEnc)

                'タイトル行出力
                Dim count As Integer
                For count = 0 To titles.Length - 1

                    If count <> titles.Length - 1 Then
                        sw.Write(getWriteString(titles(count), "") & ",")
                    Else
                        sw.Write(getWriteString(titles(count), "") & vbCrLf)
                    End If

                Next
                sw.Close()
            End Using
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds one fixed SELECT per proc_type and fills a new DataSet through mDBConnection; the SQL
    ''' text comes only from literals and Definitions.eStatus values, never from proc_type itself.
    ''' Many queries turn stored display text back into master codes by joining on names, and GROUP
    ''' BY with MIN folds away the extra rows such name joins produce, keeping the smallest matching
    ''' code.
    ''' </summary>
    Private Function getDataSetByProc(proc_type As String) As DataSet
        Dim ds As DataSet = New DataSet()
        Dim SQL As String = ""

        Select Case proc_type
            ' Customer export: the base row with its own work details (FAMILY_CD 0) and the
            ' customer rank code resolved from the stored rank name.
            Case cProcType.PROC_TYPE_TBL_CUSTOMER
                SQL = ""
                SQL += " SELECT "
                SQL += " A.CUSTOMER_CD, "
                SQL += " A.NAME, "
                SQL += " A.NAME_KANA, "
                SQL += " A.ZIP_CODE, "
                SQL += " A.ADDRESS1, "
                SQL += " A.ADDRESS2, "
                SQL += " A.PHONE, "
                SQL += " A.MOBILE, "
                SQL += " A.FAX, "
                SQL += " A.MAIL, "
                SQL += " A.BIRTHDAY, "
                SQL += " A.SEX, "
                SQL += " A.CORPORATION_KIND, "
                ' Rank codes are rebuilt in the form the rank-master export gives customer ranks,
                ' '3' followed by the numeric code, so RANK_CD 5 becomes '35'. MIN compares
                ' strings, so if two ranks share one name, '310' is chosen over '35'.
                SQL += " MIN('3' + CAST(C.RANK_CD AS VARCHAR)) AS RANK_CD, "
                SQL += " A.RANK, "
                ' Flags stored as ○ become '1'. Any other value, NULL included, falls to ELSE and
                ' becomes '0', because NULL = '○' is never true.
                SQL += " CASE WHEN A.ATTRIBUTE = '○' THEN '1' ELSE '0' END AS ATTRIBUTE, "
                SQL += " CASE WHEN A.ATTRIBUTE1 = '○' THEN '1' ELSE '0' END AS ATTRIBUTE1, "
                SQL += " CASE WHEN A.ATTRIBUTE2 = '○' THEN '1' ELSE '0' END AS ATTRIBUTE2, "
                SQL += " A.SALESMAN_GROUP_CD, "
                SQL += " A.SALESMAN_GROUP_NAME, "
                SQL += " A.SALESMAN_CD, "
                SQL += " A.SALESMAN_NAME, "
                SQL += " A.MEMO AS CUS_MEMO, "
                SQL += " B.OCCUPATION, "
                SQL += " B.COMPANY_NAME, "
                SQL += " B.SECTION, "
                SQL += " B.POST, "
                SQL += " B.ZIP_CODE, "
                SQL += " B.ADDRESS1, "
                SQL += " B.ADDRESS2, "
                SQL += " B.PHONE, "
                SQL += " B.DIRECT_TEL, "
                SQL += " B.FAX, "
                SQL += " B.MAIL, "
                SQL += " B.MEMO "
                SQL += " FROM "
                SQL += " TBL_CUSTOMER AS A "
                ' The FAMILY_CD = 0 test sits in the ON clause, so customers without such a
                ' TBL_JOB row are kept with NULL work columns, which getWriteString writes as
                ' empty quoted cells.
                SQL += " LEFT JOIN TBL_JOB AS B ON A.CUSTOMER_CD = B.CUSTOMER_CD AND B.FAMILY_CD = 0 "
                ' Matched by rank name, not by code; an unmatched name leaves RANK_CD NULL and an
                ' empty cell.
                SQL += " LEFT JOIN TBL_MST_CUSTOMER_RANK AS C ON A.RANK = C.RANK_NAME "
                ' Every non-aggregated column is listed so that MIN can fold the rank join. Two
                ' FAMILY_CD 0 job rows with different values would still give two lines for one
                ' customer.
                SQL += " GROUP BY A.CUSTOMER_CD, A.NAME, A.NAME_KANA, A.ZIP_CODE, A.ADDRESS1, A.ADDRESS2, A.PHONE, A.MOBILE, A.FAX, A.MAIL, A.BIRTHDAY, A.SEX, A.CORPORATION_KIND, A.RANK, A.ATTRIBUTE, A.ATTRIBUTE1, A.ATTRIBUTE2, A.SALESMAN_GROUP_CD, A.SALESMAN_GROUP_NAME, A.SALESMAN_CD, A.SALESMAN_NAME, A.MEMO, B.OCCUPATION, B.COMPANY_NAME, B.SECTION, B.POST, B.ZIP_CODE, B.ADDRESS1, B.ADDRESS2, B.PHONE, B.DIRECT_TEL, B.FAX, B.MAIL, B.MEMO "
                SQL += " ORDER BY A.CUSTOMER_CD ASC"

            ' One line per family member, sorted by customer and then family code.
            Case cProcType.PROC_TYPE_TBL_CUSTOMER_FAMILY
                SQL = ""
                SQL += " SELECT "
                SQL += " A.CUSTOMER_CD, "
                SQL += " A.FAMILY_CD, "
                SQL += " A.NAME, "
                SQL += " A.NAME_KANA, "
                SQL += " A.RELATION, "
                SQL += " A.BIRTHDAY, "
                ' A stored GENERATION of 0 is kept as 0. Any other value is subtracted from the
                ' database server's current year, so a stored 30 is written as this year minus 30.
                SQL += " CASE WHEN A.GENERATION = 0 THEN 0 ELSE YEAR(GETDATE()) - A.GENERATION END AS GENERATION, "
                SQL += " A.INPUT_DATE, "
                SQL += " A.SEX, "
                SQL += " A.LIVING_DIV, "
                SQL += " A.MEMO AS FAMILY_MEMO, "
                SQL += " B.OCCUPATION, "
                SQL += " B.COMPANY_NAME, "
                SQL += " B.SECTION, "
                SQL += " B.POST, "
                SQL += " B.ZIP_CODE, "
                SQL += " B.ADDRESS1, "
                SQL += " B.ADDRESS2, "
                SQL += " B.PHONE, "
                SQL += " B.DIRECT_TEL, "
                SQL += " B.FAX, "
                SQL += " B.MAIL, "
                SQL += " B.MEMO "
                SQL += " FROM "
                SQL += " TBL_CUSTOMER_FAMILY AS A"
                ' Joins on both CUSTOMER_CD and FAMILY_CD, so each family member gets only their
                ' own work row; members without one keep NULL work columns.
                SQL += " LEFT JOIN TBL_JOB AS B ON A.CUSTOMER_CD = B.CUSTOMER_CD AND A.FAMILY_CD = B.FAMILY_CD "
                SQL += " ORDER BY A.CUSTOMER_CD ASC, A.FAMILY_CD ASC"

            ' Pet rows are exported as stored, with no lookups.
            Case cProcType.PROC_TYPE_TBL_CUSTOMER_PET
                SQL = ""
                SQL += " SELECT "
                SQL += " A.CUSTOMER_CD, "
                SQL += " A.PET_CD, "
                SQL += " A.KIND, "
                SQL += " A.MEMO "
                SQL += " FROM "
                SQL += " TBL_CUSTOMER_PET AS A"
                SQL += " ORDER BY A.CUSTOMER_CD, A.PET_CD"

            ' Two result sets joined by UNION ALL. Introducers with INTRODUCER_CUSTOMER_CD = 0
            ' take their details from TBL_INTRODUCER itself. The others are existing customers,
            ' whose details come from TBL_CUSTOMER and their FAMILY_CD 0 work row. The second half
            ' aliases its work columns to the JOB_ names so both halves line up column by column
            ' under the first half's names.
            Case cProcType.PROC_TYPE_TBL_INTRODUCER
                SQL = ""
                SQL += "  SELECT "
                SQL += " A.CUSTOMER_CD, "
                SQL += " C.INTRODUCER_CD, "
                SQL += " C.NAME, "
                SQL += " C.NAME_KANA, "
                SQL += " C.ZIP_CODE, "
                SQL += " C.ADDRESS1, "
                SQL += " C.ADDRESS2, "
                SQL += " C.PHONE, "
                SQL += " C.MOBILE, "
                SQL += " C.FAX, "
                SQL += " C.MEMO, "
                SQL += " C.JOB_OCCUPATION, "
                SQL += " C.JOB_COMPANY_NAME, "
                SQL += " C.JOB_SECTION, "
                SQL += " C.JOB_POST, "
                SQL += " C.JOB_ZIP_CODE, "
                SQL += " C.JOB_ADDRESS1, "
                SQL += " C.JOB_ADDRESS2, "
                SQL += " C.JOB_PHONE, "
                SQL += " C.JOB_DIRECT_TEL, "
                SQL += " C.JOB_FAX, "
                SQL += " C.JOB_MAIL, "
                SQL += " C.JOB_MEMO "
                SQL += " FROM "
                SQL += " TBL_CUSTOMER AS A INNER JOIN "
                SQL += " TBL_REL_INTRODUCER AS B ON A.CUSTOMER_CD = B.CUSTOMER_CD INNER JOIN "
                SQL += " TBL_INTRODUCER AS C ON B.INTRODUCER_CD = C.INTRODUCER_CD AND C.INTRODUCER_CUSTOMER_CD = 0 "
                SQL += " UNION ALL "
                SQL += " SELECT "
                SQL += " A.CUSTOMER_CD, "
                SQL += " C.INTRODUCER_CD, "
                SQL += " D.NAME, "
                SQL += " D.NAME_KANA, "
                SQL += " D.ZIP_CODE, "
                SQL += " D.ADDRESS1, "
                SQL += " D.ADDRESS2, "
                SQL += " D.PHONE, "
                SQL += " D.MOBILE, "
                SQL += " D.FAX, "
                SQL += " D.MEMO, "
                SQL += " E.OCCUPATION AS JOB_OCCUPATION, "
                SQL += " E.COMPANY_NAME AS JOB_COMPANY_NAME, "
                SQL += " E.SECTION AS JOB_SECTION, "
                SQL += " E.POST AS JOB_POST, "
                SQL += " E.ZIP_CODE AS JOB_ZIP_CODE, "
                SQL += " E.ADDRESS1 AS JOB_ADDRESS1, "
                SQL += " E.ADDRESS2 AS JOB_ADDRESS2, "
                SQL += " E.PHONE AS JOB_PHONE, "
                SQL += " E.DIRECT_TEL AS JOB_DIRECT_TEL, "
                SQL += " E.FAX AS JOB_FAX, "
                SQL += " E.MAIL AS JOB_MAIL, "
                SQL += " E.MEMO AS JOB_MEMO"
                SQL += " FROM "
                SQL += " TBL_CUSTOMER AS A "
                SQL += " INNER JOIN TBL_REL_INTRODUCER AS B ON A.CUSTOMER_CD = B.CUSTOMER_CD "
                SQL += " INNER JOIN TBL_INTRODUCER AS C ON B.INTRODUCER_CD = C.INTRODUCER_CD AND C.INTRODUCER_CUSTOMER_CD <> 0 "
                SQL += " INNER JOIN TBL_CUSTOMER AS D ON C.INTRODUCER_CUSTOMER_CD = D.CUSTOMER_CD "
                ' An inner join, so a customer-introducer with no FAMILY_CD 0 work row does not
                ' appear at all, unlike the LEFT JOIN used in the customer export.
                SQL += " INNER JOIN TBL_JOB AS E ON D.CUSTOMER_CD = E.CUSTOMER_CD AND E.FAMILY_CD = 0 "
                ' Bare output names are used because this ORDER BY applies to the whole UNION
                ' result, sorting both halves together by customer and then introducer code.
                SQL += " ORDER BY CUSTOMER_CD ASC, INTRODUCER_CD ASC"

            ' History rows keep their stored text and add the resolved codes, with each code
            ' column placed just before its text column.
            Case cProcType.PROC_TYPE_TBL_CUSTOMER_HISTORY
                SQL = ""
                SQL += " SELECT                 "
                SQL += " A.CUSTOMER_CD, "
                SQL += " A.HISTORY_CD, "
                SQL += " A.BUSINESS_DATE, "
                ' The sales-promotion code is the TBL_NAME division joined to its sequence number,
                ' found by matching the stored kind text; an 'EGS' row with SEQ 12 yields 'EGS12'.
                SQL += " MIN(B.NAME_DIV + CAST(B.SEQ AS VARCHAR)) AS BUSINESS_KIND_CD, "
                SQL += " A.BUSINESS_KIND, "
                SQL += " A.SUBJECT, "
                ' Group and person codes are also looked up by name. MIN keeps one code when a
                ' name occurs more than once in the master, and gives NULL when the name is not
                ' found.
                SQL += " MIN(C.GROUP_CD) AS SALESMAN_GROUP_CD, "
                SQL += " A.SALESMAN_GROUP_NAME, "
                SQL += " MIN(D.PERSON_CD) AS SALESMAN_CD, "
                SQL += " A.SALESMAN, "
                SQL += " A.MEMO "
                SQL += " FROM "
                SQL += " TBL_CUSTOMER_HISTORY AS A "
                SQL += " LEFT JOIN TBL_NAME AS B ON B.NAME_DIV = 'EGS' AND A.BUSINESS_KIND = B.NAME"
                SQL += " LEFT JOIN TBL_MST_GROUP AS C ON A.SALESMAN_GROUP_NAME = C.GROUP_NAME"
                SQL += " LEFT JOIN TBL_MST_PERSON AS D ON A.SALESMAN = D.NAME"
                SQL += " GROUP BY A.CUSTOMER_CD, A.HISTORY_CD, A.BUSINESS_DATE, A.BUSINESS_KIND, A.SUBJECT, A.SALESMAN_GROUP_NAME, A.SALESMAN, A.MEMO "
                SQL += " ORDER BY A.CUSTOMER_CD ASC, A.HISTORY_CD ASC"

            ' Each coded house attribute has its own TBL_NAME alias filtered by a different
            ' NAME_DIV, so the same text in two lists cannot cross-match. Land and building units
            ' both use the 'TTN' list, through the separate aliases G and H.
            Case cProcType.PROC_TYPE_TBL_HOUSE
                SQL = ""
                SQL += " SELECT "
                SQL += " A.HOUSE_CD, "
                SQL += " A.CUSTOMER_CD, "
                SQL += " A.HOUSE_NAME, "
                SQL += " A.ZIP_CODE, "
                SQL += " A.ADDRESS, "
                SQL += " A.ADDRESS2, "
                SQL += " A.PHONE, "
                SQL += " A.FAX, "
                SQL += " MIN(B.NAME_DIV + CAST(B.SEQ AS VARCHAR)) AS POSSESSION_CD, "
                SQL += " A.POSSESSION, "
                SQL += " MIN(C.NAME_DIV + CAST(C.SEQ AS VARCHAR)) AS BUILDING_TYPE_CD, "
                SQL += " A.BUILDING_TYPE, "
                SQL += " MIN(D.NAME_DIV + CAST(D.SEQ AS VARCHAR)) AS MAKER_CD, "
                SQL += " A.MAKER, "
                SQL += " MIN(E.NAME_DIV + CAST(E.SEQ AS VARCHAR)) AS BUILDING_STRUCTURE_CD, "
                SQL += " A.BUILDING_STRUCTURE, "
                SQL += " A.BUILD_YEARS, "
                SQL += " MIN(F.NAME_DIV + CAST(F.SEQ AS VARCHAR)) AS LAYOUT_CD, "
                SQL += " A.LAYOUT, "
                SQL += " A.LAND_AREA, "
                SQL += " MIN(G.NAME_DIV + CAST(G.SEQ AS VARCHAR)) AS LAND_UNIT_CD, "
                SQL += " A.LAND_UNIT, "
                SQL += " A.BUILDING_AREA, "
                SQL += " MIN(H.NAME_DIV + CAST(H.SEQ AS VARCHAR)) AS BUILDING_UNIT_CD, "
                SQL += " A.BUILDING_UNIT, "
                SQL += " A.PARKING, "
                SQL += " A.MEMO AS HOUSE_MEMO, "
                SQL += " A.COMMON_ID "
                SQL += " FROM "
                SQL += " TBL_HOUSE AS A "
                SQL += " LEFT JOIN TBL_NAME AS B ON B.NAME_DIV = 'SKT' AND A.POSSESSION = B.NAME"
                SQL += " LEFT JOIN TBL_NAME AS C ON C.NAME_DIV = 'KKT' AND A.BUILDING_TYPE = C.NAME"
                SQL += " LEFT JOIN TBL_NAME AS D ON D.NAME_DIV = 'HMK' AND A.MAKER = D.NAME"
                SQL += " LEFT JOIN TBL_NAME AS E ON E.NAME_DIV = 'KKZ' AND A.BUILDING_STRUCTURE = E.NAME"
                SQL += " LEFT JOIN TBL_NAME AS F ON F.NAME_DIV = 'MDR' AND A.LAYOUT = F.NAME"
                SQL += " LEFT JOIN TBL_NAME AS G ON G.NAME_DIV = 'TTN' AND A.LAND_UNIT = G.NAME"
                SQL += " LEFT JOIN TBL_NAME AS H ON H.NAME_DIV = 'TTN' AND A.BUILDING_UNIT = H.NAME"
                SQL += " GROUP BY A.HOUSE_CD, A.CUSTOMER_CD, A.HOUSE_NAME, A.ZIP_CODE, A.ADDRESS, A.ADDRESS2, A.PHONE, A.FAX, A.POSSESSION, A.BUILDING_TYPE, A.MAKER, A.BUILDING_STRUCTURE, A.BUILD_YEARS, A.LAYOUT, A.LAND_AREA, A.LAND_UNIT, A.BUILDING_AREA, A.BUILDING_UNIT, A.PARKING, A.MEMO, A.COMMON_ID "
                SQL += " ORDER BY A.CUSTOMER_CD ASC, A.HOUSE_CD ASC"

            ' Diagnosis rows resolve group, person and bottom-class codes; TOP_CLASS is exported
            ' as text only.
            Case cProcType.PROC_TYPE_TBL_DIAGNOSIS
                SQL = ""
                SQL += " SELECT "
                SQL += " A.HOUSE_CD, "
                SQL += " A.SEQUENCE_NUM, "
                SQL += " A.CUSTOMER_CD, "
                SQL += " A.DIAGNOSIS_DATE, "
                SQL += " MIN(B.GROUP_CD) AS DIAGNOSIS_GROUP_CD, "
                SQL += " A.DIAGNOSIS_GROUP_NAME, "
                SQL += " MIN(C.PERSON_CD) AS DIAGNOSIS_PERSON_CD, "
                SQL += " A.DIAGNOSIS_PERSON, "
                SQL += " MIN(E.NAME_DIV + CAST(E.SEQ AS VARCHAR)) AS BOTTOM_CLASS_CD, "
                SQL += " A.TOP_CLASS, "
                SQL += " A.BOTTOM_CLASS, "
                SQL += " A.CONTENTS "
                SQL += " FROM "
                SQL += " TBL_DIAGNOSIS AS A "
                SQL += " LEFT JOIN TBL_MST_GROUP AS B ON A.DIAGNOSIS_GROUP_NAME = B.GROUP_NAME"
                SQL += " LEFT JOIN TBL_MST_PERSON AS C ON A.DIAGNOSIS_PERSON = C.NAME"
                SQL += " LEFT JOIN TBL_NAME AS D ON D.NAME_DIV = 'SMD' AND A.TOP_CLASS = D.NAME"
                ' The bottom-class code is searched only among 'SMS' names whose DIV equals the
                ' row's TOP_CLASS, so the same bottom-class text under two top classes resolves
                ' within its own top class.
                SQL += " LEFT JOIN TBL_NAME AS E ON E.NAME_DIV = 'SMS' AND E.DIV = A.TOP_CLASS AND A.BOTTOM_CLASS = E.NAME"
                SQL += " GROUP BY A.HOUSE_CD, A.SEQUENCE_NUM, A.CUSTOMER_CD, A.DIAGNOSIS_DATE, A.DIAGNOSIS_GROUP_NAME, A.DIAGNOSIS_PERSON, A.TOP_CLASS, A.BOTTOM_CLASS, A.CONTENTS "
                SQL += " ORDER BY A.CUSTOMER_CD, A.HOUSE_CD, A.SEQUENCE_NUM"

            ' Joins each business row with its estimate, order, cancel, stop and postponement
            ' rows, and resolves names to codes as above. Inner joins to TBL_CUSTOMER and
            ' TBL_HOUSE drop any business whose customer or house row is missing; the other detail
            ' tables are LEFT JOINed, so stages that have not happened give empty cells.
            Case cProcType.PROC_TYPE_TBL_BUSINESS
                SQL = ""
                SQL += " SELECT "
                SQL += " A.BUSINESS_CD, "
                SQL += " A.HOUSE_CD, "
                SQL += " A.CUSTOMER_CD, "
                SQL += " C.NAME, "
                SQL += " C.PHONE AS CUS_PHONE, "
                SQL += " D.PHONE, "
                SQL += " A.RECEPTIONIST_DATE, "
                SQL += " A.RECEPTIONIST_CD, "
                SQL += " A.RECEPTIONIST_NAME, "
                SQL += " A.RECEPTIONIST_GROUP_CD, "
                SQL += " A.RECEPTIONIST_GROUP_NAME, "
                SQL += " A.SALESMAN_CD, "
                SQL += " A.SALESMAN_NAME, "
                SQL += " A.SALESMAN_GROUP_CD, "
                SQL += " A.SALESMAN_GROUP_NAME, "
                SQL += " MIN(I.NAME_DIV + CAST(I.SEQ AS VARCHAR)) AS INQUIRY_DIV_CD, "
                SQL += " A.INQUIRY_DIV, "
                ' '4' plus the business rank code, matching how the rank-master export numbers
                ' TBL_MST_RANK rows, so code 2 becomes '42'.
                SQL += " MIN('4' + CAST(J.RANK_CD AS VARCHAR)) AS RANK_CD, "
                SQL += " A.RANK, "
                SQL += " MIN(K.NAME_DIV + CAST(K.SEQ AS VARCHAR)) AS CONSTRUCTION_FORM_CD, "
                SQL += " A.CONSTRUCTION_FORM, "
                SQL += " A.MEMO, "
                SQL += " A.INVESTIGATION_DATE, "
                SQL += " MIN(L.PERSON_CD) AS INVESTIGATION_PERSON_CD, "
                SQL += " A.INVESTIGATION_PERSON, "
                SQL += " MIN(M.GROUP_CD) AS INVESTIGATION_GROUP_CD, "
                SQL += " A.INVESTIGATION_GROUP_NAME, "
                SQL += " A.INVESTIGATION_MEMO, "
                SQL += " B.CONSTRUCTION_NAME, "
                SQL += " B.ESTIMATE_DATE, "
                SQL += " MIN(N.PERSON_CD) AS ESTIMATOR_CD, "
                SQL += " B.ESTIMATOR, "
                SQL += " MIN(O.GROUP_CD) AS ESTIMATOR_GROUP_CD, "
                SQL += " B.ESTIMATOR_GROUP_NAME, "
                SQL += " B.ORDER_EXPECTED_DATE, "
                SQL += " B.COMPLETION_EXPECTED_DATE, "
                SQL += " B.ESTIMATE_MONEY, "
                SQL += " B.COST, "
                SQL += " B.GROSS_MARGIN, "
                SQL += " B.GROSS_MARGIN_RATE, "
                SQL += " B.MEMO AS ESTIMATE_MEMO, "
                ' Turns the stored status into its Japanese label. The Definitions.eStatus values
                ' are concatenated into the SQL as quoted literals, and a status outside the six
                ' listed gives NULL, which is written as an empty cell.
                SQL += " CASE A.STATUS "
                SQL += " WHEN '" & Definitions.eStatus.STATUS_NEGOTIATIONS & "' THEN '折衝中' "
                SQL += " WHEN '" & Definitions.eStatus.STATUS_ORDER & "' THEN '受注' "
                SQL += " WHEN '" & Definitions.eStatus.STATUS_DELIVERY & "' THEN '引渡し済' "
                SQL += " WHEN '" & Definitions.eStatus.STATUS_CANCEL & "' THEN '逸注' "
                SQL += " WHEN '" & Definitions.eStatus.STATUS_STOP & "' THEN '中止' "
                SQL += " WHEN '" & Definitions.eStatus.STATUS_DEFERMENT & "' THEN '延期' "
                SQL += " END AS STATUS, "
                SQL += " E.ORDER_DATE, "
                SQL += " E.CONSTRUCTION_DATE, "
                SQL += " E.EXPECTED_COMPLETION_DATE, "
                SQL += " E.EXPECTED_RECEIPT_DATE_1, "
                SQL += " E.RECEIPT_MONEY_1, "
                SQL += " E.EXPECTED_RECEIPT_DATE_2, "
                SQL += " E.RECEIPT_MONEY_2, "
                SQL += " E.EXPECTED_RECEIPT_DATE_3, "
                SQL += " E.RECEIPT_MONEY_3, "
                SQL += " E.EXPECTED_RECEIPT_DATE_4, "
                SQL += " E.RECEIPT_MONEY_4, "
                SQL += " E.EXPECTED_RECEIPT_DATE_5, "
                SQL += " E.RECEIPT_MONEY_5, "
                SQL += " E.LAST_ORDER_MONEY, "
                SQL += " E.COST AS ORDER_COST, "
                SQL += " E.GROSS_MARGIN_MONEY, "
                SQL += " E.GROSS_MARGIN_RATE AS ORDER_GROSS_MARGIN_RATE, "
                SQL += " E.MEMO AS ORDER_MEMO, "
                ' The delivery date is exported only for delivered businesses; for every other
                ' status the column is NULL even if A.DELIVERY_DATE holds a value.
                SQL += " CASE WHEN A.STATUS = '" & Definitions.eStatus.STATUS_DELIVERY & "' THEN A.DELIVERY_DATE ELSE NULL END AS DELIVERY_DATE, "
                SQL += " A.DELIVERY_MEMO, "
                SQL += " F.CANCEL_KIND, "
                SQL += " F.CANCEL_DATE, "
                SQL += " F.COMPETITION, "
                SQL += " F.CANCEL_REASON, "
                ' G is joined only for the stop status and H only for deferment. A stop therefore
                ' shows its stop date and reason; any other status reads the postponement columns,
                ' which are NULL unless the status is deferment.
                SQL += " CASE WHEN A.STATUS = '" & Definitions.eStatus.STATUS_STOP & "' THEN G.STOP_DATE ELSE H.POSTPONEMENT_DATE END AS STOP_POSTPONEMENT_DATE, "
                SQL += " CASE WHEN A.STATUS = '" & Definitions.eStatus.STATUS_STOP & "' THEN G.STOP_REASON ELSE H.POSTPONEMENT_REASON END AS STOP_POSTPONEMENT_REASON "
                SQL += " FROM "
                SQL += " TBL_BUSINESS AS A "
                SQL += " LEFT JOIN TBL_ESTIMATE AS B ON A.BUSINESS_CD = B.BUSINESS_CD "
                SQL += " INNER JOIN TBL_CUSTOMER AS C ON A.CUSTOMER_CD = C.CUSTOMER_CD "
                SQL += " INNER JOIN TBL_HOUSE AS D ON A.CUSTOMER_CD = D.CUSTOMER_CD AND A.HOUSE_CD = D.HOUSE_CD "
                SQL += " LEFT JOIN TBL_ORDER AS E ON A.BUSINESS_CD = E.BUSINESS_CD "
                SQL += " LEFT JOIN TBL_CANCEL AS F ON A.BUSINESS_CD = F.BUSINESS_CD "
                SQL += " LEFT JOIN TBL_STOP AS G ON A.BUSINESS_CD = G.BUSINESS_CD AND A.STATUS = '" & Definitions.eStatus.STATUS_STOP & "' "
                SQL += " LEFT JOIN TBL_POSTPONEMENT AS H ON A.BUSINESS_CD = H.BUSINESS_CD AND A.STATUS = '" & Definitions.eStatus.STATUS_DEFERMENT & "' "
                SQL += " LEFT JOIN TBL_NAME AS I ON I.NAME_DIV = 'JNK' AND A.INQUIRY_DIV = I.NAME "
                SQL += " LEFT JOIN TBL_MST_RANK AS J ON A.RANK = J.RANK_NAME "
                SQL += " LEFT JOIN TBL_NAME AS K ON K.NAME_DIV = 'KJT' AND A.CONSTRUCTION_FORM = K.NAME "
                SQL += " LEFT JOIN TBL_MST_PERSON AS L ON A.INVESTIGATION_PERSON = L.NAME "
                SQL += " LEFT JOIN TBL_MST_GROUP AS M ON A.INVESTIGATION_GROUP_NAME = M.GROUP_NAME "
                SQL += " LEFT JOIN TBL_MST_PERSON AS N ON B.ESTIMATOR = N.NAME "
                SQL += " LEFT JOIN TBL_MST_GROUP AS O ON B.ESTIMATOR_GROUP_NAME = O.GROUP_NAME "
                ' The GROUP BY repeats every plain column, including the raw G and H columns read
                ' by the CASE expressions. A column added to the SELECT without being aggregated
                ' must also be added here, or SQL rejects the query.
                SQL += " GROUP BY A.BUSINESS_CD, A.HOUSE_CD, A.CUSTOMER_CD, C.NAME, C.PHONE, D.PHONE, A.RECEPTIONIST_DATE, A.RECEPTIONIST_CD, A.RECEPTIONIST_NAME, A.RECEPTIONIST_GROUP_CD, A.RECEPTIONIST_GROUP_NAME, A.SALESMAN_CD, A.SALESMAN_NAME, A.SALESMAN_GROUP_CD, A.SALESMAN_GROUP_NAME, A.INQUIRY_DIV, A.RANK, A.CONSTRUCTION_FORM, A.MEMO, A.INVESTIGATION_DATE, A.INVESTIGATION_PERSON, A.INVESTIGATION_GROUP_NAME, A.INVESTIGATION_MEMO, B.CONSTRUCTION_NAME, B.ESTIMATE_DATE, B.ESTIMATOR, B.ESTIMATOR_GROUP_NAME, B.ORDER_EXPECTED_DATE, B.COMPLETION_EXPECTED_DATE, B.ESTIMATE_MONEY, B.COST, B.GROSS_MARGIN, B.GROSS_MARGIN_RATE, B.MEMO, A.STATUS, E.ORDER_DATE, E.CONSTRUCTION_DATE, E.EXPECTED_COMPLETION_DATE, E.EXPECTED_RECEIPT_DATE_1, E.RECEIPT_MONEY_1, E.EXPECTED_RECEIPT_DATE_2, E.RECEIPT_MONEY_2, E.EXPECTED_RECEIPT_DATE_3, E.RECEIPT_MONEY_3, E.EXPECTED_RECEIPT_DATE_4, E.RECEIPT_MONEY_4, E.EXPECTED_RECEIPT_DATE_5, E.RECEIPT_MONEY_5, E.LAST_ORDER_MONEY, E.COST, E.GROSS_MARGIN_MONEY, E.GROSS_MARGIN_RATE, E.MEMO, A.DELIVERY_DATE, A.DELIVERY_MEMO, F.CANCEL_KIND, F.CANCEL_DATE, F.COMPETITION, F.CANCEL_REASON, G.STOP_DATE, H.POSTPONEMENT_DATE, G.STOP_REASON, H.POSTPONEMENT_REASON "
                SQL += " ORDER BY A.CUSTOMER_CD ASC, A.HOUSE_CD ASC, A.BUSINESS_CD ASC"

            ' Only businesses that have both an estimate and at least one subcontractor row
            ' appear, one line per subcontractor row, because both joins are inner.
            Case cProcType.PROC_TYPE_TBL_SUBCONTRACTOR
                SQL = ""
                SQL += "  SELECT "
                SQL += " C.BUSINESS_CD, "
                SQL += " C.SEQUENCE_NUM, "
                SQL += " A.HOUSE_CD, "
                SQL += " A.CUSTOMER_CD, "
                SQL += " B.CONSTRUCTION_NAME, "
                SQL += " MIN(D.NAME_DIV + CAST(D.SEQ AS VARCHAR)) AS GYOUSYU_CD, "
                SQL += " C.GYOUSYU, "
                ' The subcontractor code is matched by company name from the master; MIN picks the
                ' smallest code when a name repeats.
                SQL += " MIN(E.SUBCONTRACTOR_CD) AS SUBCONTRACTOR_CD, "
                SQL += " C.SUBCONTRACTOR_NAME, "
                SQL += " C.PERSON, "
                SQL += " C.PHONE AS CONSTRUCTION_PHONE, "
                SQL += " C.ORDER_MONEY, "
                SQL += " C.MEMO "
                SQL += " FROM "
                SQL += " TBL_BUSINESS AS A "
                SQL += " INNER JOIN TBL_ESTIMATE AS B ON A.BUSINESS_CD = B.BUSINESS_CD "
                SQL += " INNER JOIN TBL_SUBCONTRACTOR AS C ON A.BUSINESS_CD = C.BUSINESS_CD "
                SQL += " LEFT JOIN TBL_NAME AS D ON D.NAME_DIV = 'GYS' AND C.GYOUSYU = D.NAME "
                SQL += " LEFT JOIN TBL_MST_SUBCONTRACTOR E ON C.SUBCONTRACTOR_NAME = E.NAME"
                SQL += " GROUP BY C.BUSINESS_CD, C.SEQUENCE_NUM, A.HOUSE_CD, A.CUSTOMER_CD, B.CONSTRUCTION_NAME, C.GYOUSYU, C.SUBCONTRACTOR_NAME, C.PERSON, C.PHONE, C.ORDER_MONEY, C.MEMO"
                SQL += " ORDER BY A.CUSTOMER_CD ASC, A.HOUSE_CD ASC, C.BUSINESS_CD ASC, C.SEQUENCE_NUM ASC"

            ' One line per TBL_APPLIANCE row of an existing business; part, maker and appliance
            ' codes are resolved from three separate TBL_NAME lists.
            Case cProcType.PROC_TYPE_TBL_APPLIANCE
                SQL = ""
                SQL += " SELECT "
                SQL += " B.BUSINESS_CD, "
                SQL += " B.SEQUENCE_NUM, "
                SQL += " A.HOUSE_CD, "
                SQL += " A.CUSTOMER_CD, "
                SQL += " MIN(C.NAME_DIV + CAST(C.SEQ AS VARCHAR)) AS PART_CD, "
                SQL += " B.PART, "
                SQL += " MIN(D.NAME_DIV + CAST(D.SEQ AS VARCHAR)) AS MAKER_CD, "
                SQL += " B.MAKER, "
                SQL += " MIN(E.NAME_DIV + CAST(E.SEQ AS VARCHAR)) AS APPLIANCE_CD, "
                SQL += " B.APPLIANCE, "
                SQL += " B.ARTICLE_NAME, "
                SQL += " B.ARTICLE_NUM, "
                SQL += " B.COLOR, "
                SQL += " B.MEMO "
                SQL += " FROM TBL_BUSINESS AS A "
                SQL += " INNER JOIN TBL_APPLIANCE AS B ON A.BUSINESS_CD = B.BUSINESS_CD "
                SQL += " LEFT JOIN TBL_NAME AS C ON C.NAME_DIV = 'BUI' AND B.PART = C.NAME "
                SQL += " LEFT JOIN TBL_NAME AS D ON D.NAME_DIV = 'MKA' AND B.MAKER = D.NAME "
                SQL += " LEFT JOIN TBL_NAME AS E ON E.NAME_DIV = 'KIG' AND B.APPLIANCE = E.NAME "
                SQL += " GROUP BY B.BUSINESS_CD, B.SEQUENCE_NUM, A.HOUSE_CD, A.CUSTOMER_CD, B.PART, B.MAKER, B.APPLIANCE, B.ARTICLE_NAME, B.ARTICLE_NUM, B.COLOR, B.MEMO "
                SQL += " ORDER BY A.CUSTOMER_CD ASC, A.HOUSE_CD ASC, B.BUSINESS_CD ASC, B.SEQUENCE_NUM ASC"

            ' Group master exported as stored, sorted by code.
            Case cProcType.PROC_TYPE_TBL_MST_GROUP
                SQL = ""
                SQL += " SELECT "
                SQL += " A.GROUP_CD, "
                SQL += " A.GROUP_NAME "
                SQL += " FROM "
                SQL += " TBL_MST_GROUP AS A "
                SQL += " ORDER BY A.GROUP_CD ASC"

            ' There is no ORDER BY here, nor in the subcontractor-master, product, name or memo
            ' exports, so their row order is whatever the database returns.
            Case cProcType.PROC_TYPE_TBL_MST_PERSON
                SQL = ""
                SQL += " SELECT "
                SQL += " A.PERSON_CD, "
                SQL += " A.GROUP_NAME, "
                SQL += " A.NAME, "
                SQL += " A.NAME_KANA, "
                SQL += " A.RETIREMENT_FLG, "
                SQL += " A.REGIST_NO "
                SQL += " FROM "
                SQL += " TBL_MST_PERSON AS A "

            ' Merges three masters into one code space. Attribute rows map keys 1, 2 and 3 to
            ' '00', '10' and '20', and any other key to '90'. Customer ranks become '3' plus their
            ' code and business ranks '4' plus theirs. Blank literals pad each part to the same
            ' five columns. The sort is on the string, so '310' comes before '35'.
            Case cProcType.PROC_TYPE_TBL_MST_RANK
                SQL = ""
                SQL += " SELECT "
                SQL += " CASE WHEN ATTRIBUTE_KEY = 1 THEN '0' WHEN ATTRIBUTE_KEY = 2 THEN '1' WHEN ATTRIBUTE_KEY = 3 THEN '2' ELSE '9' END + '0' AS RANK_CD, "
                SQL += " ATTRIBUTE_NAME AS ATTRIBUTE_NAME, "
                SQL += " '' AS RANK_NAME, "
                SQL += " '' AS EXPLANATION, "
                SQL += " '' AS ORD "
                SQL += " FROM "
                SQL += " TBL_MST_ATTRIBUTE "
                SQL += " UNION ALL "
                SQL += " SELECT "
                SQL += " '3' + CAST(RANK_CD AS VARCHAR) AS RANK_CD, "
                SQL += " '' AS ATTRIBUTE_NAME, "
                SQL += " RANK_NAME AS RANK_NAME, "
                SQL += " EXPLANATION AS EXPLANATION, "
                SQL += " ORD AS ORD "
                SQL += " FROM "
                SQL += " TBL_MST_CUSTOMER_RANK "
                SQL += " UNION ALL "
                SQL += " SELECT "
                SQL += " '4' + CAST(RANK_CD AS VARCHAR) AS RANK_CD, "
                SQL += " '' AS ATTRIBUTE_NAME, "
                SQL += " RANK_NAME AS RANK_NAME, "
                SQL += " EXPLANATION AS EXPLANATION, "
                SQL += " ORD AS ORD "
                SQL += " FROM "
                SQL += " TBL_MST_RANK "
                SQL += " ORDER BY RANK_CD ASC"

            ' Master rows exported with no joins; the phone, fax, mobile and mail columns still
            ' get placeholder blanking in getWriteString.
            Case cProcType.PROC_TYPE_TBL_MST_SUBCONTRACTOR
                SQL = ""
                SQL += " SELECT "
                SQL += " SUBCONTRACTOR_CD, "
                SQL += " NAME, "
                SQL += " NAME_KANA, "
                SQL += " ZIP_CODE, "
                SQL += " ADDRESS1, "
                SQL += " ADDRESS2, "
                SQL += " PHONE, "
                SQL += " FAX, "
                SQL += " MOBILE, "
                SQL += " MAIL "
                SQL += " FROM "
                SQL += " TBL_MST_SUBCONTRACTOR "

            ' Product columns need no code lookup; PRICE and SIZE are written through CStr like
            ' any other value.
            Case cProcType.PROC_TYPE_TBL_MST_PRODUCT
                SQL = ""
                SQL += " SELECT "
                SQL += " MAKER_NAME, "
                SQL += " KIG_NAME, "
                SQL += " PRODUCT_NAME, "
                SQL += " PRODUCT_NUMBER, "
                SQL += " EXPLANATION, "
                SQL += " SIZE, "
                SQL += " PRICE, "
                SQL += " AREA"
                SQL += " FROM "
                SQL += " TBL_MST_PRODUCT "

            ' A holds every non-'SMS' name. Each 'SMD' row in A is paired with the 'SMS' rows
            ' whose SEQ begins with its own SEQ, comparing the first two characters. An SMD row
            ' with SEQ 12 and SMS rows 1201 and 1202 gives two lines, coded 'SMS1201' and
            ' 'SMS1202', with NAME2 filled. All other rows appear once with their own code.
            Case cProcType.PROC_TYPE_TBL_NAME
                SQL = ""
                SQL += " SELECT "
                SQL += " CASE WHEN B.NAME_DIV = 'SMS' THEN B.NAME_DIV + CAST(B.SEQ AS VARCHAR) ELSE A.NAME_DIV + CAST(A.SEQ AS VARCHAR) END AS NAME_CD, "
                SQL += " A.DIV, "
                SQL += " A.NAME, "
                SQL += " B.NAME AS NAME2 "
                SQL += " FROM "
                SQL += " (SELECT NAME_DIV, SEQ, DIV, NAME FROM TBL_NAME WHERE NAME_DIV != 'SMS') AS A "
                SQL += " LEFT OUTER JOIN "
                SQL += " (SELECT NAME_DIV, SEQ, DIV, NAME FROM TBL_NAME WHERE NAME_DIV = 'SMS' ) AS B ON A.SEQ = SUBSTRING(CAST(B.SEQ AS VARCHAR), 1, 2) AND A.NAME_DIV = 'SMD' "

            ' Only memos whose BUSINESS_CD exists in TBL_BUSINESS are exported, with no particular
            ' row order.
            Case cProcType.PROC_TYPE_TBL_MEMO
                SQL = ""
                SQL += " SELECT "
                SQL += " A.BUSINESS_CD, "
                SQL += " B.SEQUENTIAL_NUM, "
                SQL += " B.INPUT_DATE, "
                SQL += " B.MEMO, "
                SQL += " B.NEXT_ACTION "
                SQL += " FROM TBL_BUSINESS AS A INNER JOIN"
                SQL += " TBL_MEMO AS B ON A.BUSINESS_CD = B.BUSINESS_CD"
        End Select
        ' On any failure, the SQL text and mOutputPath are handed to Log.writeLog and the
        ' exception is rethrown, so CreateCsvFile stops before the output file is opened.
        Try
            ' The DataSet is passed in to be filled; afterwards the code reads only ds.Tables(0).
            mDBConnection.SelectSql(SQL, ds)
        Catch ex As Exception
            Dim log As Log = New Log
            log.writeLog(mOutputPath, SQL)
            Throw ex
        End Try
        ' Reached only when SelectSql returned without throwing.
        Return ds
    End Function

    '出力するCSVファイルのフルパス取得
    Private Function getCsvFileFullName(proc_type As String, ByRef title_array() As String) As String

        Dim result As String = ""

        Select Case proc_type
            Case cProcType.PROC_TYPE_TBL_CUSTOMER
                ' Now is read in local time with a 24-hour HH, so file names within one folder
                ' sort in creation order.
                result = mOutputPath + "\" + "顧客情報\顧客データ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"顧客コード", "氏名", "氏名(カナ)", "郵便番号", "顧客住所", "マンション名など", "電話番号1", "電話番号2", "FAX",
                                              "メールアドレス", "生年月日", "性別", "個人法人種別", "コード（顧客ランク）", "顧客ランク", "優良顧客", "判定基準１", "判定基準２",
                                              "コード（担当者グループ名）", "担当者グループ名", "コード（担当者）", "担当者", "顧客に関するメモ",
                                              "職業種別", "会社名", "部門名", "役職", "郵便番号", "会社住所", "ビル名など", "勤務先電話番号", "直通", "FAX", "メールアドレス", "勤務先情報メモ"}
            Case cProcType.PROC_TYPE_TBL_CUSTOMER_FAMILY
                result = mOutputPath + "\" + "顧客情報\家族データ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"顧客コード", "家族コード", "家族氏名", "家族氏名カナ", "続柄", "生年月日", "年代", "入力時日付", "性別", "同居", "家族情報メモ",
                                           "職業種別", "会社名", "部門名", "役職", "郵便番号", "会社住所", "ビル名など", "電話番号", "直通電話番号", "FAX", "メールアドレス", "勤務先メモ"}
            Case cProcType.PROC_TYPE_TBL_CUSTOMER_PET
                result = mOutputPath + "\" + "顧客情報\ペットデータ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"顧客コード", "ペットコード", "種類", "メモ"}
            ' Introducer titles follow the UNION column order, 23 entries on both sides.
            Case cProcType.PROC_TYPE_TBL_INTRODUCER
                result = mOutputPath + "\" + "顧客情報\紹介者データ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"顧客コード", "紹介者コード", "紹介者氏名", "紹介者氏名（カナ）", "郵便番号", "紹介者住所", "マンション名など",
                                        "電話番号1", "電話番号2", "FAX", "紹介者メモ", "職業種別", "会社名", "部門名", "役職", "勤務先郵便番号", "会社住所", "ビル名など",
                                        "勤務先電話番号", "勤務先直通電話", "FAX", "メールアドレス", "勤務先メモ"}
            Case cProcType.PROC_TYPE_TBL_CUSTOMER_HISTORY
                result = mOutputPath + "\" + "顧客情報\履歴データ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"顧客コード", "履歴コード", "営業年月日", "コード（販促種類）", "販促種類", "件名", "コード（担当者グループ名）", "担当者グループ名", "コード（担当者）", "担当者", "メモ"}
            ' Each code title sits just before its text title, 28 titles in all to match the 28
            ' query columns.
            Case cProcType.PROC_TYPE_TBL_HOUSE
                result = mOutputPath + "\" + "顧客情報\物件データ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"物件コード", "顧客コード", "物件名", "物件郵便番号", "物件住所", "マンション名など", "物件電話番号", "物件FAX", "コード（所有形態）",
                                        "所有形態", "コード（建築形態）", "建築形態", "コード（ハウスメーカー）", "ハウスメーカー",
                                        "コード（建築構造）", "建築構造", "築年度", "コード（間取り）", "間取り", "土地面積", "コード（土地面積単位）", "土地面積単位",
                                        "建築面積", "コード（建築面積単位）", "建築面積単位", "駐車場台数", "物件メモ", "共通ID"}
            ' Twelve titles for the twelve diagnosis columns; the code title precedes 診断項目(左)
            ' because BOTTOM_CLASS_CD is selected before TOP_CLASS.
            Case cProcType.PROC_TYPE_TBL_DIAGNOSIS
                result = mOutputPath + "\" + "顧客情報\診断情報データ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"物件コード", "コード（診断）", "顧客コード", "診断日", "コード（診断担当者グループ名）", "診断担当者グループ名",
                                            "コード（診断担当者）", "診断担当者", "コード（診断項目(右)）", "診断項目(左)", "診断項目(右)", "内容"}
            ' The longest header; each 'コード（…）' title sits directly before its text title,
            ' matching the code-then-name pairs in the query.
            Case cProcType.PROC_TYPE_TBL_BUSINESS
                result = mOutputPath + "\" + "営業情報\引合データ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"業務コード", "物件コード", "顧客コード", "顧客氏名", "顧客電話番号1", "物件電話番号", "受付日",
                                        "コード（受付担当者）", "受付担当者", "コード（受付担当者グループ名）", "受付担当者グループ名",
                                        "コード（営業担当者）", "営業担当者", "コード（営業担当者グループ名）", "営業担当者グループ名", "コード（引合区分）", "引合区分",
                                        "コード（引合ランク）", "引合ランク",
                                        "コード（工事形態）", "工事形態", "引合メモ", "現場調査日", "コード（現場調査担当者）", "現場調査担当者", "コード（現場調査担当者グループ名）",
                                        "現場調査担当者グループ名", "現場調査メモ",
                                        "工事名", "見積日", "コード（見積担当者）", "見積担当者", "コード（見積担当者グループ名）", "見積担当者グループ名", "受注予定日", "工事完了予定日", "見積金額", "見積時原価",
                                        "見積時粗利額", "見積時粗利率", "見積メモ",
                                        "進捗", "受注日", "着工日", "工事完了予定日", "入金予定日１", "入金額１", "入金予定日２", "入金額２", "入金予定日３", "入金額３", "入金予定日４", "入金額４", "入金予定日５", "入金額５",
                                        "最終受注金額", "最終原価", "粗利額", "粗利率", "受注メモ",
                                        "引渡し完了日", "引渡メモ",
                                        "逸注区分", "逸注日", "競合先", "逸注理由",
                                        "中止延期日", "中止延期理由"}
            Case cProcType.PROC_TYPE_TBL_SUBCONTRACTOR
                result = mOutputPath + "\" + "営業情報\協力業者データ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"業務コード", "コード（工事）", "物件コード", "顧客コード", "工事名", "コード（業種）", "業種", "コード（施工業者）",
                                            "施工業者", "施工担当者", "電話番号", "発注金額", "協力業者メモ"}
            Case cProcType.PROC_TYPE_TBL_APPLIANCE
                result = mOutputPath + "\" + "営業情報\器具データ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"業務コード", "コード（使用器具）", "物件コード", "顧客コード", "コード（部位）", "部位", "コード（メーカー）", "メーカー",
                                            "コード（器具）", "器具", "商品名", "品番", "色", "器具メモ"}
            Case cProcType.PROC_TYPE_TBL_MST_GROUP
                result = mOutputPath + "\" + "システム情報\グループマスタ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"グループコード", "グループ名"}
            Case cProcType.PROC_TYPE_TBL_MST_PERSON
                result = mOutputPath + "\" + "システム情報\担当者マスタ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"担当者コード", "所属グループ", "担当者名", "担当者名(カナ)", "非表示にする", "診断士登録No"}
            ' Five titles for the five padded columns of the three-part rank query.
            Case cProcType.PROC_TYPE_TBL_MST_RANK
                result = mOutputPath + "\" + "システム情報\ランクマスタ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"ランクコード", "項目名", "ランク名称", "定義内容", "表示順"}
            Case cProcType.PROC_TYPE_TBL_MST_SUBCONTRACTOR
                result = mOutputPath + "\" + "システム情報\協力業者マスタ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"協力業者コード", "協力業者名", "カナ名", "郵便番号", "住所", "ビル名など", "電話番号", "ＦＡＸ", "携帯電話番号", "メールアドレス"}
            Case cProcType.PROC_TYPE_TBL_MST_PRODUCT
                result = mOutputPath + "\" + "システム情報\商品情報マスタ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"メーカー名称", "器具", "商品名", "品番", "簡易説明", "サイズ", "価格", "部位（エリア）"}
            Case cProcType.PROC_TYPE_TBL_NAME
                result = mOutputPath + "\" + "システム情報\名称マスタ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"名称コード", "マスタ名称", "名称１", "名称２"}
            Case cProcType.PROC_TYPE_TBL_MEMO
                result = mOutputPath + "\" + "営業情報\商談メモ_" + Now.ToString("yyyyMMddHHmmss") + ".csv"
                '出力タイトル行
                title_array = New String() {"業務コード", "連番", "入力日", "メモ", "次のアクション"}

        End Select
        ' Empty for unmatched keys, which makes the StreamWriter in CreateCsvFile throw an
        ' ArgumentException.
        Return result
    End Function

    '書き込み文字列取得関数
    Private Function getWriteString(obj As Object, col_name As String) As String
        Dim result As String
        ' NULLs, such as unmatched LEFT JOIN columns, become an empty quoted field.
        If IsDBNull(obj) Then
            result = """"""
        Else
            ' A postal code stored as a lone '-' is written as empty; any other text, such as
            ' 123-4567, is kept.
            If col_name.IndexOf("ZIP_CODE") > -1 Then
                If CStr(obj) = "-" Then
                    result = """"""
                Else
                    result = """" & CStr(obj).Replace("""", """""") & """"
                End If
            ElseIf col_name.IndexOf("PHONE") > -1 Or col_name.IndexOf("MOBILE") > -1 Or col_name.IndexOf("FAX") > -1 Or col_name.IndexOf("TEL") > -1 Then
                If CStr(obj) = "--" Then
                    result = """"""
                Else
                    result = """" & CStr(obj).Replace("""", """""") & """"
                End If
            ElseIf col_name.IndexOf("MAIL") > -1 Then
                ' A mail value of just '@' is written as empty; any other value is kept.
                If CStr(obj) = "@" Then
                    result = """"""
                Else
                    result = """" & CStr(obj).Replace("""", """""") & """"
                End If
            Else
                ' Default case, also used for every header title: a value a"b is written as
                ' "a""b". CStr gives dates and numbers their current-culture text form.
                result = """" & CStr(obj).Replace("""", """""") & """"
            End If
        End If

        Return result
    End Function

End Class
