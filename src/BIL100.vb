' Loads bills from AccBilling and their movement rows from AccBillingDetail for one Type, a
' BillingID range and a BillingDate range, then saves edits back through two data adapters.
' Callers set the write-only filter properties on the shared instance from GetProfile, then call
' CreateDataSet. CreateDataSet fills the dataset, links master and detail on Type plus BillingID,
' and calls SetSqlCommand to give both adapters their insert, update and delete commands. The save
' methods use those adapters, so CreateDataSet must run before any of them. Filter values stay in
' the shared instance until they are set again, so a later CreateDataSet reuses them.
Imports System.Data.SqlClient
Imports System.Text
Public Class BIL100
    Inherits DALBase

#Region " Private Member Declaration "
	''' <summary>
	''' Both adapters are created in CreateDataSet and reused by every save method; until then they
	''' are Nothing.
	''' </summary>
	Private sdaMaster As SqlDataAdapter
    Private sdaDetail As SqlDataAdapter

	Private Const MasterTableName As String = "AccBilling"
    Private Const DetailTableName As String = "AccBillingDetail"

    'Add extra member variables here, if needed
	Private mStrBegID As String = ""
	''' <summary>
	''' With these defaults an unset filter spans BillingIDs from the empty string up to Chr(255),
	''' and dates from 1911/1/1 to 9999/12/31. Type has no open default: its empty value matches
	''' only rows whose Type is empty.
	''' </summary>
	Private mStrEndID As String = Chr(255)
	Private mstrBegDate As String = "1911/1/1"
	Private mstrEndDate As String = "9999/12/31"
	Private mStrType As String = ""


	Private objUti As New Utility
    Private objHel As New AccDataHelper
    ''' <summary>
    ''' Shared by all callers, so filter settings made by one caller are still in place for the
    ''' next.
    ''' </summary>
    Private Shared MyProfile As BIL100

#End Region
	''' <summary>
	''' Creates the instance lazily on the first call; later calls return the same object.
	''' </summary>
	Public Shared Function GetProfile() As BIL100
		If IsNothing(MyProfile) Then MyProfile = New BIL100
		Return MyProfile
	End Function
#Region " Property Declaration "
    WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property
    WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' The bound becomes the value followed by Chr(255). For A001 the query compares
            ' against A001 plus that character rather than A001 itself, so IDs that start with
            ' A001 and continue, such as A0015, can still fall inside the range.
            mStrEndID = Value + Chr(255)
        End Set
    End Property
    WriteOnly Property BegDate() As String
        Set(ByVal Value As String)
            ' A value that IsDate rejects, including an empty string, falls back to 1911/1/1,
            ' which leaves the lower bound open instead of failing the query.
            mstrBegDate = IIf(IsDate(Value), Value, "1911/1/1").ToString
			mstrBegDate = Format(mstrBegDate, "Short Date")
        End Set
    End Property
    WriteOnly Property EndDate() As String
        Set(ByVal Value As String)
			' The same fallback applies to the upper bound, with 9999/12/31.
			mstrEndDate = IIf(IsDate(Value), Value, "9999/12/31").ToString
			mstrEndDate = Format(mstrEndDate, "Short Date")
        End Set
    End Property
    WriteOnly Property Type() As String
        Set(ByVal Value As String)
            mStrType = Value
        End Set
    End Property

#End Region

