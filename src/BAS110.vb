' Loads and saves rows of the Department table through one SqlDataAdapter kept in a field.
' CreateDataSet builds a SELECT limited by a department-number range and an optional name
' fragment, and fills the typed dsBAS110. It then calls SetSqlCommand, which attaches INSERT,
' UPDATE and DELETE commands to that same adapter. The three Run*Data overrides all route to
' UpdateDataSet, which sends pending Department changes through the adapter and builds it first if
' CreateDataSet has not run. The filters come from write-only properties, so they must be set
' before CreateDataSet is called.
Imports System.Text

Public Class BAS110
    Inherits DALBase

#Region "Class Member Declarations"
    ''' <summary>
    ''' Created by CreateDataSet and given its write commands by SetSqlCommand, so the select and
    ''' all three write commands live on this one instance that UpdateDataSet reuses.
    ''' </summary>
    Private sdaBAS110 As SqlClient.SqlDataAdapter 'Department table
    Private Const MasterTableName As String = "Department" 'Name of master table

    Private mStrBegID As String = "" 'Department No start character
    ''' <summary>
    ''' The default upper bound is Chr(255) alone, which leaves the range open at the top as long as
    ''' department numbers sort below that character.
    ''' </summary>
    Private mStrEndID As String = Chr(255) 'Department No end character

    Private mStrDepName As String = "" 'Department name

    Private objUti As New Utility
#End Region

#Region "Class Property defined here:"

    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            Me.mStrBegID = Value
        End Set
    End Property

    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' Chr(255) is appended so the inclusive bound also admits longer numbers that start
            ' with the given text: EndID "D02" stores "D02" plus Chr(255), which still keeps
            ' "D021" when that character sorts above letters and digits.
            Me.mStrEndID = Value & Chr(255)
        End Set
    End Property

    Public WriteOnly Property Name1() As Object
        Set(ByVal Value As Object)
            Me.mStrDepName = CStr(Value)
        End Set
    End Property


#End Region

