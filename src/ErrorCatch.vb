Imports System.Text

''' <summary>
''' Turns a SQL Server error number and message into a readable Chinese message; only numbers 547,
''' 515 and 2627 are rewritten.
''' </summary>
Public Class ErrorCatch

    ''' <summary>
    ''' Default property, so an instance can be indexed directly as obj(number, message).
    ''' </summary>
    Default Public ReadOnly Property ShowErrorMsgBox(ByVal ErrNumber As Integer, ByVal ErrMessage As String) As String
        Get
            Return ErrorProcess(ErrNumber, ErrMessage)
        End Get
    End Property

    Private Function ErrorProcess(ByVal ErrNumber As Integer, ByVal ErrMessage As String) As String


        Dim sb As New StringBuilder()

        Dim StartIndex As Integer
        Dim EndIndex As Integer
        Dim FieldName As String
        Dim TableName As String

        Select Case ErrNumber
            Case 547 '外鍵的限制 主從表內容，有其中資料，刪除或更新錯誤資訊。
                '以下--[INSERT 陳述式與 FOREIGN KEY 限制 "FK_QCF220_QCF100" 發生衝突。衝突發生在資料庫 "DORNEVEX"、資料表 "QCF100"，資料行 'CategoryNo1'。陳述式已經結束。
                StartIndex = ErrMessage.IndexOf("資料表") + 5
                ' The table name runs from five characters past the marker word up to the quote
                ' that matches the one before it, single or double; if either one is missing,
                ' Substring throws.
                EndIndex = ErrMessage.IndexOf(ErrMessage.Chars(StartIndex - 1), StartIndex)
                TableName = FormatTableName(ErrMessage.Substring(StartIndex, EndIndex - StartIndex))

                ' "column" plus a space and the opening quote is 8 characters, so for "column
                ' 'CategoryNo1'" the start lands on the C; a message without "column" names the
                ' field after "資料行" as above.
                StartIndex = ErrMessage.IndexOf("column") + 8
                If StartIndex < 8 Then StartIndex = ErrMessage.IndexOf("資料行") + 5
                EndIndex = ErrMessage.IndexOf("'", StartIndex)
                FieldName = GetCHFieldName(ErrMessage.Substring(StartIndex, EndIndex - StartIndex))

                sb.Append("儲存失敗！因為【" + TableName + "】裡有")
                sb.Append("這個" + FieldName + "的資料！")

            Case 515 '資料行輸入錯誤就不能空白
                '--[INSERT 陳述式會導致 column 'RelationID',資料表 'QCF220'; 不允許資料行有 NULL 值。INSERT 失敗。陳述式已經結束。
                StartIndex = ErrMessage.IndexOf("資料行 '") + 5
                ' Same pattern: skip five characters past the marker word, stop at the next single
                ' quote; a message without "資料行 '" names the field after "column" as above.
                If StartIndex < 5 Then StartIndex = ErrMessage.IndexOf("column") + 8
                EndIndex = ErrMessage.IndexOf("'", StartIndex)
                FieldName = GetCHFieldName(ErrMessage.Substring(StartIndex, EndIndex - StartIndex))
                sb.Append("存取失敗！因為【" + FieldName + "】輸入錯誤！")

            Case 2627  '索引重覆
                sb.Append("索引重覆！請重新輸入！")
            ' Any other error number passes the original message through unchanged.
            Case Else
                sb.Append(ErrMessage)
        End Select

        Return sb.ToString()
    End Function

    '-----------以下函式-------SQL資料庫的(表格名)---->(中文名)。
    Private Function FormatTableName(ByVal strTableName As String) As String

        FormatTableName = strTableName
        ' Matching is case-insensitive here; unmatched names are returned as given.
        Select Case strTableName.ToUpper()
            Case "QCF100" '-------關係種類
                FormatTableName = "關係種類"
            Case "QCF110" '-------關係大類
                FormatTableName = "關係大類"
            Case "QCF120" '-------關係小類
                FormatTableName = "關係小類"
            Case "QCF130" '-------關係等級
                FormatTableName = "關係等級"
            Case "QCF140" '-------行業建檔
                FormatTableName = "行業建檔"
            ' QCF140 and QCF150 both map to the same display name.
            Case "QCF150" '-------行業建檔
                FormatTableName = "行業建檔"
            Case "QCF200" '-------拜訪性質建檔
                FormatTableName = "拜訪性質建檔"
            Case "QCF210" '-------禮儀性質建檔
                FormatTableName = "禮儀性質建檔"
            Case "QCF220" '-------人員基本資料檔
                FormatTableName = "人員基本資料檔"
            Case "QCF240", "QCF241" '-------人際拜訪檔
                FormatTableName = "人際拜訪檔"
            Case "QCF260" '-------我的婚喪喜慶檔
                FormatTableName = "我的婚喪喜慶檔"
            Case "QCF270" '-------禮金支出紀錄
                FormatTableName = "禮金支出紀錄"
        End Select
    End Function
    '--------------以下的函式------------資料庫的(欄位英文名)。------轉換(資料行----->中文名稱)
    Public Function GetCHFieldName(ByVal strFieldName As String) As String

        ' Unlike table names, field matching is case-sensitive; unknown names come back unchanged.
        Select Case strFieldName
            Case "PersonID", "PID"
                GetCHFieldName = "人員編號" '---人員基本資料檔
            Case "CategoryNo1"
                GetCHFieldName = "關係大類" '------關係大類
            Case "CategoryNo2"
                GetCHFieldName = "關係小類" '------關係小類
            Case "RelationID"
                GetCHFieldName = "關係編號" '------常用_關係編號檔
            Case "LevelNo"
                GetCHFieldName = "關係等級" '------關係等級
            Case "EduNo"
                GetCHFieldName = "學歷編號" '------學歷建檔
            Case "IndustryName"
                GetCHFieldName = "行業編號" '------行業建檔
            Case "VisitNo"
                GetCHFieldName = "拜訪性質" '------拜訪性質建檔
            Case "RiteNo"
                GetCHFieldName = "禮儀性質" '------禮儀性質建檔
            Case "ProductName"
                GetCHFieldName = "商品編號" '------產品名稱檔
            Case "QTY"
                GetCHFieldName = "數量"
            Case "Price"
                GetCHFieldName = "單價"
            Case "AMT"
                GetCHFieldName = "金額"
            Case "RemindNo"
                GetCHFieldName = "提醒編號" '------提醒紀錄檔
            Case Else
                GetCHFieldName = strFieldName
        End Select
    End Function
    '----------------以下函式----------資料庫Action(英文動作)--->(中文動作)。
    Private Function GetCHAction(ByVal strAction As String) As String

        ' Any other action leaves the result as Nothing.
        Select Case strAction
            Case "INSERT"
                GetCHAction = "新增"
            Case "DELETE"
                GetCHAction = "刪除"
            Case "UPDATE"
                GetCHAction = "更新"
        End Select
    End Function
End Class