#Region " Overridable Function Implementation "
    ''' <summary>
    ''' Fills the typed dsBIL100 with the filtered master rows and then the matching detail rows. It
    ''' then sets up the key link between them and finally prepares the save commands. The filter
    ''' fields must be set before the call.
    ''' </summary>
    Public Overrides Function CreateDataSet() As DataSet
        'Create data columns, tables and constraints here 
		Dim ds As New dsBIL100
		Dim strSQL As New StringBuilder

		'create command objects with related parameters
		'master command
		strSQL.Remove(0, strSQL.Length)
		' Bank is joined twice. Alias a gives the bank name for AccBilling.BankID. Alias b gives
		' the bank of the linked BankAccount, returned together with that account as AcBankID,
		' AcNo and AcBNM.
		strSQL.Append("select AccBilling.*,Customer.CustomerAttribName,Supplier.SupplierAttribName,a.BankAttribName,Department.DepName,")
		strSQL.Append("BankAccount.BankID as AcBankID,BankAccount.AccountNo as AcNo,b.BankAttribName as AcBNM")
		strSQL.Append(" FROM AccBilling ")
		strSQL.Append(" LEFT  OUTER JOIN Department ON AccBilling.DepNo = Department.DepNo ")
		strSQL.Append(" LEFT  OUTER JOIN Customer ON AccBilling.CustomerID = Customer.CustomerID ")
		strSQL.Append(" LEFT  OUTER JOIN Supplier ON AccBilling.SupplierID = Supplier.SupplierID ")
		strSQL.Append(" LEFT  OUTER JOIN Bank a ON AccBilling.BankID = a.BankID ")
		strSQL.Append(" LEFT  OUTER JOIN BankAccount ON AccBilling.AccountID = BankAccount.AccountID ")
		strSQL.Append(" LEFT  OUTER JOIN Bank b ON BankAccount.BankID = b.BankID ")
		strSQL.Append(" WHERE Type =@Type ")
		strSQL.Append(" AND BillingID >=@BegID And BillingID <=@EndID ")
        strSQL.Append(" AND BillingDate >=@BegDate And BillingDate <=@EndDate ")
        strSQL.Append(" ORDER BY BillingDate DESC;")
		sdaMaster = New SqlDataAdapter(strSQL.ToString, ConnectionString)
		With sdaMaster.SelectCommand.Parameters
			' Parameter values are copied from the fields at this moment, so properties set after
			' CreateDataSet have no effect until it is called again.
			.Add("@BegID", SqlDbType.VarChar, 12).Value = mStrBegID
			.Add("@EndID", SqlDbType.VarChar, 12).Value = mStrEndID
            .Add("@BegDate", SqlDbType.DateTime, 8).Value = mstrBegDate
            .Add("@EndDate", SqlDbType.DateTime, 8).Value = mstrEndDate
			.Add("@Type", SqlDbType.VarChar, 1).Value = mStrType
		End With

		sdaMaster.Fill(ds, MasterTableName)
        strSQL.Remove(0, strSQL.Length)
        strSQL.Append("SELECT AccBillingDetail.Type,AccBillingDetail.BillingID,MoveDate,VoucherID,AccBillingDetail.Notes,Kind,AccBillingDetail.SysUser,AccBillingDetail.SysDate, ")
		' The CASE has no ELSE, so a Kind outside 1 to 5 gives a NULL MoveKind.
		strSQL.Append("MoveKind = case Kind ")
		strSQL.Append("  when '1' then '未兌' ")
		strSQL.Append("  when '2' then '託收' ")
		strSQL.Append("  when '3' then '兌現' ")
		strSQL.Append("  when '4' then '退票' ")
		strSQL.Append("  when '5' then '轉付' end ")
		strSQL.Append(" FROM AccBillingDetail ")
		' The join repeats the master's filters, so detail rows are loaded only for bills the
		' master query returned. This keeps each loaded detail row's parent present when the
		' constraint below is added.
		strSQL.Append(" INNER JOIN AccBilling ON AccBilling.Type = AccBillingDetail.Type")
		strSQL.Append(" AND AccBilling.BillingID = AccBillingDetail.BillingID ")
		strSQL.Append(" WHERE AccBilling.Type =@Type ")
		strSQL.Append(" AND AccBilling.BillingID >=@BegID And AccBilling.BillingID <=@EndID ")
		strSQL.Append(" AND AccBilling.BillingDate >=@BegDate And AccBilling.BillingDate <=@EndDate ")
        strSQL.Append(" ORDER BY AccBillingDetail.BillingID,Kind;")
		sdaDetail = New SqlDataAdapter(strSQL.ToString, ConnectionString)
		With sdaDetail.SelectCommand.Parameters
			.Add("@BegID", SqlDbType.VarChar, 12).Value = mStrBegID
			.Add("@EndID", SqlDbType.VarChar, 12).Value = mStrEndID
			.Add("@BegDate", SqlDbType.DateTime, 8).Value = mstrBegDate
			.Add("@EndDate", SqlDbType.DateTime, 8).Value = mstrEndDate
			.Add("@Type", SqlDbType.VarChar, 1).Value = mStrType
		End With

        sdaDetail.Fill(ds, DetailTableName)

		'Write codes for relation here
		Dim dcMaster As DataTable = ds.Tables(MasterTableName)
		Dim dcDetail As DataTable = ds.Tables(DetailTableName)
		Dim relationChildType, relationParentType As DataColumn
		Dim relationChildColumn, relationParentColumn As DataColumn
		Dim fkConstraint As ForeignKeyConstraint
		Dim myRelation As DataRelation

		relationParentType = dcMaster.Columns("Type")
		relationParentColumn = dcMaster.Columns("BillingID")
		relationChildType = dcDetail.Columns("Type")
		relationChildColumn = dcDetail.Columns("BillingID")

        ' The constraint covers the pair Type and BillingID. It is added after both fills, so the
        ' existing rows are checked at this point, and a detail row without a matching master
        ' would raise an error.
        fkConstraint = New ForeignKeyConstraint("MasterDetail", New DataColumn() {relationParentType, relationParentColumn}, New DataColumn() {relationChildType, relationChildColumn})
		dcDetail.Constraints.Add(fkConstraint)
		' With AcceptRejectRule None, AcceptChanges or RejectChanges on a master row does not
		' carry over to its detail rows. Deleting a master row or changing its key in the dataset
		' does cascade to the details.
		fkConstraint.AcceptRejectRule = AcceptRejectRule.None
		fkConstraint.DeleteRule = Rule.Cascade
		fkConstraint.UpdateRule = Rule.Cascade

        ' The final False stops the relation from creating a second constraint, because the one
        ' above already covers the same columns.
        myRelation = New DataRelation("MasterDetail", New DataColumn() {relationParentType, relationParentColumn}, New DataColumn() {relationChildType, relationChildColumn}, False)
		ds.Relations.Add(myRelation)
		sdaDetail.Fill(ds, "AccBilling.MasterDetail")
		SetSqlCommand()

		Return ds
	End Function

	''' <summary>
	''' Commands are bound to a connection that is opened and closed here. When an adapter later
	''' runs Update and finds that connection closed, it opens it for the batch and closes it again.
	''' </summary>
	Protected Overrides Sub SetSqlCommand()
		Dim strSQL As New StringBuilder
		Dim cmd As SqlCommand
		Dim conn As New SqlConnection(ConnectionString)
		conn.Open()
		'Insert Command
		strSQL.Remove(0, strSQL.Length)
		strSQL.Append("INSERT INTO AccBilling(Type,BillingID,BillingDate,CustomerID,SupplierID,AccountID,BankID,AccountNo,DueDate,Amount,DepNo,BillingKind,PreCashDay,Status,Notes,SysUser,SysDate,TrunVou)")
		strSQL.Append(" VALUES (@Type,@BillingID,@BillingDate,@CustomerID,@SupplierID,@AccountID,@BankID,@AccountNo,@DueDate,@Amount,@DepNo,@BillingKind,@PreCashDay,@Status,@Notes,@SysUser,@SysDate,@TrunVou) ")
		cmd = New SqlCommand(strSQL.ToString, conn)
		'add parameters
		AddMasterParameters(cmd)
		sdaMaster.InsertCommand = cmd
		'Delete Command
		strSQL.Remove(0, strSQL.Length)
        ' Keys use the Original row version, so a deleted row is found by the values it had when
        ' it was loaded.
        strSQL.Append("DELETE FROM AccBilling Where Type = @Type AND BillingID = @BillingID")
		cmd = New SqlCommand(strSQL.ToString, conn)
		cmd.Parameters.Add("@Type", SqlDbType.VarChar, 1, "Type")
		cmd.Parameters.Add("@BillingID", SqlDbType.VarChar, 12, "BillingID")
        cmd.Parameters("@Type").SourceVersion = DataRowVersion.Original
        cmd.Parameters("@BillingID").SourceVersion = DataRowVersion.Original
        sdaMaster.DeleteCommand = cmd
		'Edit Command
		strSQL.Remove(0, strSQL.Length)
		strSQL.Append("UPDATE AccBilling set ")
		' Type, BillingID and TrunVou are not in the SET list, so changes to them are not written
		' by this command, even though AddMasterParameters supplies them. The WHERE clause finds
		' the row by its original key through @oldType and @oldID.
		strSQL.Append("BillingDate=@BillingDate,CustomerID=@CustomerID,SupplierID=@SupplierID,AccountID=@AccountID,BankID=@BankID,AccountNo=@AccountNo,DueDate=@DueDate,Amount=@Amount,DepNo=@DepNo,BillingKind=@BillingKind,PreCashDay=@PreCashDay,Status=@Status,Notes=@Notes,SysUser=@SysUser,SysDate=@SysDate")
		strSQL.Append(" Where Type = @oldType AND BillingID = @oldID")
		cmd = New SqlCommand(strSQL.ToString, conn)
		AddMasterParameters(cmd)
        cmd.Parameters.Add(New SqlParameter("@oldType", SqlDbType.VarChar, 1, ParameterDirection.Input, False, 0, 0, "Type", DataRowVersion.Original, Nothing))
        cmd.Parameters.Add(New SqlParameter("@oldID", SqlDbType.VarChar, 12, ParameterDirection.Input, False, 0, 0, "BillingID", DataRowVersion.Original, Nothing))
		sdaMaster.UpdateCommand = cmd

		'-------------for detail purchase paper-----------------
		'INSERT Command for AccBillingDetail
		strSQL.Remove(0, strSQL.Length)
		strSQL.Append("INSERT INTO AccBillingDetail(Type,BillingID,Kind,MoveDate,VoucherID,Notes)")
        strSQL.Append(" VALUES (@Type,@BillingID,@Kind,@MoveDate,@VoucherID,@Notes) ")
		cmd = New SqlCommand(strSQL.ToString, conn)
		AddDetailParameters(cmd)
		sdaDetail.InsertCommand = cmd
		'Delete Command for AccBillingDetail
		strSQL.Remove(0, strSQL.Length)
		' A detail row is identified by Type, BillingID and Kind together, all taken from the
		' original version.
		strSQL.Append("DELETE FROM AccBillingDetail Where Type = @Type AND BillingID = @BillingID AND Kind = @Kind")
        cmd = New SqlCommand(strSQL.ToString, conn)
        cmd.Parameters.Add("@Type", SqlDbType.VarChar, 1, "Type")
        cmd.Parameters.Add("@BillingID", SqlDbType.VarChar, 12, "BillingID")
        cmd.Parameters.Add("@Kind", SqlDbType.VarChar, 1, "Kind")
        cmd.Parameters("@Type").SourceVersion = DataRowVersion.Original
        cmd.Parameters("@BillingID").SourceVersion = DataRowVersion.Original
        cmd.Parameters("@Kind").SourceVersion = DataRowVersion.Original
        sdaDetail.DeleteCommand = cmd
		'Update Command for AccBillingDetail
		strSQL.Remove(0, strSQL.Length)
        strSQL.Append("UPDATE AccBillingDetail set ")
		strSQL.Append(" MoveDate=@MoveDate,VoucherID=@VoucherID,Notes=@Notes")
        ' Kind is not updated; the row is located by its original three-part key.
        strSQL.Append(" Where Type = @oldType AND BillingID = @oldID AND Kind = @oldKind")
		cmd = New SqlCommand(strSQL.ToString, conn)
		AddDetailParameters(cmd)
		cmd.Parameters.Add(New SqlParameter("@oldType", SqlDbType.VarChar, 1, ParameterDirection.Input, False, 0, 0, "Type", DataRowVersion.Original, Nothing))
        cmd.Parameters.Add(New SqlParameter("@oldID", SqlDbType.VarChar, 12, ParameterDirection.Input, False, 0, 0, "BillingID", DataRowVersion.Original, Nothing))
		cmd.Parameters.Add(New SqlParameter("@oldKind", SqlDbType.VarChar, 1, ParameterDirection.Input, False, 0, 0, _
				"Kind", DataRowVersion.Original, Nothing))
		sdaDetail.UpdateCommand = cmd
		conn.Close()
	End Sub

	''' <summary>
	''' Each parameter takes its value from the same-named column of the row being saved, using the
	''' Current version unless changed afterwards.
	''' </summary>
	Protected Overrides Sub AddMasterParameters(ByVal cmd As SqlClient.SqlCommand)
		cmd.Parameters.Add(New SqlParameter("@Type", SqlDbType.VarChar, 1, "Type"))
		cmd.Parameters.Add(New SqlParameter("@BillingID", SqlDbType.VarChar, 12, "BillingID"))
		cmd.Parameters.Add(New SqlParameter("@BillingDate", SqlDbType.DateTime, 8, "BillingDate"))
		cmd.Parameters.Add(New SqlParameter("@CustomerID", SqlDbType.VarChar, 8, "CustomerID"))
		cmd.Parameters.Add(New SqlParameter("@SupplierID", SqlDbType.VarChar, 8, "SupplierID"))
		cmd.Parameters.Add(New SqlParameter("@AccountID", SqlDbType.VarChar, 10, "AccountID"))
		cmd.Parameters.Add(New SqlParameter("@BankID", SqlDbType.VarChar, 8, "BankID"))
		cmd.Parameters.Add(New SqlParameter("@AccountNo", SqlDbType.VarChar, 30, "AccountNo"))
		cmd.Parameters.Add(New SqlParameter("@DueDate", SqlDbType.DateTime, 8, "DueDate"))
		cmd.Parameters.Add(New SqlParameter("@Amount", SqlDbType.Decimal, 13, "Amount"))
		cmd.Parameters.Add(New SqlParameter("@DepNo", SqlDbType.VarChar, 10, "DepNo"))
        cmd.Parameters.Add(New SqlParameter("@BillingKind", SqlDbType.VarChar, 1, "BillingKind"))
		cmd.Parameters.Add(New SqlParameter("@PreCashDay", SqlDbType.DateTime, 8, "PreCashDay"))
		cmd.Parameters.Add(New SqlParameter("@Status", SqlDbType.VarChar, 1, "Status"))
        cmd.Parameters.Add(New SqlParameter("@Notes", SqlDbType.NVarChar, 200, "Notes"))
        cmd.Parameters.Add(New SqlParameter("@SysUser", SqlDbType.VarChar, 10, "SysUser"))
        cmd.Parameters.Add(New SqlParameter("@SysDate", SqlDbType.DateTime, 8, "SysDate"))
        cmd.Parameters.Add(New SqlParameter("@TrunVou", SqlDbType.Bit, 1, "TrunVou"))
	End Sub
    Protected Overrides Sub AddDetailParameters(ByVal cmd As SqlClient.SqlCommand)
        cmd.Parameters.Add(New SqlParameter("@Type", SqlDbType.VarChar, 1, "Type"))
        cmd.Parameters.Add(New SqlParameter("@BillingID", SqlDbType.VarChar, 12, "BillingID"))
        cmd.Parameters.Add(New SqlParameter("@Kind", SqlDbType.VarChar, 1, "Kind"))
        cmd.Parameters.Add(New SqlParameter("@MoveDate", SqlDbType.DateTime, 8, "MoveDate"))
        cmd.Parameters.Add(New SqlParameter("@VoucherID", SqlDbType.VarChar, 12, "VoucherID"))
        cmd.Parameters.Add(New SqlParameter("@Notes", SqlDbType.NVarChar, 200, "Notes"))
	End Sub

	''' <summary>
	''' Runs sp_CheckBillingID and returns True when its scalar result is 0. If the procedure
	''' returns no row, ExecuteScalar gives Nothing, CInt turns that into 0, and the result is also
	''' True. The connection is closed in Finally even when the call throws.
	''' </summary>
	Public Function CheckBillingID(ByVal CurrentType As String, ByVal CurrentID As String) As Boolean
		Dim conn As New SqlConnection(ConnectionString)
		Dim cmd As New SqlCommand("sp_CheckBillingID", conn)
		conn.Open()
		cmd.CommandType = CommandType.StoredProcedure
		cmd.Parameters.Add("@BillingType", SqlDbType.VarChar, 1)
		cmd.Parameters.Add("@BillingID", SqlDbType.VarChar, 12)
		cmd.Parameters("@BillingType").Value = CurrentType
		cmd.Parameters("@BillingID").Value = CurrentID
		Dim intResult As Integer
		Try
			intResult = CInt(cmd.ExecuteScalar())
		Finally
			conn.Close()
		End Try
		Return (intResult = 0)
	End Function

	''' <summary>
	''' Add and modify both go through UpdateDataSet. Errors reach the caller only as False, plus
	''' the message passed to SetErrorMsg.
	''' </summary>
	Protected Overrides Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
		Try
			Return UpdateDataSet(inDS)
		Catch ex As Exception
			SetErrorMsg(ex.Message)
			Return False
		End Try
	End Function

	Protected Overrides Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean
		Try
			If Not (inDS.Tables(DetailTableName).GetChanges Is Nothing) Then
				Dim drDetail As DataRowView
				' GetChanges returns a copy that holds only changed rows. The Deleted filter then
				' yields only rows removed from the detail table, and their values are read from
				' the original version.
				Dim dvEnumerator As DataView = New DataView(inDS.Tables(DetailTableName).GetChanges())
                dvEnumerator.RowStateFilter = DataViewRowState.Deleted
                For Each drDetail In dvEnumerator
                    ' For each deleted detail row of Kind 3, the master view is narrowed to that
                    ' bill's BillingID and passed to objHel.BankAccountBal. The filter matches on
                    ' BillingID alone, not Type, and it stays on the master table's DefaultView
                    ' after this method returns.
                    If CType(drDetail("Kind"), String) = "3" Then
                        Dim dvMas As DataView = inDS.Tables(MasterTableName).DefaultView
                        dvMas.RowFilter = "BillingID ='" & CType(drDetail("BillingID"), String) & "'"
                        objHel.BankAccountBal(dvMas)
                    End If
                Next
                ' Details are saved before the master here, so child deletions reach the database
                ' before their parent rows are deleted.
                sdaDetail.Update(inDS, DetailTableName)
            End If
            If Not (inDS.Tables(MasterTableName).GetChanges() Is Nothing) Then
                sdaMaster.Update(inDS, MasterTableName)
            End If
            Return True

        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
    End Function

    Protected Overrides Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The master is saved before the detail, so a new bill exists before its detail rows are
    ''' inserted. When inDS is Nothing, the function ends without a Return and yields False.
    ''' </summary>
    Protected Overrides Function UpdateDataSet(ByRef inDS As System.Data.DataSet) As Boolean
        If Not inDS Is Nothing Then
            Try
                If Not (inDS.Tables(MasterTableName).GetChanges Is Nothing) Then
                    sdaMaster.Update(inDS, MasterTableName)
                End If
                If Not (inDS.Tables(DetailTableName).GetChanges Is Nothing) Then
                    sdaDetail.Update(inDS, DetailTableName)
                End If
                Return True
            Catch ex As Exception
                SetErrorMsg(ex.Message)
                Return False
            End Try
        End If
    End Function

	''' <summary>
	''' Saves only the master table and returns True when at least one row was affected. A table
	''' with no changes gives 0 and therefore False. After an exception, SetErrorMsg runs and the
	''' function returns its default False.
	''' </summary>
	Public Function UpdateMaster(ByRef inDS As System.Data.DataSet) As Boolean
		Try
			Dim dt As DataTable = inDS.Tables(MasterTableName)
			Dim intResult As Integer
			If Not (dt Is Nothing) Then
				intResult = sdaMaster.Update(dt)
			End If
			Return (intResult > 0)
		Catch ex As Exception
			SetErrorMsg(ex.Message)
		End Try
	End Function

    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean
	End Function

#End Region
End Class