#Region "DataSet & SqlAdapter Declarations "


    Public Overrides Function CreateDataSet() As DataSet

        Dim cDS As New dsBAS110

        Dim sbSql As New System.Text.StringBuilder
        'Open Department table and fill it with data
        sbSql.Remove(0, sbSql.Length)
        sbSql.Append("SELECT * FROM Department ")
        sbSql.Append("WHERE DepNo>=@BegID And DepNo <=@EndID ")
        ' With an empty name no name condition is added, so only the DepNo range limits the rows.
        If mStrDepName <> "" Then
            sbSql.Append("AND DepName LIKE @DepName ")
        End If

        sbSql.Append("ORDER BY DepNo;")

        'Create the adapter using the Select statement created above
        sdaBAS110 = New SqlClient.SqlDataAdapter(sbSql.ToString, Me.ConnectionString)
        With sdaBAS110.SelectCommand.Parameters
            .Add("@BegID", SqlDbType.VarChar, 10).Value = Me.mStrBegID
            .Add("@EndID", SqlDbType.VarChar, 10).Value = Me.mStrEndID
            ' The name is wrapped in % on both sides, so "Sal" matches any department name that
            ' contains it anywhere.
            .Add("@DepName", SqlDbType.NVarChar, 22).Value = "%" & Me.mStrDepName & "%"
        End With

        ' Rows go into the typed dataset's Department table; the write commands are attached only
        ' afterwards because SetSqlCommand assigns them to the adapter created just above.
        Me.sdaBAS110.Fill(cDS, MasterTableName)

        'Create insert,update,delete Commands, and Parameters for the DataAdapter
        SetSqlCommand()

        Return cDS

    End Function

    ''' <summary>
    ''' All three commands share one connection that is opened here and closed at the end; the
    ''' adapter's Update later opens and closes it again as needed.
    ''' </summary>
    Protected Overrides Sub SetSqlCommand()

        Dim cnNew As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlClient.SqlCommand()
        ' String builder for sql statement
        Dim sbSql As New System.Text.StringBuilder

        cnNew.Open()

        'Add new record in master table
        With sbSql
            .Remove(0, .Length)
            .Append("INSERT INTO Department(DepNo, DepName) ")
            .Append("VALUES (@DepNo, @DepName ) ")
        End With

        cmd = New SqlClient.SqlCommand(sbSql.ToString, cnNew)
        AddMasterParameters(cmd)
        'Define Insert command for master table
        Me.sdaBAS110.InsertCommand = cmd
        'Define Delete command for master table
        With sbSql
            .Remove(0, .Length)
            .Append("DELETE FROM Department WHERE DepNo = @DepNo")
        End With

        cmd = New SqlClient.SqlCommand(sbSql.ToString, cnNew)
        ' The row is located by its Original DepNo, the loaded value, because a deleted row has no
        ' Current version.
        cmd.Parameters.Add("@DepNo", SqlDbType.VarChar, 10, "DepNo")
        cmd.Parameters("@DepNo").SourceVersion = DataRowVersion.Original
        Me.sdaBAS110.DeleteCommand = cmd

        ' Sql update for master data
        With sbSql
            .Remove(0, .Length)
            ' DepNo itself may change: the new value comes from @DepNo (Current) and the row is
            ' found by @oldDepNo (Original), so renumbering "D01" to "D05" runs the update WHERE
            ' DepNo = 'D01'.
            .Append("UPDATE Department SET DepNo = @DepNo, DepName = @DepName ")
            .Append("WHERE(DepNo = @oldDepNo) ")
        End With

        cmd = New SqlClient.SqlCommand(sbSql.ToString, cnNew)
        AddMasterParameters(cmd)
        cmd.Parameters.Add(New SqlClient.SqlParameter("@oldDepNo", _
                                               SqlDbType.VarChar, 10, _
                                               ParameterDirection.Input, _
                                               False, _
                                               0, 0, _
                                               "DepNo", _
                                               DataRowVersion.Original, Nothing))
        Me.sdaBAS110.UpdateCommand = cmd
        'Close database connection
        cnNew.Close()


    End Sub

    ''' <summary>
    ''' The class works with a single table, so this override adds no parameters.
    ''' </summary>
    Protected Overrides Sub AddDetailParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)

    End Sub

    ''' <summary>
    ''' Binds both parameters to the same-named DataRow columns with the default Current version;
    ''' shared by the INSERT and the UPDATE.
    ''' </summary>
    Protected Overrides Sub AddMasterParameters(ByVal cmd As SqlClient.SqlCommand)

        cmd.Parameters.Add(New SqlClient.SqlParameter("@DepNo", SqlDbType.VarChar, 10, "DepNo")) 'Department No
        cmd.Parameters.Add(New SqlClient.SqlParameter("@DepName", SqlDbType.NVarChar, 20, "DepName")) 'Name

    End Sub

    ''' <summary>
    ''' Delegates to Utility.GetMaxNo with the criterion, the Department table, its DepNo column and
    ''' 3, and returns its result unchanged.
    ''' </summary>
    Public Function AddNo(ByVal strCriterial As String) As String

        ' Define new object for AutoIncreaseNumber
        Dim objUti As New Utility
        Dim strAddNo As String = ""

        strAddNo = objUti.GetMaxNo(strCriterial, MasterTableName, "DepNo", 3)

        Return strAddNo

    End Function


#End Region

#Region "Update Record"
    ''' <summary>
    ''' Add, delete and modify all go through UpdateDataSet, so each of them sends every pending
    ''' insert, update and delete in the Department table, not only the kind its name suggests.
    ''' </summary>
    Protected Overrides Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
        Dim bolTmp As Boolean
        Try
            bolTmp = UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            bolTmp = False
        End Try
        Return bolTmp
    End Function

    Protected Overrides Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean

        Dim bolTmp As Boolean
        Try

            bolTmp = UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            bolTmp = False
        End Try
        Return bolTmp
    End Function


    Protected Overrides Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean

        Dim bolTmp As Boolean
        Try
            bolTmp = UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            bolTmp = False
        End Try
        Return bolTmp
    End Function


    ''' <summary>
    ''' When inDS is Nothing the function ends without a value and returns False. If CreateDataSet
    ''' has not run, it is called only to build the adapter and its commands, and the data it loads
    ''' is discarded.
    ''' </summary>
    Protected Overrides Function UpdateDataSet(ByRef inDS As DataSet) As Boolean

        If Not (inDS Is Nothing) Then
            Dim tblName As String = MasterTableName
            Dim bolTmp As Boolean = False

            Try
                If sdaBAS110 Is Nothing Then
                    CreateDataSet()
                End If
                sdaBAS110.Update(inDS, tblName)

                bolTmp = True
            Catch sqlExc As SqlClient.SqlException
                ' SQL errors pass their server error number along with the message; other
                ' exceptions pass only the message.
                SetErrorMsg(sqlExc.Message, sqlExc.Number)
            Catch ex As Exception
                SetErrorMsg(ex.Message)
            End Try

            Return bolTmp
        End If
    End Function
#End Region

    ''' <summary>
    ''' Delegates the check for xValue in the Department table to Utility.RunCheckDuplicate.
    ''' </summary>
    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean
        Return objUti.RunCheckDuplicate(MasterTableName, xValue)
    End Function

End Class
