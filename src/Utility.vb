' Helpers for the data classes: number sequencing, date and string formatting, rounding, and small
' database lookups. GetMaxNo reads the largest key that has a given prefix and hands it to
' AutoIncreseNo. When no key is found, it falls back to FullString or "001", after
' AutoDateToString has turned a date criterion into the prefix. The parameter helpers send their
' commands through the private RunGetDataSetProcedure and RunUpdateProcedure, and every database
' method opens and closes its own connection.
Option Strict On

Imports System.Text
Imports System.Data.SqlClient
Imports System.Windows.Forms

Public Class Utility
    Inherits DataObject

    ''' <summary>
    ''' Return the connection string of the SQL Server
    ''' </summary>
    Public Shared ReadOnly Property DefaultConnDBString() As String
        Get
            Return System.Configuration.ConfigurationSettings.AppSettings("ConnectSQLString")
        End Get
    End Property

    '自動累續號碼
    Friend Function AutoIncreseNo(ByVal xNumber As String) As String
        Dim l As Integer
        Dim n As String
        Dim strOriginal As String

        ' Increments the trailing digit run with carry, so "A009" becomes "A010". Trailing
        ' non-digits are dropped first and are not restored, so "AB12X" becomes "AB13".
        xNumber = Trim(xNumber)
        l = Len(xNumber)
        ' Empty or digit-free input exits here and returns Nothing, which a comparison with ""
        ' treats as empty.
        If l < 1 Then Exit Function
        n = Mid(xNumber, l, 1)
        Do Until n >= "0" And n <= "9"
            xNumber = Left(xNumber, l - 1)
            l = Len(xNumber)
            If l < 1 Then Exit Function
            n = Mid(xNumber, l, 1)
        Loop
        strOriginal = xNumber
        Do While l >= 1
            n = Mid(xNumber, l, 1)
            If n >= "0" And n <= "9" Then
                ' Str puts a leading space before positive numbers, so Right keeps only the last
                ' digit: 9 gives " 10", writes "0" and carries to the left.
                Mid(xNumber, l, 1) = Right(Str(Val(n) + 1), 1)
                If n = "9" Then
                    l = l - 1
                Else
                    l = 0
                End If
            Else
                l = 0
            End If
        Loop
        ' When the carry runs off the left end or into a letter, the result compares lower, so
        ' "99" becomes "00" and then "990", and "A9" becomes "A90".
        If xNumber <= strOriginal Then
            xNumber = strOriginal & "0"
        End If
        AutoIncreseNo = xNumber
        Exit Function
    End Function

    '字串化DateTime
    Public Function AutoDateToString(ByVal Value As DateTime) As String
        ' Zero-pads month and day into yyyyMMdd, so month 3 and day 5 give the year followed by
        ' "0305".
        Dim strYear As String = CStr(Value.Year)
        Dim strMonth As String = CStr(Value.Month)
        Dim stringDay As String = CStr(Value.Day)
        If strMonth.Length = 1 Then
            strMonth = "0" & strMonth
        End If
        If stringDay.Length = 1 Then
            stringDay = "0" & stringDay
        End If
        Return strYear & strMonth & stringDay
    End Function

    Friend Function FullString(ByVal Value As String, ByVal MaxLength As Integer) As String
        ' Shorter values are padded with "0" to MaxLength - 1 characters and end in "1", so "A12"
        ' with 6 gives "A12001". Values of MaxLength or longer are returned unchanged.
        If Value.Length <= (MaxLength - 1) Then
            For i As Integer = 1 To MaxLength - 1
                If i > Value.Length Then
                    Value = Value & "0"
                End If
            Next
            Value = Value & "1"
        End If
        Return Value
    End Function

    '海方代
    Public Function FormatDateString(ByVal Value As String) As String
        ' Parsing follows the current culture and throws on text that is not a date; the "/" in
        ' the pattern prints the culture's date separator.
        Return Format(CType(Value, Date), "yyyy/MM/dd")
    End Function

    '计代 Decimal 计が
    Public Function RoundValue(ByVal Value As Double, Optional ByVal myDecimal As Integer = 0) As Double

        Dim dblResult As Double = Value
        Dim lngDM As Long
        If Value <> 0 Then
            ' A negative myDecimal makes Math.Pow a fraction that CLng turns into 0, so the guard
            ' below resets the scale to 1 and the result is a whole number.
            lngDM = CLng(Math.Pow(10, myDecimal))
            If lngDM <= 0.000001 Then
                lngDM = 1 '0 s砰いian Except
            End If
            ' Adds just over one half and floors; the extra 0.0000001 absorbs binary error. For
            ' example, 2.345 at 2 places gives Int(235.0000001) / 100 = 2.35, and -2.345 gives
            ' -2.34.
            dblResult = Int(Value * lngDM + 0.5000001) / lngDM
        End If
        Return dblResult
    End Function

    '浪d戈┮ㄏノ Stored Procedure:sp_CheckDuplicate
    '@TableName 戈北 
    '@Value 浪d戈圈
    Public Function RunCheckDuplicate(ByVal TableName As String, ByVal Value As String) As Boolean
        Dim objConn As New SqlConnection(ConnectionString)
        Dim objCommand As New SqlCommand("sp_CheckDuplicate", objConn)
        Dim i As Integer
        With objCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@TableName", SqlDbType.NVarChar, 10).Value = TableName
            .Parameters.Add("@Value", SqlDbType.NVarChar, 20).Value = Value
        End With
        objConn.Open()
        Try
            i = CInt(objCommand.ExecuteScalar)
        Finally
            objConn.Close()
        End Try

        ' True means sp_CheckDuplicate returned no match; a result with no rows is Nothing, which
        ' CInt turns into 0, so that case is also True.
        If i = 0 Then 'д把计В锣Where Value
            Return True
        Else
            Return False
        End If
    End Function

    '玻幡s夹讣 Intro.:Look for Max ID
    ' @strCriterial   :top Criterial 
    ' @strTableName   :3i匡X   
    ' @strKeyName     ::Key  
    ' @iMaxLength     :Max Length     
    Public Function GetMaxNo(ByVal strCriterial As String, ByVal strTableName As String, ByVal strKeyName As String, ByVal iMaxLength As Integer) As String

        ' DB Connection
        Dim ConAccount As New SqlConnection(ConnectionString)
        ' SQL String
        Dim strSQL As New StringBuilder
        ' SQL Command
        Dim Cmd As SqlCommand
        ' SQL DataReader
        Dim ValueReader As SqlDataReader
        Dim strResult As String = ""

        If IsDate(strCriterial) Then
            strCriterial = AutoDateToString(CType(strCriterial, Date))
        End If
        strSQL.Remove(0, strSQL.Length)
        ' Key and table names go into the SQL text, while the prefix goes in as @Criterial, sized
        ' to its own length.
        strSQL.Append("SELECT MAX(" & strKeyName & ") AS MaxID  From " & strTableName)
        strCriterial = strCriterial.Trim
        If strCriterial <> "" Then
            strSQL.Append(" WHERE LEFT(" & strKeyName & "," & strCriterial.Length.ToString & ")=@Criterial")
        End If
        Try
            ConAccount.Open()
            Cmd = New SqlCommand(strSQL.ToString, ConAccount)
            If strCriterial <> "" Then
                Cmd.Parameters.Add("@Criterial", SqlDbType.NVarChar, strCriterial.Length).Value = strCriterial
            End If
            ValueReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)
            If ValueReader.Read() Then
                If Not TypeOf (ValueReader("MaxID")) Is System.DBNull Then
                    strResult = CStr(ValueReader("MaxID")).Trim()
                    strResult = AutoIncreseNo(strResult)
                End If
            End If
            ValueReader.Close()
        Catch objException As SqlException
            ' Only SqlException is caught; after the message the method falls through to the
            ' defaults below.
            MessageBox.Show(objException.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            ConAccount.Close()
        End Try
        'Return Value
        If strResult = "" Then
            If strCriterial = "" Then
                strResult = "001"
            Else
                strResult = strCriterial
                strResult = FullString(strResult, iMaxLength)
            End If
        End If
        Return strResult
    End Function

    ' Parameter update / creation
    Public Function CreateUpdateParValue(ByVal ParName As String, ByVal ParValue As String) As Integer
        Dim objCmd As New SqlCommand
        objCmd.Parameters.Add("@ParName", ParName)
        objCmd.Parameters.Add("@ParValue", ParValue)
        Return RunUpdateProcedure("sp_ParamUpdate", objCmd)
    End Function

    ' Parameter Value GET
    Public Function GetParValue(ByVal ParName As String) As String
        Dim objCmd As New SqlCommand
        objCmd.Parameters.Add("@ParName", ParName)
        Dim dt As DataTable = RunGetDataSetProcedure("sp_GetParValue", objCmd)
        If dt.Rows.Count > 0 Then
            ' Convert.ToString turns a DBNull ParValue into "", so a missing row and a null value
            ' both return "".
            Return Convert.ToString(dt.Rows(0)("ParValue"))
        Else
            Return ""
        End If
    End Function

    '檢查User權限
    Public Function CheckAuthority(ByVal currentUserNo As String, ByVal ProgramID As String) As Boolean
        Dim objConn As New SqlConnection(ConnectionString)
        Dim objCmd As New SqlCommand
        Dim obj As Object
        Dim blnResult As Boolean = True

        Try
            'Open
            objCmd.Connection = objConn
            objCmd.CommandText = "SELECT Running FROM UserAuthority WHERE UserID = @UserID " & _
                                 "AND ProgramID = @ProgramID AND Running = 1"
            objCmd.Parameters.Add("@UserID", SqlDbType.NVarChar).Value = IIf(currentUserNo Is Nothing, "", currentUserNo)
            objCmd.Parameters.Add("@ProgramID", SqlDbType.NVarChar).Value = IIf(ProgramID Is Nothing, "", ProgramID)

            objConn.Open()
            ' Only rows with Running = 1 match, so an unauthorised user yields Nothing, which
            ' converts to False; errors reach the caller.
            obj = objCmd.ExecuteScalar()
            blnResult = CType(obj, Boolean)
        Finally
            'Close
            objConn.Close()
        End Try

        Return blnResult

    End Function

#Region "参忌 protected function "
    ''' <summary>
    ''' Sets the command's text, type and connection itself. The table is named after spName and
    ''' only the first is returned. A failed Open or Fill reaches the caller.
    ''' </summary>
    Private Function RunGetDataSetProcedure(ByVal spName As String, ByVal cmd As SqlCommand) As DataTable
        Dim objDs As New DataSet
        Dim objConn As New SqlConnection(ConnectionString)
        Dim objDa As New SqlDataAdapter(cmd)
        cmd.CommandText = spName
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Connection = objConn
        Try
            objConn.Open()
            objDa.Fill(objDs, spName)
        Finally
            '解数
            objConn.Close()
        End Try
        Return objDs.Tables(0)
    End Function

    ''' <summary>
    ''' Errors from Open and from the execution reach the caller.
    ''' </summary>
    Private Function RunUpdateProcedure(ByVal spName As String, ByVal cmd As SqlCommand) As Integer
        '参璸计r
        Dim intI As Integer = 0
        Dim objConn As New SqlConnection(ConnectionString)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = spName
        cmd.Connection = objConn
        objConn.Open()
        Try
            ' The affected-row count is returned as is, which CreateUpdateParValue passes on.
            intI = cmd.ExecuteNonQuery()
        Finally
            objConn.Close()
        End Try
        Return intI
    End Function
#End Region

End Class
