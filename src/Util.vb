' Shared helpers for data entry: reading a stored password from a folder, truncating numbers, and
' many checkers that test one string against a regex or a fixed list of allowed values and return
' a Boolean. Every CheckSub method, plus checkEisuu and checkZenkakuKana, accepts an empty string
' before testing, and so does Nothing, because VB's = treats Nothing as "". CheckDateFormat,
' CheckCencelKind and CheckStopPostpone reject empty input. The DataRow helpers turn DBNull into
' defaults, and the FromOld ones insert placeholders; the zip, phone and kana placeholders pass
' the matching format checks. The class has no fields, so the methods can be called in any order.
Imports System.Text.RegularExpressions
Imports System.IO

Public Class Util
    ''' <summary>
    ''' Reads the first line of the file tcmsdata inside the given folder, decoded as UTF-16
    ''' little-endian (Encoding.Unicode); the Using block closes the reader even though Return
    ''' happens inside it.
    ''' </summary>
    Public Function GetPassword(garribexPath As String) As String
        Dim BasePath As String = Path.Combine(garribexPath, "tcmsdata")
        If (File.Exists(BasePath)) Then
            Using Reader As StreamReader = New StreamReader(BasePath, System.Text.Encoding.Unicode)
                ' ReadLine gives Nothing for an empty file, so callers can receive Nothing rather
                ' than "".
                Dim PassWord As String = Reader.ReadLine()

                Return PassWord
            End Using
        Else
            ' A missing file is reported by exception rather than an empty result, so callers must
            ' handle ApplicationException.
            Throw New ApplicationException("パスワードがありません。")
        End If
    End Function

    '小数点切り捨てメソッド
    Public Function ToRoundDown(ByVal dValue As Double, _
                            ByVal iDigits As Integer) As Double

        ' Truncates toward zero at iDigits decimal places: 3.456 with 2 gives Floor(345.6)/100 =
        ' 3.45, and -3.456 gives Ceiling(-345.6)/100 = -3.45. A negative iDigits truncates to tens
        ' or hundreds: 1234.5 with -2 gives Floor(12.345)/0.01, which is 1200 up to Double
        ' rounding.
        Dim dCoef As Double = (10.0 ^ iDigits)
        ' The coefficient is zero only when 10^iDigits underflows for a very negative iDigits; the
        ' division would then give NaN, so 0 is returned instead.
        If dCoef = 0 Then
            ToRoundDown = 0
            Exit Function
        End If
        ' Zero takes the Ceiling branch, which leaves it unchanged.
        If dValue > 0 Then
            ToRoundDown = Math.Floor(dValue * dCoef) / dCoef
        Else
            ToRoundDown = Math.Ceiling(dValue * dCoef) / dCoef
        End If
    End Function

    Public Function CheckZipCodeFormat(ByRef zipCode As String, ByVal IsRequire As Boolean) As Boolean
        ' With IsRequire False, an empty or Nothing code passes at once; with IsRequire True an
        ' empty code reaches the regex and fails, and Nothing reaches Regex.IsMatch, which throws
        ' ArgumentNullException.
        If Not IsRequire Then
            If zipCode = "" Then
                Return True
            End If
        End If

        Dim boolReturn As Boolean

        ' Three digits, a hyphen, then four digits, e.g. 123-4567; "1234567" fails. In .NET, \d
        ' also matches non-ASCII Unicode digits such as full-width ones, and $ also matches before
        ' one trailing newline.
        Dim zipPattern As String = "^\d{3}-\d{4}$"
        If System.Text.RegularExpressions.Regex.IsMatch(zipCode, zipPattern) Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    ''' <summary>
    ''' Same result as CheckZipCodeFormat with IsRequire False.
    ''' </summary>
    Public Function CheckSubZipCodeFormat(ByRef zipCode As String) As Boolean
        Dim boolReturn As Boolean

        Dim zipPattern As String = "^\d{3}-\d{4}$"

        '空白の場合、Trueを返す
        If zipCode = "" Then
            Return True
        End If

        If System.Text.RegularExpressions.Regex.IsMatch(zipCode, zipPattern) Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckSubMailFormat(ByRef mail As String) As Boolean
        Dim boolReturn As Boolean

        ' The greedy .{1,50} may itself contain @, so "a@b@c" passes; text with no @ fails.
        Dim mailPattern As String = "^.{1,50}@.{1,50}$"

        '空白の場合、Trueを返す
        If mail = "" Then
            Return True
        End If

        If System.Text.RegularExpressions.Regex.IsMatch(mail, mailPattern) Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckDateFormat(ByRef dateData As String) As Boolean
        Dim boolReturn As Boolean

        ' Four-digit year, one- or two-digit month and day, so 2024/1/5 and 2024/01/05 both pass
        ' the shape test; unlike CheckSubDateFormat, empty input fails.
        Dim datePattern As String = "^\d{4}/\d{1,2}/\d{1,2}$"

        If System.Text.RegularExpressions.Regex.IsMatch(dateData, datePattern) Then
            ' IsDate parses with the current culture and rejects impossible values that the regex
            ' lets through, such as 2023/2/30 or 2023/13/1, while 2024/2/29 passes.
            If IsDate(dateData) Then
                boolReturn = True
            Else
                '繰り上がり対応
                Return False
            End If

        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckSubDateFormat(ByRef dateData As String) As Boolean
        Dim boolReturn As Boolean

        Dim datePattern As String = "^\d{4}/\d{1,2}/\d{1,2}$"

        ' Empty or Nothing is accepted; otherwise the checks are the same as in CheckDateFormat.
        If dateData = "" Then
            boolReturn = True
        Else
            If System.Text.RegularExpressions.Regex.IsMatch(dateData, datePattern) Then
                '繰り上がり対応
                If IsDate(dateData) Then
                    boolReturn = True
                Else
                    boolReturn = False
                End If

            Else
                boolReturn = False
            End If

        End If

        Return boolReturn
    End Function

    Public Function CheckCompanyPhoneFormat(ByRef phone As String) As Boolean
        Dim boolReturn As Boolean

        ' The three parts take 2-5, 1-4 and 3-4 digits, so 03-1234-567 passes here but fails
        ' CheckPhoneFormat, which needs exactly four digits at the end.
        Dim phonePattern As String = "^\d{2,5}-\d{1,4}-\d{3,4}$"
        '空白の場合、Trueを返す
        If phone = "" Then
            Return True
        End If

        If System.Text.RegularExpressions.Regex.IsMatch(phone, phonePattern) Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckPhoneFormat(ByRef phone As String) As Boolean
        Dim boolReturn As Boolean

        ' Unlike the company pattern, the middle part may have five digits and the last part must
        ' have exactly four, so 012-34567-8901 passes.
        Dim phonePattern As String = "^\d{2,5}-\d{1,5}-\d{4}$"
        '空白の場合、Trueを返す
        If phone = "" Then
            Return True
        End If

        If System.Text.RegularExpressions.Regex.IsMatch(phone, phonePattern) Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckSubPhoneFormat(ByRef phone As String) As Boolean
        Dim boolReturn As Boolean

        ' Same pattern and empty rule as CheckPhoneFormat.
        Dim phonePattern As String = "^\d{2,5}-\d{1,5}-\d{4}$"
        '空白の場合、Trueを返す
        If phone = "" Then
            Return True
        End If

        If System.Text.RegularExpressions.Regex.IsMatch(phone, phonePattern) Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckSubSex(ByRef sex As String) As Boolean
        Dim boolReturn As Boolean

        ' Besides empty input, only the two exact strings below pass, so surrounding spaces cause
        ' a failure.
        If sex = "" Then
            Return True
        End If

        If sex = "男" Then
            boolReturn = True
        ElseIf sex = "女" Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckSubCorporationKind(ByRef corporationKind As String) As Boolean
        Dim boolReturn As Boolean

        '空白の場合、Trueを返す
        If corporationKind = "" Then
            Return True
        End If

        If corporationKind = "個人" Then
            boolReturn = True
        ElseIf corporationKind = "法人" Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckSubAttribute(ByRef attribute As String) As Boolean
        Dim boolReturn As Boolean

        '空白の場合、Trueを返す
        If attribute = "" Then
            Return True
        End If

        ' Compared as strings, so "01" or " 1" fails even though it is numerically equal.
        If attribute = "1" Then
            boolReturn = True
        ElseIf attribute = "0" Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckSubLivingDiv(ByRef livingDiv As String) As Boolean
        Dim boolReturn As Boolean

        '空白の場合、Trueを返す
        If livingDiv = "" Then
            Return True
        End If

        ' Accepts "99" as a third code alongside "0" and "1".
        If livingDiv = "1" Then
            boolReturn = True
        ElseIf livingDiv = "0" Then
            boolReturn = True
        ElseIf livingDiv = "99" Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckSubNum(ByRef num As String) As Boolean
        Dim boolReturn As Boolean

        '空白の場合、Trueを返す
        If num = "" Then
            Return True
        End If

        ' \A and \Z anchor the whole input, though \Z also allows one trailing newline; no sign or
        ' decimal point is allowed, and IgnoreCase has no effect on digits.
        Dim num_reg As New Regex("\A[0-9]+\Z", RegexOptions.IgnoreCase)
        Dim num_match As Match = num_reg.Match(num)
        If Not num_match.Success Then
            boolReturn = False
        Else
            boolReturn = True
        End If

        Return boolReturn
    End Function

    Public Function CheckSubFlowNum(ByRef flow As String) As Boolean
        Dim boolReturn As Boolean

        '空白の場合、Trueを返す
        If flow = "" Then
            Return True
        End If

        ' Every part is optional, so "12.5", "12.", ".5" and even "." pass, while "-1", "1e3" and
        ' "1.2.3" fail.
        Dim num_reg As New Regex("^[0-9]*(\.[0-9]*)?$", RegexOptions.IgnoreCase)
        Dim num_match As Match = num_reg.Match(flow)
        If Not num_match.Success Then
            boolReturn = False
        Else
            boolReturn = True
        End If

        Return boolReturn
    End Function

    Public Function CheckSubMinusNum(ByRef num As String) As Boolean
        Dim boolReturn As Boolean

        '空白の場合、Trueを返す
        If num = "" Then
            Return True
        End If

        ' An optional leading minus followed by one or more ASCII digits.
        Dim num_reg As New Regex("^[-]?[1-9]*[0-9]+$")
        ' Because [1-9]* can match nothing, leading zeros and "-0" pass ("007", "-0"), while a
        ' lone "-" or a "+" sign fails.
        Dim num_match As Match = num_reg.Match(num)
        If Not num_match.Success Then
            boolReturn = False
        Else
            boolReturn = True
        End If

        Return boolReturn
    End Function

    Public Function CheckSubUnit(ByRef unit As String) As Boolean
        Dim boolReturn As Boolean

        '空白の場合、Trueを返す
        If unit = "" Then
            Return True
        End If

        ' ㎡ is a single character, so "m2" is rejected.
        If unit = "坪" Then
            boolReturn = True
        ElseIf unit = "㎡" Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckCencelKind(ByRef cencelKind As String) As Boolean
        Dim boolReturn As Boolean

        ' There is no empty shortcut, so empty or Nothing returns False; the four strings must
        ' match exactly, including the half-width parentheses in 工期(納期).
        If cencelKind = "価格" Then
            boolReturn = True
        ElseIf cencelKind = "提案内容" Then
            boolReturn = True
        ElseIf cencelKind = "工期(納期)" Then
            boolReturn = True
        ElseIf cencelKind = "その他" Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckStopPostpone(ByRef stopPostpone As String) As Boolean
        Dim boolReturn As Boolean

        ' Empty input is rejected here too; only the two strings pass.
        If stopPostpone = "中止" Then
            boolReturn = True
        ElseIf stopPostpone = "延期" Then
            boolReturn = True
        Else
            boolReturn = False
        End If

        Return boolReturn
    End Function

    Public Function CheckGeneration(ByRef generation As String) As String
        Dim returnGeneration As Integer
        Dim nowYear As Integer = Now.Year

        ' A numeric value other than "0" is returned as the year itself ("1998" gives "1998"),
        ' while "0" or text gives last year. IsNumeric also accepts forms such as "0.0", which
        ' skip the "0" test, so CInt makes "0.0" into "0"; CInt rounds halves to even and throws
        ' OverflowException outside Integer range.
        If IsNumeric(generation) Then
            If generation = "0" Then
                returnGeneration = nowYear - 1
            Else
                returnGeneration = CInt(generation)
            End If
        Else
            returnGeneration = nowYear - 1
        End If

        Return returnGeneration.ToString
    End Function

    Public Function GetGeneration(ByRef nendai As String) As String
        Dim returnGeneration As Integer
        Dim nowYear As Integer = Now.Year

        If IsNumeric(nendai) Then
            If nendai = "0" Then
                returnGeneration = nowYear - 1
            Else
                ' Treats the input as a count of years back from now: with current year Y, "30"
                ' gives Y-30, while "0" or non-numeric input gives Y-1, the same fallback as
                ' CheckGeneration.
                returnGeneration = nowYear - CInt(nendai)
            End If
        Else
            returnGeneration = nowYear - 1
        End If

        Return returnGeneration.ToString
    End Function

    Public Function CheckLength(ByRef str As String, ByRef length As Integer) As Boolean
        Dim boolReturn As Boolean

        ' True when the string has at most length UTF-16 characters; Nothing throws
        ' NullReferenceException.
        If str.Length > length Then
            boolReturn = False
        Else
            boolReturn = True
        End If

        Return boolReturn
    End Function

    Public Function ConvertNullToInt(ByRef tr As DataRow, ByRef fieldName As String) As Integer
        Dim value As Integer

        ' DBNull becomes 0; otherwise CInt converts, rounding fractional values and throwing
        ' InvalidCastException for non-numeric text.
        If tr.IsNull(fieldName) Then
            value = 0
        Else
            value = CInt(tr(fieldName))
        End If

        Return value
    End Function

    Public Function ConvertNullToString(ByRef tr As DataRow, ByRef fieldName As String) As String
        Dim value As String

        If tr.IsNull(fieldName) Then
            value = ""
        Else
            value = CStr(tr(fieldName))
        End If

        Return value
    End Function

    Public Function ConvertNullToDate(ByRef tr As DataRow, ByRef fieldName As String) As String
        Dim value As String

        ' Same as ConvertNullToString; CStr formats a Date column's value with the current
        ' culture.
        If tr.IsNull(fieldName) Then
            value = ""
        Else
            value = CStr(tr(fieldName))
        End If

        Return value
    End Function

    Public Function ConvertNullToBoolean(ByRef tr As DataRow, ByRef fieldName As String) As Boolean
        Dim value As Boolean

        If tr.IsNull(fieldName) Then
            value = False
        Else
            ' CBool turns nonzero numbers into True and accepts the strings "True" and "False";
            ' other text throws.
            value = CBool(tr(fieldName))
        End If

        Return value
    End Function

    Public Function CheckMustKanaFromOld(ByRef tr As DataRow, ByRef fieldName As String) As String
        Dim value As String

        ' DBNull and empty both get the placeholder, which is full-width katakana and so passes
        ' checkZenkakuKana. The empty test runs only after IsNull fails, so it never sees DBNull.
        If tr.IsNull(fieldName) Then
            value = "ミニュウリョク"
        ElseIf tr(fieldName) = "" Then
            value = "ミニュウリョク"
        Else
            value = CStr(tr(fieldName))
        End If

        Return value
    End Function

    Public Function CheckMustZipFromOld(ByRef tr As DataRow, ByRef fieldName As String) As String
        Dim value As String

        If tr.IsNull(fieldName) Then
            ' 000-0000 matches the CheckZipCodeFormat pattern, so filled rows pass even the
            ' required zip check.
            value = "000-0000"
        ElseIf tr(fieldName) = "" Then
            value = "000-0000"
        Else
            value = CStr(tr(fieldName))
        End If

        Return value
    End Function

    Public Function CheckMustStringItemFromOld(ByRef tr As DataRow, ByRef fieldName As String) As String
        Dim value As String

        If tr.IsNull(fieldName) Then
            ' Null and empty values are both filled with 未入力.
            value = "未入力"
        ElseIf tr(fieldName) = "" Then
            value = "未入力"
        Else
            value = CStr(tr(fieldName))
        End If

        Return value
    End Function

    Public Function CheckMustPhoneFromOld(ByRef tr As DataRow, ByRef fieldName As String) As String
        Dim value As String

        If tr.IsNull(fieldName) Then
            ' 00-0000-0000 fits both the CheckPhoneFormat and CheckCompanyPhoneFormat patterns.
            value = "00-0000-0000"
        ElseIf tr(fieldName) = "" Then
            value = "00-0000-0000"
        Else
            value = CStr(tr(fieldName))
        End If

        Return value
    End Function

    Public Function CheckTextEscape(ByRef dataString As String) As String
        Dim returnStr As String

        ' Doubles every single quote so the text can sit inside a single-quoted SQL literal: it's
        ' becomes it''s. A second call doubles the quotes again, so apply it once per value;
        ' Nothing throws NullReferenceException.
        returnStr = dataString.Replace("'", "''")

        Return returnStr
    End Function

    Public Function checkEisuu(ByVal chTarget As String) As Boolean

        ' 空文字だったら true
        If chTarget = "" Then
            Return True
        End If

        '半角英数字(1文字以上)
        Dim anknum_reg As New Regex("^[0-9A-Za-z]+$")
        ' Only ASCII letters and digits pass; full-width letters and digits, and spaces, fail,
        ' though $ allows one trailing newline.
        Dim anknum_match As Match = anknum_reg.Match(chTarget)
        If Not anknum_match.Success Then
            Return False
        End If

        Return True
    End Function

    Public Function checkZenkakuKana(ByVal chTarget As String) As Boolean
        ' Tests one character at a time with 1-based Mid: each must lie from ァ through ー in
        ' code-point order, a span that includes ヴ, ・ and ー, or else be the full-width space.
        ' Because each test sees a single character, both branches of the alternation act as
        ' one-character checks.
        Dim intRi As Integer
        Dim strWork As String
        '渡された文字列が空白でない場合

        If chTarget <> "" Then
            '文字数分だけ繰り返して処理を行う
            For intRi = 1 To Len(chTarget)
                '一度に1文字取得する
                strWork = Mid(chTarget, intRi, 1)
                '全角のカタカナでない場合エラーとする
                If Not System.Text.RegularExpressions.Regex.IsMatch(strWork, "^[ァ-ー]|[　]+$") Then
                    '半角の場合エラーを返す
                    Return False
                End If
            Next intRi
        End If
        ' Reached for empty or Nothing input as well as when every character passed, so an empty
        ' value counts as valid.
        Return True
    End Function

End Class
