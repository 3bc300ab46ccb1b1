Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports AuthKeyGenerator.Generating
''' <summary>
''' SY110 ¨Ï¥ÎªÌ³]©w
''' </summary>
''' <remarks></remarks>
Public Class SY110
    Inherits DALBase


#Region " ­Ü¼Æ»P±Ý©Ê½Ð¯Z²Î"
    ''' <summary>
    ''' Built by CreateDataSet and then given its insert, update and delete commands by
    ''' SetSqlCommand. UpdateDataSet builds it on demand while it is still Nothing.
    ''' </summary>
    Private sdaSY110 As SqlDataAdapter
    Private mStrBegID As String = ""
    ''' <summary>
    ''' With no range set, IDs from the empty string up to the single character Chr(255) are listed.
    ''' </summary>
    Private mStrEndID As String = Chr(255)
    Private mStrUserName As String = ""

    ''' <summary>
    ''' ¨Ï¥ÎªÌ¥N¸¹°_°é
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property

    ''' <summary>
    ''' ¨Ï¥ÎªÌ¥N¸¹°±Ãä
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' Chr(255) is appended so that IDs continuing the given value still pass
            ' UserID<=@EndID, where the collation sorts that character after those used in IDs.
            ' For example, EndID 'A1' then admits 'A105'.
            mStrEndID = Value & Chr(255)
        End Set
    End Property

    ''' <summary>
    ''' ¨Ï¥ÎªÌ¦WºÙ
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' ¸Ó¦r¦ê¦³­È®É¤~±Ò¥Î¸Ó¿z¿ï±ø¥ó
    ''' </remarks>
    Public WriteOnly Property UserName() As String
        Set(ByVal Value As String)
            mStrUserName = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' «Ø¥ßDataset
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CreateDataSet() As System.Data.DataSet
        ' Builds the select, binds the filter, fills the Users table of a typed dsSY110, and then
        ' prepares the change commands. After it returns, the adapter is ready for UpdateDataSet.
        Dim dsSource As New dsSY110
        Dim sbSQL As New Text.StringBuilder
        sbSQL.Remove(0, sbSQL.Length)
        sbSQL.Append("SELECT UserID, UserName, PasswordCode,IsAdmin FROM Users ")
        sbSQL.Append("WHERE UserID>=@BegID And UserID<=@EndID ")
        ' The LIKE clause is added only when a name was set, though the parameter is bound either
        ' way. The % signs make it a contains match, so 'an' finds 'Manager'. Size 22 leaves room
        ' for both % signs around a 20-character name.
        If mStrUserName <> "" Then
            sbSQL.Append("AND UserName LIKE @UserName ")
        End If
        sbSQL.Append("ORDER BY UserID;")
        sdaSY110 = New SqlClient.SqlDataAdapter(sbSQL.ToString, ConnectionString)
        With sdaSY110.SelectCommand
            .Parameters.Add("@BegID", SqlDbType.VarChar, 10)
            .Parameters.Add("@EndID", SqlDbType.VarChar, 10)
            .Parameters.Add("@UserName", SqlDbType.VarChar, 22)
            .Parameters("@BegID").Value = mStrBegID
            .Parameters("@EndID").Value = mStrEndID
            .Parameters("@UserName").Value = "%" & mStrUserName & "%"
        End With
        sdaSY110.Fill(dsSource, "Users")
        SetSqlCommand()
        Return dsSource
    End Function
    ''' <summary>
    ''' ³]©wInsert¡BUpdate¡BDelete Command
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub SetSqlCommand()
        ' All three commands share one connection that is open only while they are built. The
        ' adapter opens it again itself when Update runs.
        Dim sbSQL As New Text.StringBuilder
        Dim myConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim myCommand As SqlClient.SqlCommand
        Dim dtmpParam As SqlClient.SqlParameter
        myConnection.Open()
        sbSQL.Remove(0, sbSQL.Length)
        ' IsAdmin is selected but neither inserted nor updated. On insert it is left to the
        ' database; on update it stays unchanged.
        sbSQL.Append("INSERT INTO Users(UserID, UserName, PasswordCode) ")
        sbSQL.Append("VALUES (@UserID, @UserName, @PasswordCode) ")
        myCommand = New SqlClient.SqlCommand(sbSQL.ToString, myConnection)
        SetCmd(myCommand)
        sdaSY110.InsertCommand = myCommand

        sbSQL.Remove(0, sbSQL.Length)
        myCommand = New SqlClient.SqlCommand("DELETE FROM Users WHERE UserID = @UserID", myConnection)
        ' Delete binds UserID to the Original row version, so a row whose key was edited before
        ' deletion is still matched by the key it was loaded with.
        dtmpParam = myCommand.Parameters.Add("@UserID", SqlDbType.VarChar, 10, "UserID")
        dtmpParam.SourceVersion = DataRowVersion.Original
        sdaSY110.DeleteCommand = myCommand

        sbSQL.Append("UPDATE Users SET UserID = @UserID, UserName = @UserName, PasswordCode = @PasswordCode ")
        sbSQL.Append("WHERE (UserID = @OldUserID) ")
        myCommand = New SqlClient.SqlCommand(sbSQL.ToString, myConnection)
        SetCmd(myCommand)
        ' @UserID takes the current value and @OldUserID the original one, so an update can change
        ' the key. A row loaded as '0003' and edited to '0007' runs SET UserID='0007' WHERE
        ' UserID='0003'.
        dtmpParam = myCommand.Parameters.Add("@OldUserID", SqlDbType.VarChar, 10, "UserID")
        dtmpParam.SourceVersion = DataRowVersion.Original
        sdaSY110.UpdateCommand = myCommand
        myConnection.Close()
    End Sub

    Private Sub SetCmd(ByRef cmd As SqlClient.SqlCommand)
        cmd.Parameters.Add("@UserID", SqlDbType.VarChar, 10, "UserID")
        cmd.Parameters.Add("@PasswordCode", SqlDbType.VarChar, 20, "PasswordCode")
        cmd.Parameters.Add("@UserName", SqlDbType.VarChar, 10, "UserName")
    End Sub

    ''' <summary>
    ''' ·s¼W®É¡Aadd parameter
    ''' </summary>
    ''' <param name="cmd"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub AddDetailParameters(ByVal cmd As SqlClient.SqlCommand)
    End Sub

    ''' <summary>
    ''' ·s¼W®É¡Aadd parameter
    ''' </summary>
    ''' <param name="cmd"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub AddMasterParameters(ByVal cmd As SqlClient.SqlCommand)
    End Sub

    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean

    End Function
    ''' <summary>
    ''' ¦Û°ÊÂ²¤J¨Ï¥ÎªÌ½s¸¹
    ''' </summary>
    ''' <param name="strCriterial">­ì©l³]©w­È</param>
    ''' <returns>¥¿½T­È</returns>
    ''' <remarks>
    '''   ·ístrCriterial=""¡A¨ú³Ì¤jitemno¡A³q±`¬O«Ø¥ß·s¸ê®Æ®ÉªºÀH¾÷ª½
    '''   ·ístrCriterial<>""¡A¦Û°Ê´«¥Nstrcriterial¦r¸¹«á»·»·©I¥Ü¨ì³Ì¥k¥ì
    ''' </remarks>
    Public Function AddUserID(ByVal strCriterial As String) As String
        ' When Users has any row, the result is the trimmed MAX(UserID) passed through
        ' myUtility.AutoIncreseNo, and strCriterial is ignored. strCriterial must not be Nothing,
        ' because Trim is called on it first.
        Dim myUtility As Utility = New Utility
        Dim myConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim myCommand As SqlClient.SqlCommand
        Dim sbSQL As New Text.StringBuilder
        Dim dr As SqlClient.SqlDataReader
        Dim strID As String = ""
        sbSQL.Remove(0, sbSQL.Length)
        sbSQL.Append("SELECT MAX(UserID) AS MaxID  From Users  ")
        strCriterial = strCriterial.Trim

        Try
            myConnection.Open()
            myCommand = New SqlClient.SqlCommand(sbSQL.ToString, myConnection)
            ' CloseConnection makes dr.Close close the connection too; the Close in Finally covers
            ' paths where no reader was opened.
            dr = myCommand.ExecuteReader(CommandBehavior.CloseConnection)
            If dr.Read Then
                If Not TypeOf (dr.Item("MaxID")) Is DBNull Then
                    strID = CStr(dr.Item("MaxID")).Trim
                    strID = myUtility.AutoIncreseNo(strID)
                End If
            End If
            dr.Close()
        Catch SQLex As SqlException
            SetErrorMsg(SQLex.Message, SQLex.Number)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
        Finally
            myConnection.Close()
        End Try
        If strID = "" Then  '·í¸Ó®w¬°ªÅ®É¡§ó+1
            ' With no criterion, the first ID is '0001'. Otherwise the trimmed criterion goes
            ' through myUtility.FullString with length 10, the UserID width the parameters use.
            If strCriterial = "" Then
                strID = "0001"
            Else
                strID = strCriterial
                strID = myUtility.FullString(strID, 10)
            End If
        End If
        Return strID
    End Function

    Public Function CheckUserID(ByVal CurrentID As String) As Boolean 'As True if not referenced
        Dim myConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim myCommand As New SqlClient.SqlCommand("sp_INVCheckUserID", myConnection)
        myConnection.Open()
        With myCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@UserID", SqlDbType.VarChar, 10)
            .Parameters.Item("@UserID").Value = CurrentID
            Try
                ' True when the value the procedure returns is zero; no row gives Nothing, which
                ' CInt turns into 0, so also True.
                CheckUserID = (CInt(.ExecuteScalar) = 0)
            Finally
                myConnection.Close()
            End Try
        End With
    End Function


    ''' <summary>
    ''' Adding, deleting and modifying all run UpdateDataSet. The adapter chooses the insert, delete
    ''' or update command for each row from that row's state, not from which of these methods was
    ''' called.
    ''' </summary>
    Protected Overrides Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            RunAddData = UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            RunAddData = False
        End Try
    End Function

    Protected Overrides Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            RunDeleteData = UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            RunDeleteData = False
        End Try
    End Function

    Protected Overrides Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            RunModifyData = UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            RunModifyData = False
        End Try
    End Function
    Protected Overrides Function UpdateDataSet(ByRef inDS As System.Data.DataSet) As Boolean
        If Not inDS Is Nothing Then
            Dim TableName As String = "Users"
            UpdateDataSet = False
            Try
                ' CreateDataSet is called here for its adapter and commands; the query it runs
                ' with the current filter is discarded.
                If sdaSY110 Is Nothing Then 'ADD ½Ð»P¥xData Set
                    CreateDataSet()
                End If
                ' Only inDS's Users table is applied. The result stays False when an exception is
                ' caught and recorded, and also when inDS is Nothing.
                sdaSY110.Update(inDS, TableName)
                UpdateDataSet = True
            Catch SQLex As SqlException
                SetErrorMsg(SQLex.Message, SQLex.Number)
            Catch ex As Exception
                SetErrorMsg(ex.Message)
            End Try
        End If
    End Function

End Class
