Imports System.Data.SqlClient
Imports System.Text

Public Class SY130
    Inherits DALBase

    ''' <summary>
    ''' The master adapter reads Users, and the detail adapter reads UserAuthority. Only the detail
    ''' adapter receives insert, delete and update commands in SetSqlCommand.
    ''' </summary>
    Private sdaSY130Master As SqlDataAdapter
    Private sdaSY130Detail As SqlDataAdapter

    Private Const MasterTableName As String = "Users"
    Private Const DetailTableName As String = "UserAuthority"

    Private mStrBegID As String = ""
    ''' <summary>
    ''' With these defaults both queries cover all user IDs: empty start and a Chr(255) end.
    ''' </summary>
    Private mStrEndID As String = Chr(255)
    Private mStrUserName As String = ""
    Private mStrBegModuleID As String = ""
    Private mStrEndModuleID As String = ""
    ''' <summary>
    ''' Left as Nothing by default. In VB, Nothing compares equal to "", so the ModuleName filter is
    ''' skipped and its parameter becomes "%%".
    ''' </summary>
    Private mStrModuleName As String

    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property

    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' Chr(255) is appended so user IDs that begin with the end value still fall inside the
            ' range, e.g. EndID "A1" also admits "A100" wherever that character sorts after
            ' ordinary characters.
            mStrEndID = Value & Chr(255)
        End Set
    End Property

    Public WriteOnly Property UserName() As String
        Set(ByVal Value As String)
            mStrUserName = Value
        End Set
    End Property

    Public WriteOnly Property BegModuleID() As String
        Set(ByVal Value As String)
            mStrBegModuleID = Value
        End Set
    End Property

    Public WriteOnly Property EndModuleID() As String
        Set(ByVal Value As String)
            mStrEndModuleID = Value
        End Set
    End Property

    Public WriteOnly Property ModuleName() As String
        Set(ByVal Value As String)
            mStrModuleName = Value
        End Set
    End Property

    Public Overrides Function CreateDataSet() As System.Data.DataSet
        Dim ds As New dsSY130

        ' Create SELECT sql command
        Dim sb As New StringBuilder

        ' Create Sql DataAdapters
        sb.Remove(0, sb.Length)

        sb.Append("SELECT UserID, UserName,IsAdmin FROM Users ")
        sb.Append("WHERE UserID>=@BegID And UserID<=@EndID ")
        ' Adding the name filter only when it is non-empty keeps a blank name from narrowing the
        ' list. The %-wrapped parameter below is bound regardless.
        If mStrUserName <> "" Then sb.Append("AND UserName LIKE @UserName ")
        sb.Append("ORDER BY UserID;")
        sdaSY130Master = New SqlDataAdapter(sb.ToString, ConnectionString)

        With sdaSY130Master.SelectCommand
            .Parameters.Add("@BegID", SqlDbType.VarChar, 10)
            .Parameters.Add("@EndID", SqlDbType.VarChar, 10)
            .Parameters.Add("@UserName", SqlDbType.VarChar, 20)

            .Parameters("@BegID").Value = mStrBegID
            .Parameters("@EndID").Value = mStrEndID
            .Parameters("@UserName").Value = "%" & mStrUserName & "%"
        End With

        ' Fill data into dataset
        sdaSY130Master.Fill(ds, MasterTableName)

        sb.Remove(0, sb.Length)
        ' Each authority row carries its module and program names, so the detail grid can show
        ' them without further lookups.
        sb.Append("SELECT Modules.ModuleID, Modules.ModuleName,UserAuthority.UserID, UserAuthority.ProgramID, UserAuthority.Running, Programs.ProgramName ")
        sb.Append("FROM UserAuthority INNER JOIN Programs ON UserAuthority.ProgramID = Programs.ProgramID ")
        ' A program belongs to the module named by the first two characters of its ID, e.g.
        ' ProgramID "SY130" joins ModuleID "SY".
        sb.Append("INNER JOIN Modules ON Left(UserAuthority.ProgramID,2) = Modules.ModuleID ")
        ' The detail query reuses the master's UserID range, so both tables describe the same set
        ' of users.
        sb.Append("WHERE UserID>=@BegID And UserID<=@EndID ")
        ' The user-name filter goes through a subquery on Users, because UserAuthority itself has
        ' no name column.
        If mStrUserName <> "" Then sb.Append("AND UserAuthority.UserID IN (SELECT UserID FROM Users WHERE UserName LIKE @UserName) ")
        ' The module bounds are inclusive and applied only when set, so an empty end leaves the
        ' upper side open.
        If mStrBegModuleID <> "" Then sb.Append("AND ModuleID>=@BegModuleID ")
        If mStrEndModuleID <> "" Then sb.Append("AND ModuleID<=@EndModuleID ")
        If mStrModuleName <> "" Then sb.Append("AND ModuleName LIKE @ModuleName ")
        sb.Append("ORDER BY UserID;")
        sdaSY130Detail = New SqlDataAdapter(sb.ToString, ConnectionString)

        With sdaSY130Detail.SelectCommand
            .Parameters.Add("@BegID", SqlDbType.VarChar, 10)
            .Parameters.Add("@EndID", SqlDbType.VarChar, 10)
            .Parameters.Add("@UserName", SqlDbType.VarChar, 20)
            .Parameters.Add("@BegModuleID", SqlDbType.VarChar, 10)
            .Parameters.Add("@EndModuleID", SqlDbType.VarChar, 10)
            .Parameters.Add("@ModuleName", SqlDbType.VarChar, 30)

            .Parameters("@BegID").Value = mStrBegID
            .Parameters("@EndID").Value = mStrEndID
            .Parameters("@UserName").Value = "%" & mStrUserName & "%"
            .Parameters("@BegModuleID").Value = mStrBegModuleID
            .Parameters("@EndModuleID").Value = mStrEndModuleID
            .Parameters("@ModuleName").Value = "%" & mStrModuleName & "%"
        End With

        ' Fill data into dataset
        sdaSY130Detail.Fill(ds, DetailTableName)

        ' Create relationship
        Dim dt1 As DataTable = ds.Tables(MasterTableName)
        Dim dt2 As DataTable = ds.Tables(DetailTableName)
        Dim strKeyColumnName As String = "UserID"
        Dim strRelationName As String = "UsersUserAuthority"
        Dim dr As DataRelation = CreateDataRelation(dt1, dt2, strKeyColumnName, strRelationName)
        ' The relation links each Users row to its UserAuthority rows by UserID. The detail table
        ' is filled before this line, so both tables already hold rows when the relation is added.
        ds.Relations.Add(dr)
        sdaSY130Detail.Fill(ds, "Users.UsersUserAuthority")

        ' Runs last because it assigns commands onto sdaSY130Detail, which only exists after the
        ' fill above.
        SetSqlCommand()

        Return ds
    End Function

    Protected Overrides Sub SetSqlCommand()
        Dim cmd As SqlCommand
        Dim sb As New StringBuilder
        Dim cnErp As New SqlConnection(ConnectionString)

        cnErp.Open()

        ' Insert data command
        sb.Remove(0, sb.Length)
        sb.Append("INSERT INTO UserAuthority(UserID, ProgramID, Running) ")
        sb.Append("VALUES (@UserID, @ProgramID, @Running) ")
        cmd = New SqlCommand(sb.ToString, cnErp)
        SetCmd(cmd)
        sdaSY130Detail.InsertCommand = cmd

        ' Delete data command
        sb.Remove(0, sb.Length)
        cmd = New SqlCommand("DELETE FROM UserAuthority WHERE (ProgramID = @ProgramID) AND (UserID = @UserID)", cnErp)
        ' Both keys read the row's original version, so a row is deleted by the values it had when
        ' loaded, not by any later edit.
        cmd.Parameters.Add(New SqlParameter("@ProgramID", SqlDbType.VarChar, 10, ParameterDirection.Input, False, 0, 0, "ProgramID", DataRowVersion.Original, Nothing))
        cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.VarChar, 10, ParameterDirection.Input, False, 0, 0, "UserID", DataRowVersion.Original, Nothing))
        sdaSY130Detail.DeleteCommand = cmd

        ' Update data command
        sb.Append("UPDATE UserAuthority SET UserID = @UserID, ProgramID = @ProgramID, Running = @Running ")
        sb.Append("WHERE (ProgramID = @oldProgramID) AND (UserID = @oldUserID) ")
        cmd = New SqlCommand(sb.ToString, cnErp)
        SetCmd(cmd)
        ' The SET values come from the current version through SetCmd, and the WHERE uses the
        ' original values. This lets an edit move a right to another program or user: changing
        ' ProgramID "SY118" to "SY130" updates the row still stored as "SY118".
        cmd.Parameters.Add(New SqlParameter("@oldProgramID", SqlDbType.VarChar, 10, ParameterDirection.Input, False, 0, 0, "ProgramID", DataRowVersion.Original, Nothing))
        cmd.Parameters.Add(New SqlParameter("@oldUserID", SqlDbType.VarChar, 10, ParameterDirection.Input, False, 0, 0, "UserID", DataRowVersion.Original, Nothing))
        sdaSY130Detail.UpdateCommand = cmd

        cnErp.Close()
    End Sub

    Private Sub SetCmd(ByRef cmd As SqlCommand)
        cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.VarChar, 10, "UserID"))
        cmd.Parameters.Add(New SqlParameter("@ProgramID", SqlDbType.VarChar, 10, "ProgramID"))
        ' Running is sent as a Bit, so the column holds a true or false flag per user and program.
        cmd.Parameters.Add(New SqlParameter("@Running", SqlDbType.Bit, 1, "Running"))
    End Sub

    Protected Overrides Sub AddDetailParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
    End Sub

    Protected Overrides Sub AddMasterParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
    End Sub

    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean

    End Function


    ''' <summary>
    ''' Runs the stored procedure for one user and module. It returns True only when the procedure
    ''' reports at least one affected row, so a count of 0 or -1 both give False.
    ''' </summary>
    Public Function InsertUserAuthority(ByVal UserID As String, ByVal ModuleID As String) As Boolean
        Dim cnErp As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand("sp_INVInsertUserAuthority", cnErp)
        Dim bFlag As Boolean = False

        cnErp.Open()
        cmd.CommandType = CommandType.StoredProcedure

        With cmd.Parameters
            .Add("@UserID", SqlDbType.VarChar, 10) 'User ID 傳入值之屬性設定 
            .Add("@ModuleID", SqlDbType.VarChar, 10) 'Module ID 傳入值之屬性設定 
            ''變數Name傳入值設定
            .Item("@UserID").Value = UserID
            .Item("@ModuleID").Value = ModuleID
        End With

        ' Errors from the call are not caught here, and the connection is left open if
        ' ExecuteNonQuery throws.
        bFlag = cmd.ExecuteNonQuery >= 1

        cnErp.Close()

        Return bFlag
    End Function

    Protected Overrides Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch e As Exception
            SetErrorMsg(e.Message)
            Return False
        End Try
    End Function

    Protected Overrides Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch e As Exception
            SetErrorMsg(e.Message)
            Return False
        End Try
    End Function

    Protected Overrides Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch e As Exception
            SetErrorMsg(e.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False when inDS is Nothing, because the function then ends without a return value.
    ''' </summary>
    Protected Overrides Function UpdateDataSet(ByRef inDS As System.Data.DataSet) As Boolean
        If Not inDS Is Nothing Then
            Try
                ' If either adapter is missing, both are rebuilt through CreateDataSet, which also
                ' reruns both select queries.
                If sdaSY130Master Is Nothing _
                Or sdaSY130Detail Is Nothing Then CreateDataSet()

                ' GetChanges returns Nothing when the table has no added, modified or deleted
                ' rows, so untouched tables skip their Update call. A missing table throws here
                ' and is reported through SetErrorMsg.
                If Not inDS.Tables(MasterTableName).GetChanges() Is Nothing Then
                    sdaSY130Master.Update(inDS, MasterTableName)
                End If

                If Not inDS.Tables(DetailTableName).GetChanges() Is Nothing Then
                    sdaSY130Detail.Update(inDS, DetailTableName)
                End If

                Return True
            Catch e As Exception
                SetErrorMsg(e.Message)
                Return False
            End Try

        End If
    End Function
End Class
